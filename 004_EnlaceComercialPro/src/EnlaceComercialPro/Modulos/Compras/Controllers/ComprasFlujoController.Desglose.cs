/*
 * Backs the purchasing endpoints: two GET actions send receipt-breakdown requests to the SDK
 * service through SdkCallService.ProxyTexto, and the invoice-to-order link delegates to
 * LigarFacturaAOCCore behind anti-forgery, rate-limit and size guards. Every error text that can
 * reach a client passes through MensajeNegocioSeguro, either directly or via ExtraerMensaje for
 * JSON error bodies. The remaining static helpers validate database names, e-mail addresses and
 * axis codes, check configuration and role claims, and read typed fields from a JSON request body
 * without throwing.
 */
using System.Net.Mail;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;

// ── ComprasFlujoController ──
namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>Extrae el mensaje legible de una respuesta de error y lo
        /// SANEA para exponerlo en una ruta de error al cliente: si parece
        /// rastro técnico (SQL, stacktrace, constraint) o excede un largo
        /// plausible de mensaje de negocio, se sustituye por uno neutro.</summary>
        private static string ExtraerMensaje(string json)
        {
            string? m = null;
            try
            {
                using var doc = JsonDocument.Parse(json);
                // Precedence is "mensaje", then "error", then "message", and only string values
                // count, so {"mensaje":5,"error":"x"} yields "x".
                if (doc.RootElement.TryGetProperty("mensaje", out var p1) && p1.ValueKind == JsonValueKind.String) m = p1.GetString();
                else if (doc.RootElement.TryGetProperty("error", out var p2) && p2.ValueKind == JsonValueKind.String) m = p2.GetString();
                else if (doc.RootElement.TryGetProperty("message", out var p3) && p3.ValueKind == JsonValueKind.String) m = p3.GetString();
            }
            catch { }
            // Invalid JSON or no usable property leaves m null, which the sanitizer turns into the
            // generic message.
            return MensajeNegocioSeguro(m);
        }

        private static string MensajeNegocioSeguro(string? m)
        {
            m = (m ?? "").Trim();
            // Empty, multi-line or overlong text is replaced, so a 301-character message never
            // reaches the client.
            if (m.Length == 0 || m.Length > 300 || m.Contains('\n') || m.Contains('\r')) return "Ocurrió un error al procesar tu solicitud.";
            var bajo = m.ToLowerInvariant();
            // Matching uses a lowercased copy, but the accepted message keeps its original casing.
            foreach (var rastro in _rastrosTecnicos) if (bajo.Contains(rastro)) return "Ocurrió un error al procesar tu solicitud.";
            return m;
        }

        // ── desglose + ligar-oc ──
        /// <summary>Desglose de las recepciones de una OC (POST /api/ConsultaRecepcionOC/desglose).</summary>
        [HttpGet("desglose/{ocId:long}")]
        public async Task<IActionResult> Desglose(long ocId)
        {
            try
            {
                // AddConnInfo and AddEmpresaRfc run before the proxy call; any exception they
                // throw lands in the 500 handler below.
                AddConnInfo();
                var result = await AddEmpresaRfc(_dbComercial);
                var consulta = $"SELECT * FROM OrdenCompra WHERE OrdenCompra_id = {ocId}";
                // The SDK endpoint receives the order id as the body, and the built query
                // text is passed alongside it.
                return await SdkCallService.ProxyTexto(HttpContext, HttpMethod.Post, "/api/ConsultaRecepcionOC/desglose",
                    JsonSerializer.Serialize(new { ocId = ocId.ToString() }), consulta);
            }
            catch (Exception ex)
            {
                // The exception text goes through the same sanitizer, so a stack trace or SQL
                // detail becomes the neutral message.
                return StatusCode(500, new
                {
                    error = "Ocurrió un error al consultar", detail = MensajeNegocioSeguro(ex.Message)
                });
            }
        }

        /// <summary>
        /// Búsqueda por ID AGRUPADOR de la recepción.
        /// POST /api/ConsultaRecepcionOC/desglose-por-id
        /// body {"faeRecId":"…"}.
        /// </summary>
        [HttpGet("desglose-recepcion/{recId:long}")]
        public async Task<IActionResult> DesgloseRecepcion(long recId)
        {
            try
            {
                AddConnInfo();
                var result = await AddEmpresaRfc(_dbComercial);
                var consulta = $"SELECT * FROM OrdenCompra WHERE OrdenCompra_id = {recId}";
                // The numeric id is sent as a string, so recId 42 becomes {"faeRecId":"42"}.
                return await SdkCallService.ProxyTexto(HttpContext, HttpMethod.Post, "/api/ConsultaRecepcionOC/desglose-por-id",
                    JsonSerializer.Serialize(new { faeRecId = recId.ToString() }), consulta);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new
                {
                    error = "Ocurrió un error al consultar", detail = MensajeNegocioSeguro(ex.Message)
                });
            }
        }

        /// <summary>SQL-safe sólo letras/dígitos/underscore (el nombre real de
        /// la BD se concatena, no se parametriza).</summary>
        private static bool DbNameOk(string s)
        {
            if (string.IsNullOrWhiteSpace(s)) return false;
            // The pattern is anchored at both ends, so "Comercial_01" passes while "db-1" or
            // "x;--" fails.
            return Regex.IsMatch(s, "^[A-Za-z0-9_]+$");
        }

        private static bool SistemaSmtpConfigurado(IConfiguration cfg)
        {
            if (string.IsNullOrWhiteSpace(cfg[""])) return false;
            if (string.IsNullOrWhiteSpace(cfg[""])) return false;
            return !string.IsNullOrWhiteSpace(cfg[""]);
        }

        private static bool CorreoValido(string s)
        {
            try
            {
                return s.Length <= 254
                    && s.IndexOfAny(new[] { '\r', '\n', ',', ';', '<', '>', ' ' }) < 0
                    && new MailAddress(s).Address == s;
            }
            catch
            {
                return false;
            }
        }

        private bool EsRolExternoCompras()
        {
            // Only the first claim of the type is read, and a missing claim becomes an empty
            // string before the comparison.
            var rol = User.Claims.FirstOrDefault(c => c.Type == "")?.Value ?? "";
            return rol == "" || rol == "" || rol == "" || rol == "";
        }

        private static long[] LeerItemIds(JsonElement body)
        {
            if (body.ValueKind == JsonValueKind.Object && body.TryGetProperty("", out var ids) && ids.ValueKind == JsonValueKind.Array)
            {
                // Non-numeric or non-integral entries are dropped silently, so [1,"2",3.5] yields
                // [1].
                return ids.EnumerateArray()
                    .Where(e => e.ValueKind == JsonValueKind.Number && e.TryGetInt64(out _))
                    .Select(e => e.GetInt64())
                    .ToArray();
            }
            // A non-object body, a missing property or a non-array value all give an empty array
            // instead of an error.
            return Array.Empty<long>();
        }

        private static bool LeerBool(JsonElement body, string prop)
        {
            if (body.ValueKind != JsonValueKind.Object || !body.TryGetProperty(prop, out var valor)) return false;
            // Only a JSON true counts, so "true" as a string or the number 1 reads as false.
            return valor.ValueKind == JsonValueKind.True;
        }

        private static string? EjeValido(string? eje)
        {
            // Input is trimmed and uppercased before comparison, and null is treated as empty.
            var valor = (eje ?? "").Trim().ToUpperInvariant();
            if (valor != "" && valor != "") return null;
            // The normalized value is returned only when it equals one of the two accepted codes;
            // anything else yields null.
            return valor;
        }
    }
}
