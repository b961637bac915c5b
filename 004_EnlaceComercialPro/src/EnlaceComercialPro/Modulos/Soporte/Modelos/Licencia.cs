/*
 * A customer licence row as LicenciasRepository reads it (written from its callers): the columns of
 * ECRMP_Licencias and the company, catalogue, quote, cadence and origin columns its listing adds.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

/// <summary>
/// Plain settable properties with no logic, so any caller can change any field; nullable types mark
/// values a row may lack, while non-nullable ones fall back to their defaults when not set.
/// </summary>
public class Licencia
{
    public int IdLicencia { get; set; }
    public int? IdEmpresa { get; set; }
    public int? IdProductoCatalogo { get; set; }
    /// <summary>
    /// Producto starts as an empty string rather than null, so it can be read without a null check
    /// even when nothing was assigned.
    /// </summary>
    public string Producto { get; set; } = "";
    public string? NumeroSerie { get; set; }
    public string? Version { get; set; }
    public string? Alias { get; set; }
    public string? TipoLicencia { get; set; }
    public string? Instalacion { get; set; }
    public int? Usuarios { get; set; }
    public string? AgenteAsignado { get; set; }
    public DateTime? FechaAdquisicion { get; set; }
    public DateTime? FechaVencimiento { get; set; }
    /// <summary>
    /// CostoMensual and ValorRenovacionEstimado are nullable, so null means no amount and is
    /// distinct from 0.
    /// </summary>
    public decimal? CostoMensual { get; set; }
    public string? CicloFacturacion { get; set; }
    public decimal? ValorRenovacionEstimado { get; set; }
    /// <summary>
    /// EsSuscripcion, EsMultiempresa and HastaFechaRenovacion are plain bool, so an unset value
    /// reads as false, not unknown.
    /// </summary>
    public bool EsSuscripcion { get; set; }
    public string? Estatus { get; set; }
    public string? Notas { get; set; }
    public string? Modalidad { get; set; }
    public bool EsMultiempresa { get; set; }
    public string? NombrePersonalizado { get; set; }
    public string? RutaCertificado { get; set; }
    public string? CreadoPor { get; set; }
    public DateTime? FechaCreacion { get; set; }
    /// <summary>
    /// Renovaciones is a non-nullable int that reads 0 until set.
    /// </summary>
    public int Renovaciones { get; set; }
    public string? EmpresaRazon { get; set; }
    public string? EmpresaRfc { get; set; }
    public string? ProductoCodigo { get; set; }
    public string? Fabricante { get; set; }
    public string? Color { get; set; }
    public DateTime? CotizacionFecha { get; set; }
    public string? CotizacionEstatus { get; set; }
    public string? CotizacionFolio { get; set; }
    public int? CotizacionId { get; set; }
    public DateTime? CadenciaInicio { get; set; }
    public int? CadenciaPaso { get; set; }
    public bool HastaFechaRenovacion { get; set; }
    public string? OrigenNombre { get; set; }
    public DateTime? RenovCadenciaFecha { get; set; }
}
