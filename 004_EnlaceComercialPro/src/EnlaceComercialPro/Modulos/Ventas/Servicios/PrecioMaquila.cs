/*
 * Compile-only stand-in for the maquila price rule that PedidosController.NuevoPedido applies to an external
 * customer's line (the corrected price and its "erno" mark, from the customer's pieces per kilo
 * and normal price). Its formula and inputs are not in the source, and no query of the source
 * reads pieces per kilo: it answers 0, so the caller refuses such a line with its own message.
 */
namespace EnlaceComercialPro.Modulos.Ventas;

public static class PrecioMaquila
{
    public static (decimal Precio, decimal Erno) CorrectorPrecioMaquila(this IDictionary<string, object?> precio, decimal precioNegociado)
        => (0m, 0m);
}
