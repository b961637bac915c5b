/*
 * Carries one invoice line being edited: product, quantity, price, discount, catalog keys and
 * optional tax settings.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Modelos
{
    public sealed record PartidaEdicion(
        long ProductoId, string Clave, string Descripcion,
        decimal Cantidad, decimal Precio, decimal Descuento,
        string ClaveProdServ, string ClaveUnidad, string Unidad,
        string? Comentario, string? ObjetoImpuesto, string? TipoImpuesto,
        decimal? TasaIeps, decimal? TaxPerc);
}
