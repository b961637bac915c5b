/*
 * Flat row for one captured quote, shaped like the quote DTO but adding an Id, purchase-type name,
 * currency and capture time.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class CotizacionBritevexRow
{
    public int Id { get; set; }
    public string? Serie { get; set; }
    public string? ProductoNombre { get; set; }
    public string? VersionLic { get; set; }
    public int? Usuarios { get; set; }
    public bool? Multiempresa { get; set; }
    public string? VigenciaLicencia { get; set; }
    public string? RegistradoA { get; set; }
    public string? RfcLicencia { get; set; }
    public int? TipoCompraId { get; set; }
    public string? TipoCompra { get; set; }
    public decimal? PrecioBase { get; set; }
    public decimal? PrecioSinIva { get; set; }
    public decimal? PrecioConIva { get; set; }
    public string? Moneda { get; set; }
    /// <summary>
    /// Not nullable, so a row that never sets it holds DateTime.MinValue.
    /// </summary>
    public System.DateTime CapturadoUtc { get; set; }
}
