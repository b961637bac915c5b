/*
 * Handles order endpoints that check a module id against the orders configuration, read the next
 * number for a module, push an order event through a helper, and turn an uploaded invoice or
 * ticket image into order lines. The image upload is checked for size, content type and header
 * bytes before it goes to the AI vision service. The reply is then stripped of any code fence and
 * parsed as JSON. The helpers that read numbers or emit events catch their own errors, so a
 * failure there never stops the caller.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        /// <summary>
        /// Best effort: a non-positive id does nothing, and any exception from the helper is logged
        /// as a warning and swallowed, so the caller's work still goes ahead.
        /// </summary>
        private async Task TryEmitirGooglePedidoAsync(
            Microsoft.Data.SqlClient.SqlConnection db,
            long documentId)
        {
            if (documentId <= 0) return;
            try
            {
                await PresupuestosGoogleHelper.EmitirEventoPresupuestoAsync(db, documentId);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "TryEmitirGooglePedido DocumentId={DocumentId}: no se pudo emitir el evento", documentId);
            }
        }

        /// <summary>Obtiene el número del módulo indicado; 0 si no hay valor o falla la lectura.</summary>
        private static async Task<int> ObtenerSiguienteNumeroPedidoAsync(
            Microsoft.Data.SqlClient.SqlConnection db,
            int moduleId,
            System.Data.IDbTransaction? tx)
        {
            try
            {
                // Passing tx makes the read take part in the caller's transaction when there is
                // one.
                var numero = await PresupuestosNumeracionHelper.ObtenerSiguienteNumeroAsync(db, moduleId, tx);
                // A null number becomes 0, and the catch below also returns 0, so callers cannot
                // tell "no value" apart from a failed read.
                return numero.GetValueOrDefault();
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>Comprueba que el módulo indicado corresponda a Pedidos; devuelve el mensaje de error o null.</summary>
        private async Task<string?> ValidarRespectoAModuloPedidoAsync(Microsoft.Data.SqlClient.SqlConnection db, int moduleId)
        {
            // 0 means no module was given and is accepted without any lookup.
            if (moduleId == 0) return null;
            // Only a positive id is compared with the module that ModuloPedidoAsync returns; a
            // match is accepted at once.
            var coincide = moduleId > 0;
            if (coincide)
                coincide = moduleId == await ModuloPedidoAsync(db);
            if (coincide) return null;
            // 41 and non-positive ids are rejected with the generic message without reading the
            // configured list.
            if (moduleId == 41 || moduleId <= 0)
                return "El módulo indicado no corresponde a Pedidos.";
            // A null or blank setting becomes "[]", which yields an empty set, so every id then
            // fails the membership check.
            var valor = (await PresupuestosNumeracionHelper.LeerModulosPedidoAsync(db) ?? "").Trim();
            if (valor.Length == 0) valor = "[]";
            var ids = new HashSet<int>();
            // Every run of digits counts as an id, whatever the separators: "[12, 40]" and "12;40"
            // both give {12, 40}. A run too large for int is skipped.
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(valor, @"\d+"))
                if (int.TryParse(m.Value, out var x)) ids.Add(x);
            if (!ids.Contains(moduleId))
                return "Esta configuración aplica para Presupuestos; en Pedidos los registros están bajo otro código de módulo. Revise que los datos coincidan con el ModuleID de Pedidos en menús y tablas.";
            // An id in the list is still accepted only if at least one menu row exists for it.
            return await PresupuestosNumeracionHelper.ContarMenusModuloAsync(db, moduleId) > 0
                ? null
                : "El módulo indicado no corresponde a Pedidos.";
        }

        [Microsoft.AspNetCore.Mvc.HttpPost("parse-imagen")]
        public async Task<IActionResult> ParseImagenPresupuesto([FromForm] IFormFile? imagen, [FromForm] int? clienteId)
        {
            if (imagen == null || imagen.Length == 0) return BadRequest(new { success = false, error = "Imagen requerida" });
            // The limit is 4 * 1024 * 1024 = 4,194,304 bytes, which also caps the in-memory buffer
            // below.
            if (imagen.Length > 4 * 1024 * 1024) return BadRequest(new { success = false, error = "Máximo 4MB" });
            // The type is lowercased, so "IMAGE/PNG" passes the prefix check and matches "png" in
            // IsValidImageMagic.
            var ct = (imagen.ContentType ?? "").ToLowerInvariant();
            if (!ct.StartsWith("image/")) return BadRequest(new { success = false, error = "El archivo debe ser una imagen (image/*), tipo: " + ct + "." });

            byte[] imageBytes;
            try
            {
                using var ms = new MemoryStream();
                await imagen.CopyToAsync(ms);
                imageBytes = ms.ToArray();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ParseImagenPresupuesto: leer imagen");
                return StatusCode(500, new { success = false, error = "Error al leer la imagen." });
            }
            // The header check runs on the buffered bytes, so a declared image type with other
            // content is rejected with 400.
            if (!IsValidImageMagic(imageBytes, ct))
            {
                return BadRequest(new { success = false, error = "El archivo no parece una imagen válida (" + ct + ")." });
            }

            try
            {
                var ai = HttpContext.RequestServices.GetRequiredService<IAIService>();
                var raw = await ai.GetVisionCompletionAsync(VISION_PROMPT_PRODUCTOS, imageBytes, ct);
                // An empty reply, or one starting with the warning sign, is treated as the service
                // being unavailable. It returns 503 with fallback "manual" so the client can
                // switch to entering lines by hand.
                if (string.IsNullOrWhiteSpace(raw) || raw.StartsWith("⚠", StringComparison.OrdinalIgnoreCase))
                {
                    _logger.LogWarning("ParseImagenPresupuesto: IA no disponible o error → {Response}", raw);
                    return StatusCode(503, new { success = false, error = "Función IA desactivada. Active Sistema → Configuración → AIEnabled = 1.", fallback = "manual" });
                }
                var json = raw.Trim();
                // Removes a markdown fence: "```json\n[...]\n```" becomes "[...]". The opening
                // line is dropped only when a newline follows it, and the closing fence only if
                // present.
                if (json.StartsWith("```"))
                {
                    var firstNewline = json.IndexOf('\n');
                    if (firstNewline > 0) json = json[(firstNewline + 1)..];
                    if (json.EndsWith("```")) json = json[..^3].TrimEnd();
                }
                try
                {
                    using var doc = System.Text.Json.JsonDocument.Parse(json);
                    // A root that is not an array still counts as success, returning an empty list
                    // plus a warning rather than an error.
                    if (doc.RootElement.ValueKind != System.Text.Json.JsonValueKind.Array)
                        return Ok(new { success = true, partidas = Array.Empty<object>(), warning = "No se detectaron productos en la imagen." });
                    var productos = doc.RootElement.EnumerateArray().Select(el =>
                    {
                        var nombre = el.TryGetProperty("nombre", out var n) ? n.GetString() ?? "" : "";
                        // A quantity that is missing or not numeric defaults to 1. A non-string
                        // nombre, unidad or codigo makes GetString throw, which the outer catch
                        // turns into a 500.
                        var cant = el.TryGetProperty("cantidad", out var c) && c.ValueKind == System.Text.Json.JsonValueKind.Number ? c.GetDecimal() : 1m;
                        var precio = el.TryGetProperty("precio", out var pr) && pr.ValueKind == System.Text.Json.JsonValueKind.Number ? pr.GetDecimal() : 0m;
                        var unidad = el.TryGetProperty("unidad", out var u) ? u.GetString() ?? "" : "";
                        var codigo = el.TryGetProperty("codigo", out var cod) ? cod.GetString() ?? "" : "";
                        return new { nombre, cantidad = cant, precio, unidad, codigo };
                    }).Where(p => !string.IsNullOrWhiteSpace(p.nombre)).ToList();
                    _logger.LogInformation("ParseImagenPresupuesto: {Count} productos detectados (clienteId={ClienteId})", productos.Count, clienteId);
                    // clienteId is only logged and echoed back.
                    return Ok(new { success = true, partidas = productos, total = productos.Count, clienteId });
                }
                catch (System.Text.Json.JsonException ex)
                {
                    _logger.LogError(ex, "ParseImagenPresupuesto: JSON inválido. Raw: {Json}", json);
                    return StatusCode(503, new { success = false, error = "El modelo no devolvió JSON válido. Intente con otra imagen.", fallback = "manual" });
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ParseImagenPresupuesto: Error");
                return StatusCode(500, new { success = false, error = "No se pudo analizar la imagen." });
            }
        }
    }
}
