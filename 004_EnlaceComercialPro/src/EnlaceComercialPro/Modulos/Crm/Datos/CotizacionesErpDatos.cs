/*
 * The quotations' reads from the ERP database (invoice folio of an order, product catalogue, list
 * prices, legacy product-key seed), written from their callers. Their statements are not in the
 * source: the Sql* members are compile-only stand-ins answering "", so these reads fail here and
 * the controller takes its own fallback (no folio, ok=false, approval pending).
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class CotizacionesErpDatos
{
    private static string SqlPedidoFacturaFolios => "";
    private static string SqlProductosCotizacion => "";
    private static string SqlPreciosListaMaestro => "";
    private static string SqlSemillaLegacy => "";

    public static async Task<Dictionary<int, string>> PedidoFacturaFoliosAsync(this SqlConnection cn, IEnumerable<int> idsPedido)
        => (await cn.QueryAsync<(int IdPedido, string Folio)>(SqlPedidoFacturaFolios, new { ids = idsPedido.ToArray() }))
            .GroupBy(r => r.IdPedido).ToDictionary(g => g.Key, g => g.First().Folio);

    public static Task<IEnumerable<dynamic>> BuscarProductosCotizacionAsync(this SqlConnection cn, string? q)
        => cn.QueryAsync(SqlProductosCotizacion, new { q = (q ?? "").Trim() });

    public static async Task<Dictionary<int, decimal>> ConsultarPreciosListaMaestroMapAsync(this SqlConnection cn, int[] ids)
        => (await cn.QueryAsync<(int ProductID, decimal Precio)>(SqlPreciosListaMaestro, new { ids }))
            .GroupBy(r => r.ProductID).ToDictionary(g => g.Key, g => g.First().Precio);

    public static Task<IEnumerable<MapeoRowDto>> BuscarSemillaLegacyAsync(this SqlConnection cn, string[] claves)
        => cn.QueryAsync<MapeoRowDto>(SqlSemillaLegacy, new { lista = claves });
}
