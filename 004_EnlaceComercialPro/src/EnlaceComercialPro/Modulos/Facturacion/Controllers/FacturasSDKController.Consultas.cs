/*
 * The look-ups of FacturasSDKController.Lecturas (token use, document image, AI-extracted data, documents
 * of a counter-receipt, history) and .DocumentoBridge (the document read next to the bridge's), written from
 * those callers. Their statements are not in the source: FacturasSdkConsultasSql is a compile-only
 * stand-in (every member ""), so these reads do not run here.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        // Database name of a connection string; "" when it names none.
        private static string GetDatabaseName(string? connectionString)
        {
            if (string.IsNullOrWhiteSpace(connectionString)) return "";
            try { return new SqlConnectionStringBuilder(connectionString).InitialCatalog ?? ""; }
            catch (ArgumentException) { return ""; }
        }

        private static Task<IEnumerable<dynamic>> QueryConsumoTokensAsync(IDbConnection cn)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.ConsumoTokens);

        private static Task<dynamic?> QueryDocumentoImagenAsync(IDbConnection cn, long docId)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkConsultasSql.DocumentoImagen, new { docId });

        private static Task<long?> QueryDocumentoOwnerAsync(IDbConnection cn, long documentId)
            => cn.QueryFirstOrDefaultAsync<long?>(FacturasSdkConsultasSql.DocumentoOwner, new { documentId });

        private static Task<IEnumerable<dynamic>> QueryDatosExtraidosAsync(IDbConnection cn, long documentId)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.DatosExtraidos, new { documentId });

        private static Task<IEnumerable<dynamic>> QueryDocumentosPorCotizacionAsync(IDbConnection cn, int crId, long? clienteId)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.DocumentosPorCotizacion, new { crId, clienteId });

        private static Task<IEnumerable<dynamic>> QueryHistorialAsync(IDbConnection cn)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.Historial);
    }

    internal static class DocumentoDataService
    {
        public static Task<dynamic?> GetSysUsuarioAsync(IDbConnection cn, long id)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkConsultasSql.SysUsuario, new { id });

        // The existing columns of the table select the optional ones, as FacturasConsultasDatos does.
        public static Task<dynamic?> GetDocCabeceraExpandoAsync(IDbConnection cn, long id, ISet<string> columnas)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkConsultasSql.DocCabecera, new { id });

        public static Task<dynamic?> GetCfdExpandoAsync(IDbConnection cn, long id, ISet<string> columnas)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkConsultasSql.DocCfd, new { id });

        public static Task<IEnumerable<dynamic>> GetPartidasAsync(IDbConnection cn, long id)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.Partidas, new { id });

        public static Task<IEnumerable<dynamic>> GetImpuestosAsync(IDbConnection cn, long id)
            => cn.QueryAsync<dynamic>(FacturasSdkConsultasSql.Impuestos, new { id });
    }

    internal static class FacturacionGestoriaEjecutaDataService
    {
        public static Task<string?> GetGestoriaValorAsync(IDbConnection cn, long valor)
            => cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkConsultasSql.GestoriaValor, new { valor });
    }

    /* Compile-only stand-in: these statements are not in the source; each answers "". */
    internal static class FacturasSdkConsultasSql
    {
        internal static string ConsumoTokens => "";
        internal static string DocumentoImagen => "";
        internal static string DocumentoOwner => "";
        internal static string DatosExtraidos => "";
        internal static string DocumentosPorCotizacion => "";
        internal static string Historial => "";
        internal static string SysUsuario => "";
        internal static string DocCabecera => "";
        internal static string DocCfd => "";
        internal static string Partidas => "";
        internal static string Impuestos => "";
        internal static string GestoriaValor => "";
    }
}
