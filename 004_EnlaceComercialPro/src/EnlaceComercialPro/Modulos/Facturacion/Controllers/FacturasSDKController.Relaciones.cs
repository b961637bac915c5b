/*
 * What the relation actions of FacturasSDKController.CatalogoSatYRelaciones call, written from those callers: the lock
 * check on the owning document, the sanitised bridge reply, and the owner look-up of a relation
 * (FacturasCatalogosDatos holds the SQL of both reads).
 */
using System.Data;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        // Null when the document's relations may change; otherwise the message for the caller.
        private async Task<string?> RelacionBloqueadaAsync(long documentId)
        {
            await using var cn = new SqlConnection(_connectionString);
            var estado = await FacturasCatalogosDatos.EstadoParaRelacionesAsync(cn, documentId);
            return MotivoBloqueoRelacion(estado.Fc, estado.Ef);
        }

        // A document whose stamp the PAC confirmed carries its relations inside the stamped XML.
        internal static string? MotivoBloqueoRelacion(DateTime? fechaConfirmacion, string? estadoFinal)
        {
            if (fechaConfirmacion == null) return null;
            var estado = string.IsNullOrWhiteSpace(estadoFinal) ? "" : $" ({estadoFinal.Trim()})";
            return $"El documento ya está timbrado{estado}: sus relaciones ya no se pueden cambiar.";
        }

        // The bridge's JSON goes back as it is when it reports success; otherwise only its message,
        // cleaned, with 502 when the reply is not JSON at all.
        internal IActionResult RespuestaBridgeSaneada(string raw)
        {
            try
            {
                using var doc = JsonDocument.Parse(raw);
                var root = doc.RootElement;
                if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("success", out var ok) && ok.ValueKind == JsonValueKind.True)
                    return Content(raw, "application/json");
                string? mensaje = null;
                if (root.ValueKind == JsonValueKind.Object)
                    foreach (var campo in new[] { "error", "mensaje", "message" })
                        if (root.TryGetProperty(campo, out var m) && m.ValueKind == JsonValueKind.String) { mensaje = m.GetString(); break; }
                return BadRequest(new { success = false, error = LimpiarMensajeBridge(mensaje, "El Bridge rechazó la operación") });
            }
            catch (JsonException)
            {
                return StatusCode(502, new { success = false, error = "Respuesta no válida del Bridge" });
            }
        }
    }

    internal static class RelacionCrudController
    {
        public static Task<long?> PropietarioDeRelacionPorIdAsync(IDbConnection cn, long relacionId)
            => FacturasCatalogosDatos.DocumentoDeRelacionAsync(cn, relacionId);
    }
}
