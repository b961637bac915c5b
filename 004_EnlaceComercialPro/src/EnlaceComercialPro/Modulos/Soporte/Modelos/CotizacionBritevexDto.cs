/*
 * Carries one licence lookup together with its price quote: licence details, purchase type, and
 * base, pre-tax and tax-inclusive prices. Every member is nullable, so values absent from the
 * source stay null.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class CotizacionBritevexDto
{
    public string? Serie { get; set; }
    public string? Lote { get; set; }
    public int? ProductoStoreId { get; set; }
    public string? ProductoNombre { get; set; }
    public string? VersionLic { get; set; }
    public int? Usuarios { get; set; }
    public bool? Multiempresa { get; set; }
    public string? Vigencia { get; set; }
    public string? RegistradoA { get; set; }
    public string? Rfc { get; set; }

    public int? TipoCompraId { get; set; }
    public decimal? PrecioBase { get; set; }
    public decimal? PrecioSinIva { get; set; }
    public decimal? PrecioConIva { get; set; }
    public string? Origen { get; set; }

    // El JSON completo se usa para enriquecer; la UI puede ignorarlo.
    public System.Text.Json.JsonElement? RawLicense { get; set; }
    /// <summary>
    /// Keeping the payloads as JsonElement rather than typed members keeps every field, including
    /// ones not mapped to the properties above.
    /// </summary>
    public System.Text.Json.JsonElement? RawQuote { get; set; }
}
