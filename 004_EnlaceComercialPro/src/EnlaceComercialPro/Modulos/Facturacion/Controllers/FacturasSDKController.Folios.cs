/*
 * What FacturasSDKController.ConsultarFolios (invoice numbers queued on the bridge, with the TAML query-log as the
 * local fallback) and .ValidarTimbrado (the header check before stamping) call and no copy holds, written from
 * those callers. The query-log and header statements are not in the source: FacturasSdkFoliosSql is
 * a compile-only stand-in (every member ""), so the local fallbacks and the header check do not run here.
 */
using System.Data;
using System.Text.Json;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        // The document type codes of the header check; their values are not in the source (compile-only 0).
        private enum TipoDoc { Factura = 0 }

        // True only for text that parses as a JSON array.
        internal static bool EsListaJson(string? texto)
        {
            if (string.IsNullOrWhiteSpace(texto)) return false;
            try
            {
                using var doc = JsonDocument.Parse(texto);
                return doc.RootElement.ValueKind == JsonValueKind.Array;
            }
            catch (JsonException)
            {
                return false;
            }
        }

        private static async Task<List<dynamic>> EjecutarTamlListaAsync(IDbConnection cn)
            => (await cn.QueryAsync<dynamic>(FacturasSdkFoliosSql.TamlRecientes)).ToList();

        private static async Task<List<dynamic>> EjecutarTamlPendientesAsync(IDbConnection cn)
            => (await cn.QueryAsync<dynamic>(FacturasSdkFoliosSql.TamlPendientes)).ToList();

        private static async Task<List<dynamic>> EjecutarTamlHistorialAsync(IDbConnection cn)
            => (await cn.QueryAsync<dynamic>(FacturasSdkFoliosSql.TamlHistorial)).ToList();

        private static async Task<List<dynamic>> EjecutarTamlLocalAsync(IDbConnection cn)
            => (await cn.QueryAsync<dynamic>(FacturasSdkFoliosSql.TamlLocal)).ToList();

        private static Task<dynamic?> ObtenerEncabezadoDocAsync(IDbConnection cn, long docId, int tipoDoc)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkFoliosSql.EncabezadoDoc, new { docId, tipoDoc });

        private static async Task<bool> EsTipoDocConRelacionAsync(IDbConnection cn, int tipoDocId)
            => await cn.ExecuteScalarAsync<int>(FacturasSdkFoliosSql.TipoDocConRelacion, new { tipoDocId }) > 0;

        private static Task<int> ContarDocumentosRelacionadosAsync(IDbConnection cn, long docId, int tipoRelacion)
            => cn.ExecuteScalarAsync<int>(FacturasSdkFoliosSql.DocumentosRelacionados, new { docId, tipoRelacion });
    }

    /* Compile-only stand-in: these statements are not in the source; each answers "". */
    internal static class FacturasSdkFoliosSql
    {
        internal static string TamlRecientes => "";
        internal static string TamlPendientes => "";
        internal static string TamlHistorial => "";
        internal static string TamlLocal => "";
        internal static string EncabezadoDoc => "";
        internal static string TipoDocConRelacion => "";
        internal static string DocumentosRelacionados => "";
    }
}
