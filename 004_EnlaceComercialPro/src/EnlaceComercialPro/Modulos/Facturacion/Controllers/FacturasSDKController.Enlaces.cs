/*
 * Members that the FacturasSDKController pieces Editar, FacturaSdk, EnlazarBancor, ClonarDatosSat, CatalogoYResync, TimbradoManual, PolizaSdk and CatalogoCcc (and the older Contabilizar, ClienteYReenvio
 * and ImportarLote) call and that no piece declares, written from those callers. The statements of the
 * ERP-side reads (the SDK invoice, the Numcot check, the draft reservation, the caller's database
 * user, the SDK entry, its lines, the PDF path and the stamping state) are not in the source:
 * FacturasSdkEnlacesSql is a compile-only stand-in (every member ""), so those reads do not run here.
 */
using System.Data;
using System.Globalization;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        // The older copy's settings fields, for its carried pieces (Contabilizar and ImportarLote).
        private IConfiguration _configuration => _config;
        private long _empresaId => _config.GetValue<long>("Contabilidad:DefaultEmpresaId", 1);

        // A value for the hand-built JSON of GET invoice/{id}: booleans as JSON literals, anything
        // else as invariant text with JSON string escaping; null gives "".
        private static string FormatearIdSeguro(object? valor)
        {
            if (valor is null) return "";
            if (valor is bool b) return b ? "true" : "false";
            var texto = Convert.ToString(valor, CultureInfo.InvariantCulture) ?? "";
            return JsonEncodedText.Encode(texto).ToString();
        }

        private static string? LeerString(JsonElement obj, string name) => TextoJson(obj, name);

        // Only a JSON number that fits an Int64 is read; a string or anything else gives null.
        private static long? LeerLongNullable(JsonElement obj, string name)
            => obj.TryGetProperty(name, out var el) && el.ValueKind == JsonValueKind.Number && el.TryGetInt64(out var v)
                ? v : null;

        // The tax rate of a cloned line as a percentage (.12): a rate given as a fraction (0.16) is
        // read as 16.
        private static double ObtenerTasaImpuesto(double cantidad, double precio, double descuento, double tasaIva)
            => tasaIva > 0 && tasaIva <= 1 ? tasaIva * 100 : tasaIva;

        // Sends a document record to the bridge's invoice endpoint (sdk/generar-factura, as the create
        // action does) for reenviar-factura (ClienteYReenvio): success needs a 2xx status and no success:false in
        // the answer; the message is the bridge's message or error text, or its status.
        private async Task<(bool success, string message)> SendInvoiceToBridgeAsync(Dictionary<string, object?> registro)
        {
            using var client = _bridgeFactory.Create();
            var contenido = new StringContent(JsonSerializer.Serialize(registro), System.Text.Encoding.UTF8, "application/json");
            var respuesta = await client.PostAsync("sdk/generar-factura", contenido);
            var cuerpo = await respuesta.Content.ReadAsStringAsync();
            bool exito = respuesta.IsSuccessStatusCode;
            string? mensaje = null;
            try
            {
                using var doc = JsonDocument.Parse(string.IsNullOrWhiteSpace(cuerpo) ? "{}" : cuerpo);
                if (doc.RootElement.ValueKind == JsonValueKind.Object)
                {
                    if (doc.RootElement.TryGetProperty("success", out var s) && s.ValueKind == JsonValueKind.False) exito = false;
                    foreach (var nombre in new[] { "message", "error" })
                        if (mensaje is null && doc.RootElement.TryGetProperty(nombre, out var m) && m.ValueKind == JsonValueKind.String)
                            mensaje = m.GetString();
                }
            }
            catch (JsonException) { }
            return (exito, mensaje ?? $"HTTP {(int)respuesta.StatusCode}");
        }

        // First column of every row, trimmed; null values are skipped.
        private static async Task<List<string>> LoadStringColumnAsync(IDbConnection cn, string sql)
            => (await cn.QueryAsync<string?>(sql)).Where(s => s != null).Select(s => s!.Trim()).ToList();

        private static async Task<bool> NumcotValidoAsync(IDbConnection cn, int numcot)
            => await cn.ExecuteScalarAsync<int?>(FacturasSdkEnlacesSql.NumcotValido, new { numcot }) > 0;

        // The quote counters of GET resync-contadores (CatalogoYResync), over the quotes resync-pendientes
        // walks: invoiced, not voided, last version; Pendientes are those still marked to sync.
        private static Task<dynamic?> GetResyncContadoresAsync(SqlConnection cn)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(@"
                SELECT SUM(CASE WHEN ISNULL(p.prd_sincropdte,0) <> 0 THEN 1 ELSE 0 END) AS Pendientes,
                       COUNT(*) AS Total
                  FROM dbo.PRESUPUESTOCABECERA p WITH (NOLOCK)
                 WHERE ISNULL(p.prd_idfac,0) > 0
                   AND ISNULL(p.prd_anulado,0) = 0
                   AND p.prd_id = p.prd_idlpre");

        // The database user of the signed-in caller, as the quotes' prd_usualta holds it.
        private Task<string?> GetCurrentUserDbNameAsync(SqlConnection cn)
            => cn.ExecuteScalarAsync<string?>(FacturasSdkEnlacesSql.UsuarioBd, new { usuario = User?.Identity?.Name ?? "" });
    }

    internal static class PedidoServicioSDKHelpers
    {
        public static Task<dynamic?> GetInvoiceFromSDKAsync(SqlConnection cn, long documentId)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkEnlacesSql.FacturaSdk, new { documentId });
    }

    // The draft reservation and the audit row of POST timbrar (TimbradoManual).
    internal static class FacturasSdkTimbradoConexion
    {
        // Negative when the document is no longer a draft (nothing reserved).
        public static async Task<int> ReservarBorradorAsync(this SqlConnection cn, long documentId)
            => await cn.ExecuteAsync(FacturasSdkEnlacesSql.ReservarBorrador, new { documentId }) > 0 ? 1 : -1;

        public static Task<int> LiberarReservaBorradorAsync(this SqlConnection cn, long documentId)
            => cn.ExecuteAsync(FacturasSdkEnlacesSql.LiberarReservaBorrador, new { documentId });

        // The same read as ObtenerCfdiExistenteAsync; null when the document has no UUID.
        public static async Task<string?> OptenerFacturaUuidAsync(this SqlConnection cn, long documentId)
        {
            var uuid = await cn.QueryFirstOrDefaultAsync<string?>(
                "SELECT TOP 1 wUUID FROM dbo.dvc_Documentos WHERE DocumentoId = @docId", new { docId = documentId });
            return string.IsNullOrWhiteSpace(uuid) ? null : uuid;
        }

        public static Task EscribirBitacoraAsync(this SqlConnection cn, string usuario, string accion, string detalle, string? ip)
            => FacturasBitacoraDatos.AuditarAsync(cn, usuario, accion, detalle, ip);

        public static string? Ip(this HttpContext ctx) => ctx.Connection.RemoteIpAddress?.ToString();
    }

    // The SDK entry of a document and its lines, its lock, the PDF path and the stamping state (PolizaSdk).
    internal static class FacturasSdkPolizaConexion
    {
        public static Task<dynamic?> ObtenerPolizaSdkAsync(this SqlConnection cn, long id)
            => cn.QueryFirstOrDefaultAsync<dynamic?>(FacturasSdkEnlacesSql.PolizaSdk, new { id });

        public static Task<IEnumerable<dynamic>> ObtenerTransaccionesPolizaAsync(this SqlConnection cn, long idPoliza)
            => cn.QueryAsync<dynamic>(FacturasSdkEnlacesSql.TransaccionesPoliza, new { idPoliza });

        private static string ClaveBloqueo(long polizaId) => $"FacturasSDK.Poliza.{polizaId}";

        // Negative when another session holds the entry (sp_getapplock, as the PDF lock does).
        public static Task<int> AdquirirBloqueoPolizaAsync(this SqlConnection cn, long polizaId)
            => cn.ExecuteScalarAsync<int>(
                "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
                new { res = ClaveBloqueo(polizaId) });

        public static Task LiberarBloqueoPolizaAsync(this SqlConnection cn, long polizaId)
            => cn.ExecuteAsync("EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session'", new { res = ClaveBloqueo(polizaId) });

        public static Task<int> ActualizarPdfPathCfdiDatosAsync(this SqlConnection cn, long docId, string pdfPath)
            => cn.ExecuteAsync(FacturasSdkEnlacesSql.PdfPathCfdi, new { docId, pdfPath });

        // (stamp date, blocking status text, status code, document id); the id is null when the
        // document does not exist.
        public static async Task<(DateTime?, string?, int?, long?)> ObtenerEstadoTimbradoAsync(this SqlConnection cn, long documentId)
            => await cn.QueryFirstOrDefaultAsync<(DateTime?, string?, int?, long?)>(FacturasSdkEnlacesSql.EstadoTimbrado, new { documentId });
    }

    /* Compile-only stand-in: these statements are not in the source; each answers "". */
    internal static class FacturasSdkEnlacesSql
    {
        internal static string FacturaSdk => "";
        internal static string NumcotValido => "";
        internal static string ReservarBorrador => "";
        internal static string LiberarReservaBorrador => "";
        internal static string UsuarioBd => "";
        internal static string PolizaSdk => "";
        internal static string TransaccionesPoliza => "";
        internal static string PdfPathCfdi => "";
        internal static string EstadoTimbrado => "";
    }
}
