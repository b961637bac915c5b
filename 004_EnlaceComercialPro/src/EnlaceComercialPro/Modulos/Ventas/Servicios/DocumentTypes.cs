/*
 * Compile-only stand-in for the sync keys of the re-invoice document types that
 * PedidosController.LeerDocLorlerelAsync compares an order's document type with. Their values are
 * not in the source: each answers null, so no document counts as re-invoiced here.
 */
namespace EnlaceComercialPro.Modulos.Ventas;

public static class DocumentTypes
{
    public const string? SYNC_KEY_RE_FACTURA = null;
    public const string? SYNC_KEY_RE_FACTURA_INGRESO = null;
}
