/*
 * Holds portal-wide flags and values as plain settable properties with no locking. On every
 * request, the pipeline in Arranque passes IsSetupMode and IsLicenseInvalid to the redirect check.
 */
namespace EnlaceComercialPro.Services;

/// <summary>Estado compartido del portal (setup, licencia, reconexion); singleton, tambien usado como candado.</summary>
public class AppStateService
{
    public bool IsSetupMode { get; set; }
    public bool IsLicenseInvalid { get; set; }
    public string? LicenseMessage { get; set; }
    public bool ForceUpdateRequired { get; set; }
    public bool ArranqueSondeando { get; set; }
    public bool ReconexionEnCurso { get; set; }
    public DateTime? ReconexionDesde { get; set; }
    public string? ReconexionUltimoError { get; set; }
    public int ReconexionIntentos { get; set; }
    public string? CorreoBienvenida { get; set; }
    public Func<Task<bool>>? BienvenidaPendiente { get; set; }
}
