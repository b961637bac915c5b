/*
 * Reads of a received CFDI in the company's ADD databases that ComprasFlujoController's Complementos piece calls
 * (ComprasFlujoData), written from its callers: the flow database of the RFC, the CFDI's header,
 * concepts, transferred and withheld taxes, and its stored XML. The database names reach the
 * statements only after the caller's DbNameOk check. The statements are not in the source
 * (ComprasFlujoSql, compile-only), so these reads do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class ComprasFlujoData
{
    internal static async Task<string> ResolverBdFlujoAsync(SqlConnection cn, string rfc) =>
        await cn.ExecuteScalarAsync<string?>(ComprasFlujoSql.AddBdFlujo, new { rfc = (rfc ?? "").Trim() }) ?? "";

    internal static Task<dynamic?> ObtenerEncabezadoAsync(SqlConnection cn, string db, string uuid, string rfc) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(string.Format(ComprasFlujoSql.AddCfdiEncabezado, db), new { uuid, rfc });

    internal static async Task<IEnumerable<object>> ObtenerConceptosAsync(SqlConnection cn, string db, Guid id) =>
        await cn.QueryAsync<object>(string.Format(ComprasFlujoSql.AddCfdiConceptos, db), new { id });

    internal static async Task<IEnumerable<object>> ObtenerTrasladosAsync(SqlConnection cn, string db, Guid id) =>
        await cn.QueryAsync<object>(string.Format(ComprasFlujoSql.AddCfdiTraslados, db), new { id });

    internal static async Task<IEnumerable<object>> ObtenerRetencionesAsync(SqlConnection cn, string db, Guid id) =>
        await cn.QueryAsync<object>(string.Format(ComprasFlujoSql.AddCfdiRetenciones, db), new { id });

    internal static Task<string?> ObtenerXmlAsync(SqlConnection cn, string contentDb, string metaDb, string uuid, string rfc) =>
        cn.ExecuteScalarAsync<string?>(string.Format(ComprasFlujoSql.AddCfdiXml, contentDb, metaDb), new { uuid, rfc });
}
