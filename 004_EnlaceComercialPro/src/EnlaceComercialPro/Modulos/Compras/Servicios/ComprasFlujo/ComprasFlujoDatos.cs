/*
 * Data routines of the purchase flow that ComprasFlujoController's pieces call as Db.* and Cs.*,
 * written from their callers: purchase requests with their SAT proof and quotation files, the recent
 * notices and the latest purchases in a date window. Their statements are not in the source
 * (ComprasFlujoSql, compile-only), so these reads do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal sealed class ComprobanteSatBin
{
    public byte[]? Pdf { get; set; }
    public string? PdfNombre { get; set; }
    public byte[]? Xml { get; set; }
    public string? XmlNombre { get; set; }
}

internal static class Db
{
    internal static async Task<List<dynamic>> CFConsultarSolicitudesAsync(SqlConnection cn, string? estado, string? search) =>
        (await cn.QueryAsync(ComprasFlujoSql.SolicitudesListar,
            new { estado = string.IsNullOrWhiteSpace(estado) ? null : estado.Trim(), search = string.IsNullOrWhiteSpace(search) ? null : search.Trim() })).ToList();

    internal static Task<ComprobanteSatBin?> CFObtenerSatComprobanteBinAsync(SqlConnection cn, long id) =>
        cn.QueryFirstOrDefaultAsync<ComprobanteSatBin?>(ComprasFlujoSql.SolicitudComprobanteSat, new { id });

    internal static Task<byte[]?> CFObtenerCotizadorBinAsync(SqlConnection cn, long id) =>
        cn.QueryFirstOrDefaultAsync<byte[]?>(ComprasFlujoSql.SolicitudCotizador, new { id });

    internal static async Task<List<dynamic>> CFListarAvisosAsync(SqlConnection cn, string? q, int top) =>
        (await cn.QueryAsync(ComprasFlujoSql.AvisosRecientes, new { q = string.IsNullOrWhiteSpace(q) ? null : q.Trim(), top })).ToList();
}

internal static class Cs
{
    internal static async Task<List<dynamic>> ConsultarUltimasComprasFlujoAsync(SqlConnection cn, DateTime? desde, DateTime? hasta) =>
        (await cn.QueryAsync(ComprasFlujoSql.UltimasCompras, new { desde, hasta })).ToList();
}
