/*
 * Declares the licensing contract used by the rest of the server and the TrialRegistration input
 * for trial requests; LicenseService implements it around a single cached license that these
 * members read and replace.
 */
using SynoBex.Models;

namespace SynoBex.Services;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.Extensions.Http;

/// <summary>
/// Captura del prospecto enviada a /trial-request para registrar la solicitud en el servidor.
/// </summary>
public class TrialRegistration
{
    /// <summary>
    /// Sent under "registration" as name, email, company and phone; each defaults to an empty
    /// string, so an unset field is posted as "" rather than null.
    /// </summary>
    public string Name    { get; set; } = "";
    public string Email   { get; set; } = "";
    public string Company { get; set; } = "";
    public string Phone   { get; set; } = "";
}

/// <summary>
/// Methods that return LicenseInfo or RegistroLicenciaResultado report failure through their fields
/// instead of throwing. GetCurrentUserCountAsync and DecryptModuleAsset throw
/// InvalidOperationException. Decryption and GetModulesStatus depend on an earlier successful
/// validate, activate, trial or registration call.
/// </summary>
public interface ILicenseService
{
    /// <summary>Valida la licencia contra el servidor</summary>
    Task<LicenseInfo> ValidateLicenseAsync();

    /// <summary>Pide al servidor refrescar el Sync Bridge llamando a /refresh-bridge</summary>
    Task RefreshBridgeAsync();

    /// <summary>Obtiene el número de usuarios actuales desde SQL Server</summary>
    Task<int> GetCurrentUserCountAsync();

    /// <summary>Obtiene la licencia cacheada en memoria (sin hacer llamada HTTP)</summary>
    LicenseInfo? GetCachedLicense();

    /// <summary>Activa una clave de licencia en el servidor</summary>
    Task<LicenseInfo> ActivateLicenseAsync(string licenseKey);

    /// <summary>Solicita una licencia de prueba en el servidor</summary>
    // Envía la captura del prospecto + datos del equipo al backend de licencias.
    Task<LicenseInfo> RequestTrialAsync(TrialRegistration reg);

    /// <summary>Obtiene el HWID de la máquina actual</summary>
    string GetHWID();

    /// <summary>Obtiene el envelope firmado guardado localmente (sin petición HTTP).</summary>
    string? GetRawLicenseEnvelope();

    /// <summary>Descifra el asset de un módulo; lanza InvalidOperationException si no es posible.</summary>
    string DecryptModuleAsset(string moduleName, string encryptedBase64);

    /// <summary>Intenta descifrar el asset de un módulo con la llave incluida en la licencia.</summary>
    bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string? decrypted);

    /// <summary>Indica qué módulos de distribuidor tienen llave en la licencia actual.</summary>
    IReadOnlyDictionary<string, bool> GetModulesStatus();

    /// <summary>Registra (o actualiza) los datos del cliente para activar su licencia.</summary>
    Task<RegistroLicenciaResultado> RegistrarAsync(RegistroLicenciaEntrada e);

    /// <summary>Envía el código de confirmación del registro para el RFC.</summary>
    Task<RegistroLicenciaResultado> VerificarRegistroAsync(string rfc, string codigo);
}
