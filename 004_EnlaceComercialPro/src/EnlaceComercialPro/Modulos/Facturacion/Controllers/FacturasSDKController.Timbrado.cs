/*
 * What FacturasSDKController.TimbrarDocumento (POST {documentId}/timbrar) calls and no copy holds, written from
 * that caller: the reads of the sales document (nv_facturas generation), its currency, CFDI data,
 * lines and customer, the local update after the bridge stamped, and the line-discount rule. The
 * statements are not in the source: FacturasSdkTimbradoSql is a compile-only stand-in (every
 * member ""), so the reads do not run here.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        private static Task<dynamic?> GetDocumentoUnifiedAsync(IDbConnection cn, long documentId)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkTimbradoSql.DocumentoUnificado, new { documentId });

        private static async Task<string> ObtenerCodigoMonedaAsync(IDbConnection cn, long monedaId)
            => await cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkTimbradoSql.CodigoMoneda, new { monedaId }) ?? "";

        private static async Task<string> ObtenerCodigoMonedaSdkAsync(IDbConnection cn, long monedaId)
            => await cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkTimbradoSql.CodigoMonedaSdk, new { monedaId }) ?? "";

        private static Task<dynamic?> ObtenerDatosCfdiAsync(IDbConnection cn, long documentId, ISet<string> columnas)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkTimbradoSql.DatosCfdi, new { documentId });

        private static async Task<List<dynamic>> GetConceptosFacturaAsync(IDbConnection cn, long documentId, bool conGastosPorConcepto)
            => (await cn.QueryAsync<dynamic>(
                conGastosPorConcepto ? FacturasSdkTimbradoSql.ConceptosConGastos : FacturasSdkTimbradoSql.Conceptos,
                new { documentId })).ToList();

        private static Task<dynamic?> ObtenerClienteAsync(IDbConnection cn, long clienteId)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkTimbradoSql.Cliente, new { clienteId });

        // After the bridge stamped: the local invoice takes the stamped invoice id, customer and currency.
        private async Task ActualizarFacturaPorSerieFolioAsync(long facturaId, dynamic doc, string moneda, dynamic? datosCfdi,
            List<dynamic> conceptos, bool hasMonedasSdk, ISet<string> columnas, bool hasGastosXConceptos, long clienteId)
        {
            await using var cn = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
            await cn.ExecuteAsync(FacturasSdkTimbradoSql.ActualizarFactura,
                new { facturaId, serie = (string?)doc.serie, folio = (object?)doc.folio, moneda, clienteId });
        }

        // Discount of a line: the percentage of quantity x price plus the fixed amount, rounded to
        // cents, never below 0 nor above the line amount.
        internal static decimal CalcularDescuentoLinea(double cantidad, double precio, double porcentaje, double fijo)
        {
            var importe = (decimal)cantidad * (decimal)precio;
            var descuento = importe * (decimal)porcentaje / 100m + (decimal)fijo;
            if (descuento < 0m) descuento = 0m;
            if (importe >= 0m && descuento > importe) descuento = importe;
            return decimal.Round(descuento, 2, MidpointRounding.AwayFromZero);
        }
    }

    /* Compile-only stand-in: these statements are not in the source; each answers "". */
    internal static class FacturasSdkTimbradoSql
    {
        internal static string DocumentoUnificado => "";
        internal static string CodigoMoneda => "";
        internal static string CodigoMonedaSdk => "";
        internal static string DatosCfdi => "";
        internal static string Conceptos => "";
        internal static string ConceptosConGastos => "";
        internal static string Cliente => "";
        internal static string ActualizarFactura => "";
    }
}
