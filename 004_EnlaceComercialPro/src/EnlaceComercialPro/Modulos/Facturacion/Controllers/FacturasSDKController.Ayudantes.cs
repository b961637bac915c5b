/*
 * What the main part (and the PartidaDeFila piece) of FacturasSDKController call and no copy holds, written from those
 * callers: the latest stamp state and the issued CFDI of a document (the same dv_Timbre /
 * dvc_Documentos columns the list and e-mail queries read), the client-regime look-ups of the
 * pre-stamp check, the grid-column defaults and the line-discount rule. Statements and values that
 * are not in the source stand in FacturasSdkSql (compile-only, "").
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        private sealed record CfdiExistente(string? Uuid, string? Estatus);

        // Columns of the invoice list (GET listar), the default when no grid configuration is found.
        private static readonly IReadOnlyList<string> LIST_SDK = new[]
        {
            "Estatus", "CtaCliente", "CtaClientePortal", "DocumentoID", "Serie", "Folio", "Fecha",
            "Moneda", "Total", "EstadoTimbre", "NombreXml", "TipoDoc"
        };

        // The grid-configuration file of the SDK; its name is not in the source, so none is found
        // and GET grid-columns answers LIST_SDK.
        private static string? ConfigPath => string.IsNullOrEmpty(FacturasSdkSql.ArchivoConfiguracionGrid) ? null : FacturasSdkSql.ArchivoConfiguracionGrid;

        // Latest state in dv_Timbre of the document (PREVIEW, ...), null when it has none.
        private static Task<string?> ObtenerEstadoTimbreAsync(IDbConnection cx, long docId)
            => cx.QueryFirstOrDefaultAsync<string?>(
                "SELECT TOP 1 Estado FROM dv_Timbre WHERE DocumentoId = @docId ORDER BY Fechareg DESC", new { docId });

        private async Task<CfdiExistente?> ObtenerCfdiExistenteAsync(long docId)
        {
            await using var cx = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
            return await cx.QueryFirstOrDefaultAsync<CfdiExistente>(
                "SELECT TOP 1 wUUID AS Uuid, Estatus FROM dbo.dvc_Documentos WHERE DocumentoId = @docId", new { docId });
        }

        private static bool EsTipoProcesoNotaCredito(string? tipoProceso)
            => !string.IsNullOrWhiteSpace(tipoProceso)
               && string.Equals(tipoProceso.Trim(), FacturasSdkSql.TipoProcesoNotaCredito, StringComparison.OrdinalIgnoreCase);

        private static Task<string?> ObtenerRegimenClienteAsync(IDbConnection cn, string ctaCliente)
            => string.IsNullOrWhiteSpace(ctaCliente) ? Task.FromResult<string?>(null)
               : cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkSql.RegimenPorCliente, new { cta = ctaCliente });

        private static Task<string?> ObtenerRegimenPorRfcAsync(IDbConnection cn, string rfc)
            => string.IsNullOrWhiteSpace(rfc) ? Task.FromResult<string?>(null)
               : cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkSql.RegimenPorRfc, new { rfc });

        private static Task<string?> ObtenerRegimenDesdeFacturasPrevias(IDbConnection cn, string ctaCliente)
            => string.IsNullOrWhiteSpace(ctaCliente) ? Task.FromResult<string?>(null)
               : cn.QueryFirstOrDefaultAsync<string?>(FacturasSdkSql.RegimenDeFacturasPrevias, new { cta = ctaCliente });

        // The PDF-link request of the PdfBloqueado piece: the invoice's state, and a session applock per invoice taken
        // and released on the caller's connection (sp_getapplock answers < 0 when it is not granted).
        private static Task<dynamic?> ObtenerDatosFacturaAsync(IDbConnection cn, long id)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkSql.DatosFacturaPdf, new { id });

        private static string ClaveLock(long id) => $"FacturasSDK.Pdf.{id}";

        private static Task<int> AdquirirLockAsync(IDbConnection cn, long id)
            => cn.ExecuteScalarAsync<int>(
                "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
                new { res = ClaveLock(id) });

        private static Task LiberarLockAsync(IDbConnection cn, long id)
            => cn.ExecuteAsync("EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session'", new { res = ClaveLock(id) });

        // Discount of a line: the stored discount when there is one, otherwise what quantity x price
        // exceeds the line total by; never negative.
        internal static decimal CalcularDescuento(decimal cantidad, decimal precio, decimal total, decimal descuento)
        {
            if (descuento > 0m) return descuento;
            var diferencia = cantidad * precio - total;
            return diferencia > 0m ? decimal.Round(diferencia, 2) : 0m;
        }
    }

    /* Compile-only stand-in: these statements and values of the SDK invoice controller are not in the source; each answers "". */
    internal static class FacturasSdkSql
    {
        internal static string ArchivoConfiguracionGrid => "";
        internal static string TipoProcesoNotaCredito => "";
        internal static string RegimenPorCliente => "";
        internal static string RegimenPorRfc => "";
        internal static string RegimenDeFacturasPrevias => "";
        internal static string DatosFacturaPdf => "";
    }
}
