/*
 * The names MovilVendedorServicio calls the salesperson-app rules by; each is the rule of
 * ReglasMovilVendedor that does that job.
 */
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static partial class ReglasMovilVendedor
{
    public static List<PartidaAgrupada> AgruparPartidas(IEnumerable<MovilPartidaReq> partidas) => Agrupar(partidas);

    public static string ArmarDetalle(JsonArray items, string ordenCompra) => DetalleJson(items, ordenCompra);

    public static bool PedidoPropio(string? dueno, string usuario, bool esAdmin) => PuedeVerPedido(dueno, usuario, esAdmin);

    public static TotalesPedidoMovil TotalPedido(string? detalleJson) => Totales(detalleJson);

    public static DateTime MasReciente(IReadOnlyCollection<DateTime> fechas, DateTime ahora) => Hasta(fechas, ahora);
}
