/*
 * Chooses the screen titles and the visibility scope for the order list and order generation pages
 * from the role, the prospect id and the name.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>Reglas puras de /Ventas/Pedidos y /Ventas/Generar.</summary>
public static class ReglasPantallasVentas
{
    // Roles que sólo ven sus propios pedidos.
    public static bool EsClientePedidos(string rol) => rol == "CLIENTE" || rol == "PROSPECTO";

    public static string TituloPedidos(bool esCliente) =>
        esCliente ? "Mis pedidos" : "Seguimiento de pedidos";

    /// <summary>
    /// Any non-empty prospect id switches the page to the quote title.
    /// </summary>
    public static string TituloGenerar(string? prospectoId) =>
        !string.IsNullOrEmpty(prospectoId) ? "Cotizar para el cliente" : "Generar pedido";

    // Nombre por defecto del prospecto sin nombre.
    public static string NombreProspecto(string? nombre) => nombre ?? "Prospecto";
}
