/*
 * The budget-ceiling and payables reads the PresupuestoDisponible piece of ComprasFlujoController calls as
 * ComprasFlujoRepository.*: the ceiling, its name and the month's committed amount joined to
 * ComprasPresupuestoDatos; the supplier purchases and receipts that can become payables over the
 * compile-only holder ComprasFlujoOcFacturasSql (their statements are not in the source).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static partial class ComprasFlujoRepository
{
    internal static Task<decimal?> ObtenerTechoVigenteAsync(SqlConnection con, string eje, int id, int anio, int mes) =>
        ComprasPresupuestoDatos.MontoAsync(con, eje, id, anio, mes);

    internal static async Task<string> ObtenerNombreTechoAsync(SqlConnection con, string eje, int id) =>
        await ComprasPresupuestoDatos.NombreEjeAsync(con, eje, id) ?? "";

    internal static Task<List<PresupuestoConsumoFila>> ObtenerPresupuestoMesAsync(SqlConnection con, string eje, DateTime desde, DateTime hasta, int id) =>
        ComprasPresupuestoDatos.ConsumoPorEjeAsync(con, eje, desde, hasta, id);

    internal static async Task<List<dynamic>> ObtenerComprasOrdenFacturacionAsync(SqlConnection con, string? q, long proveedorId) =>
        (await con.QueryAsync(ComprasFlujoOcFacturasSql.ComprasOrdenFacturacion, new { q, proveedorId })).ToList();

    internal static async Task<List<dynamic>> ObtenerRecibosOrdenFacturacionAsync(SqlConnection con, long proveedorId, string? q) =>
        (await con.QueryAsync(ComprasFlujoOcFacturasSql.RecibosOrdenFacturacion, new { proveedorId, q })).ToList();
}
