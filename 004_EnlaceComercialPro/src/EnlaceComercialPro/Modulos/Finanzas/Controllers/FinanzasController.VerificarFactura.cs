/*
 * Resolves related invoice references and records one verification per invoice document. Reference
 * lookup tries the document id first, then the operation id, then the folio alone. Verification
 * checks that the document exists, then that it has no prior verification, and only then registers
 * it. All lookups share one SqlConnection for each request.
 */
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using global::EnlaceComercialPro.Models;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController : Controller
    {

        /// <summary>
        /// Resuelve una referencia de factura (cfdi_relacionado).
        /// Busca primero por documento, luego por operación y, si no se indica ninguno, por folio.
        /// </summary>
        public static async Task<CfdiRef?> ResolverCfdiRelacionadoAsync(
      SqlConnection db, string? folio, long? documentId, long? operacionId)
        {
            // The 50-character limit is checked before trimming, so surrounding spaces count
            // toward it.
            if (string.IsNullOrWhiteSpace(folio) || folio.Length > 50)
                return null;
            folio = folio.Trim();

            // A null id compares as false here, so only a positive id selects this path.
            if (documentId > 0)
                return await BuscarTripletaCoDocAsync(db, folio, documentId);

            // Tried only when no positive document id was given, and it looks the id up among
            // the financial operations.
            if (operacionId > 0)
                return await CfdiDatos.PorOperacionAsync(db, folio, operacionId);

            return await BuscarTriplOperacionFolioAsync(db, folio);
        }

        /// <summary>
        /// Registra la verificación de una factura asociada a un documento.
        /// </summary>
        [NonAction] // no route template in the source
        public async Task<IActionResult> VerificarFactura(FacturaVerificacionRequest req)
        {
            if (req == null || req.IdDocumento <= 0)
                return BadRequest(new { error = "Solicitud inválida." });

            // Notes are trimmed and capped at 500 characters: a 620-character note keeps its first
            // 500, and blank notes become null.
            string? notas = string.IsNullOrWhiteSpace(req.Notas)
                ? null
                : req.Notas.Trim().Length > 500
                    ? req.Notas.Trim().Substring(0, 500)
                    : req.Notas.Trim();

            try
            {
                using var db = new SqlConnection(_connectionString);

                // Uses the "usuario" claim, then the identity name, then "sistema".
                var usuario = User?.Claims?.FirstOrDefault(c => c.Type == "usuario")?.Value
                    ?? User?.Identity?.Name
                    ?? "sistema";

                // A null uuid means the document was not found, so it returns 404 before any
                // duplicate check.
                var uuid = await ObtenerUuidFacturaDocumentoAsync(db, req.IdDocumento);
                if (uuid == null)
                    return NotFound(new { error = "Documento no encontrado." });

                var verificacionExistente = await ObtenerVerificacionFacturaAsync(db, req.IdDocumento);
                if (verificacionExistente.HasValue)
                    return BadRequest(new { error = "La factura ya fue verificada." });

                await RegistrarVerificacionFacturaAsync(db, req.IdDocumento, uuid, usuario, notas);

                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // The exception is only logged; the client gets a generic 500 message.
                _logger.LogError(ex, "Error al verificar la factura");
                return StatusCode(500, new { error = "Error interno del servidor." });
            }
        }
    }
}
