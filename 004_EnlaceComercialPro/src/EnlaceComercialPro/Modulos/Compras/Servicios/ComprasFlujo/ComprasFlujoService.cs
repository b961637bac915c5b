/*
 * Data routines that ComprasFlujoController's RetornoYSaldos piece calls as ConnFactory.* and ComprasFlujoService.*,
 * written from their callers (also the ValidacionCfdi piece: the supplier price selection and RFC): the return model and strategy of a purchase, the company's RFC row, the
 * supplier's export rows, the balances list and the supplier's documents. The company RFC row is read
 * through the module's data class; the other statements are not in the source (ComprasFlujoSql,
 * compile-only), so they do not run here.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class ConnFactory
{
    internal static SqlConnection Create(string cs) => new(cs);
}

internal static class ComprasFlujoService
{
    internal static async Task<long> ResolverModeloRetornoAsync(SqlConnection cn, long idModelo) =>
        await cn.ExecuteScalarAsync<long?>(ComprasFlujoSql.RetornoModeloProveedor, new { idModelo }) ?? 0L;

    internal static Task<int> AplicarEstrategiaRetornoAsync(SqlConnection cn, long idEstrategia, long idProveedor) =>
        cn.ExecuteAsync(ComprasFlujoSql.RetornoAplicarEstrategia, new { idEstrategia, idProveedor });

    internal static Task<int> ActualizarRetornoAsync(SqlConnection cn, int id) =>
        cn.ExecuteAsync(ComprasFlujoSql.RetornoActualizar, new { id });

    internal static Task<RfcEntidadFila?> ObtenerRfcEntidadAsync(SqlConnection cn) =>
        cn.QueryFirstOrDefaultAsync<RfcEntidadFila?>(ComprasFlujoSql.RfcEntidad);

    internal static Task<IEnumerable<dynamic>> ListarFilasExportacionAsync(SqlConnection cn, long proveedorId) =>
        cn.QueryAsync(ComprasFlujoSql.ProveedorExportacion, new { proveedorId });

    internal static async Task<bool> ExisteEsquemaAsync(SqlConnection cn) =>
        await cn.ExecuteScalarAsync<int?>(ComprasFlujoSql.SaldosEsquema) > 0;

    /// <summary>Página de saldos; sin esquema no hay nada que listar. dbContab: la base de CFDI ya validada (o null).</summary>
    internal static async Task<(List<dynamic> items, int total)> ListarSaldosAsync(SqlConnection cn, bool esquemaOk, string? dbContab,
        string saldoSql, bool soloSaldo, string? search, int offset, int size)
    {
        if (!esquemaOk) return (new List<dynamic>(), 0);
        var p = new { soloSaldo, search = string.IsNullOrWhiteSpace(search) ? null : search.Trim(), offset, size };
        using var m = await cn.QueryMultipleAsync(ComprasFlujoSql.SaldosPagina(dbContab, saldoSql), p);
        var items = (await m.ReadAsync()).ToList();
        var total = await m.ReadFirstOrDefaultAsync<int?>() ?? items.Count;
        return (items, total);
    }

    internal static async Task<List<dynamic>> ListarDocumentosProveedorAsync(SqlConnection cn, bool esquemaOk, string folioSql, string saldoSql, long provId) =>
        esquemaOk ? (await cn.QueryAsync(ComprasFlujoSql.DocumentosProveedor(folioSql, saldoSql), new { provId })).ToList() : new List<dynamic>();

    internal static Task<int> MarcarSelProvAsync(SqlConnection cn, long supplierId, long productoId, double precio, double? precioPrev,
        DateTime? vigencia, string unidad, double? minimo, string moneda, string origen, string usuario) =>
        cn.ExecuteAsync(ComprasFlujoSql.ProveedorSeleccionPrecio,
            new { supplierId, productoId, precio, precioPrev, vigencia, unidad, minimo, moneda, origen, usuario });

    internal static Task<RfcEntidadFila?> CargarRfcProveedorAsync(SqlConnection cn, long provId) =>
        cn.QueryFirstOrDefaultAsync<RfcEntidadFila?>(ComprasFlujoSql.RfcProveedor, new { provId });
}
