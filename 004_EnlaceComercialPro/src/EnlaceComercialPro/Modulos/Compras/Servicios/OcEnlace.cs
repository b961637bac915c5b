/*
 * Holds one public-link row of a purchase order, with read-only aliases that return the stored
 * properties under other names.
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios;

/// <summary>Fila de dbo.OC_EnlacePublico (enlace publico de una OC).</summary>
public sealed class OcEnlace
{
    public long Id { get; set; }
    public string EmpresaId { get; set; } = "";
    public long OcId { get; set; }
    public DateTime FechaExpira { get; set; }
    public string? RespuestaProveedor { get; set; }
    public string? NombreProveedorResolvio { get; set; }
    public DateTime? FechaResolucion { get; set; }

    /// <summary>
    /// Each alias only reads its stored property, so setting the stored one changes the alias.
    /// </summary>
    public long OcDocumentId => OcId;
    public string? Respuesta => RespuestaProveedor;
    public string? RespuestaNombre => NombreProveedorResolvio;
    public DateTime? RespuestaFecha => FechaResolucion;
    public DateTime Expira => FechaExpira;
}
