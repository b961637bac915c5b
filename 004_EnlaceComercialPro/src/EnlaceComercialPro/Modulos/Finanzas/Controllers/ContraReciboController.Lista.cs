/*
 * Exposes JSON endpoints over stored receipt ("contra recibo") data: a paged, filtered list read
 * through a stored procedure, an update that rewrites a payment's amount and invoices, and
 * deletion of one file from a receipt's folder on disk. Each action runs its own permission checks
 * (claims, EsInterno, and per-receipt access for deletion) before opening a SQL connection or
 * touching the file system. The connection string, company context and logger are shared through
 * members of this partial class.
 */
using System.Security.Claims;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// API para Contra Recibos
    /// </summary>
    public partial class ContraReciboController : Controller
    {
        // ══════════════════════════════════════════════════════════════════
        // CONSULTAS
        // ══════════════════════════════════════════════════════════════════

        [HttpGet("/api/contrarecibos/lista")]
        public async Task<IActionResult> ObtenerLista(
            int? clienteId,
            string? inicio,
            string? fin,
            string? folio,
            string? estatus,
            int offset = 0,
            int limit = 20)
        {
            // Any failure inside this block is logged under ERR_CR_LISTA and answered with a
            // generic 500 body, so no exception details reach the caller.
            try
            {
                // 🔒 Seguridad CR: sin MOD_ADMIN_COBRANZA este tipo de usuario no consulta la lista.
                var tipoVendedor = User.Claims.FirstOrDefault(c => c.Type == "TipoVendedor")?.Value ?? "";
                bool puedeVerTodos = User.HasClaim("modulo", "MOD_ADMIN_COBRANZA");
                // A missing TipoVendedor claim becomes "", so only users whose claim is exactly
                // "Cliente" and who lack the module are refused here.
                if (tipoVendedor == "Cliente" && !puedeVerTodos)
                    return Forbid();

                if (!EsInterno())
                {
                    // A null clienteId is passed as 0, and whatever ScopeClienteId returns
                    // replaces the caller's filter.
                    clienteId = ScopeClienteId(clienteId.GetValueOrDefault());
                }
                // A vendedores (7xx/8xx/9xx/0xx) les respetamos el filtro por cliente
                // enviado desde la vista.

                if (offset < 0) offset = 0;
                // Paging is clamped before the query, for example offset -5 becomes 0, limit 0
                // becomes 20, and limit 500 becomes 200.
                if (limit < 1) limit = 20;
                if (limit > 200) limit = 200;

                using var cnn = new SqlConnection(_connectionString);

                var rows = await cnn.QueryAsync("SP_ObtenerListaContrarecibos",
                    new
                    {
                        ClienteID = clienteId,
                        FechaInicio = inicio,
                        FechaFin = fin,
                        Folio = folio,
                        EstatusBusqueda = estatus,
                        Offset = offset,
                        Limit = limit
                    },
                    commandType: System.Data.CommandType.StoredProcedure,
                    commandTimeout: 300
                );

                // Dapper's untyped rows implement IDictionary<string, object>, so the cast makes
                // the serializer emit plain column-name/value objects.
                return Ok(rows.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                this.LogError("ERR_CR_LISTA", ex);
                return StatusCode(500, new { error = "Error al listar contrarecibos" });
            }
        }

        // ══════════════════════════════════════════════════════════════════
        // ACTUALIZAR PAGO
        // ══════════════════════════════════════════════════════════════════

        [HttpPut("/api/contrarecibos/pago")]
        public async Task<IActionResult> ActualizarPago([FromBody] ActualizarPagoRequest req)
        {
            // The permission check runs before input validation, so a user who fails EsInterno
            // gets 403 even for a malformed body.
            if (!EsInterno())
                return Forbid();

            if (req == null || string.IsNullOrEmpty(req.FolioRecepcion))
                return BadRequest("Debe especificar el folio de recepción");

            // Zero and negative amounts are rejected before any database work.
            if (req.NuevoMonto <= 0)
                return BadRequest(new { mensaje = "El monto debe ser mayor a cero" });

            try
            {
                using var cnn = new SqlConnection(_connectionString);

                dynamic pago = await cnn.QueryFirstOrDefaultAsync(
                    "SELECT DatosJson FROM ContraReciboPagos WHERE FolioRecepcion = @FolioRecepcion",
                    new { FolioRecepcion = req.FolioRecepcion }
                );

                if (pago == null)
                    return NotFound("No se encontró el pago");

                // DatosJson may come back as a string or as another type, so the value falls back
                // to its ToString form.
                string json = pago.DatosJson as string ?? pago.DatosJson?.ToString();

                // Empty or whitespace JSON, or JSON that deserializes to null, starts from an
                // empty dictionary. Other stored keys are kept and written back unchanged.
                var datos = !string.IsNullOrWhiteSpace(json)
                    ? JsonSerializer.Deserialize<Dictionary<string, object>>(json) ?? new Dictionary<string, object>()
                    : new Dictionary<string, object>();

                // Only Monto and Facturas are overwritten. Keys missing from the stored JSON are
                // added.
                datos["Monto"] = req.NuevoMonto;
                datos["Facturas"] = req.NuevasFacturas;

                var datosJson = JsonSerializer.Serialize(datos);

                // The Monto column and the Monto inside DatosJson get the same value, so both
                // copies agree after the update.
                await cnn.ExecuteAsync(
                    "UPDATE ContraReciboPagos SET Monto = @Monto, DatosJson = @DatosJson WHERE FolioRecepcion = @FolioRecepcion",
                    new { FolioRecepcion = req.FolioRecepcion, Monto = req.NuevoMonto, DatosJson = datosJson }
                );

                // The response is the merged dictionary, not a fresh read from the table.
                return Ok(datos);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "❌ Error al actualizar pago - Folio: {Folio}", req?.FolioRecepcion);
                return StatusCode(500, new { mensaje = "Error al actualizar el pago" });
            }
        }

        // ══════════════════════════════════════════════════════════════════
        // ELIMINAR CONTRARECIBO
        // ══════════════════════════════════════════════════════════════════

        [HttpDelete("/api/contrarecibos/{id:int}")]
        public async Task<IActionResult> EliminarContraRecibo(int id, [FromQuery] string nombre)
        {
            // Both permission checks finish before the file name is parsed or the disk is touched.
            if (!EsInterno())
                return Forbid();

            // Verificar que el usuario tiene acceso a este CR
            if (!await UsuarioPuedeAccederCR(id))
                return Forbid();

            // GetFileName keeps only the last path segment, so "..\x.pdf" becomes "x.pdf" and the
            // file stays inside the receipt's folder.
            nombre = Path.GetFileName(nombre);

            if (string.IsNullOrWhiteSpace(nombre))
                return BadRequest(new { success = false, message = "Debe especificar el nombre del archivo" });

            // Obtener ruta del archivo desde la configuración de empresa
            string rutaBase = _companyContext.EmpresaActual?.RutaImagenes ?? @"C:\Img\";
            // Files live under the base path in a per-receipt folder, for example a base of
            // C:\Img\ and id 12 give C:\Img\CR_12\name.
            var rutaArchivo = Path.Combine(rutaBase, $"CR_{id}", nombre);

            // File.Exists also returns false for paths it cannot access, which produces the same
            // 404.
            if (!System.IO.File.Exists(rutaArchivo))
                return NotFound(new { success = false, message = "El archivo no existe" });

            // Eliminar el archivo
            try
            {
                System.IO.File.Delete(rutaArchivo);

                // The log entry is written only after a successful delete. The user name falls
                // back to "desconocido".
                _logger.LogInformation("🗑️ Contra recibo eliminado: ID={ID}, Usuario={Usuario}, Archivo={Archivo}",
                    id, User.Identity?.Name ?? "desconocido", nombre);

                return Ok(new { success = true, message = "Archivo eliminado correctamente" });
            }
            catch (Exception exDelete)
            {
                _logger.LogError(exDelete, "❌ Error al eliminar archivo - ID: {ID}", id);
                return StatusCode(500, new { success = false, message = "Error al eliminar el archivo" });
            }
        }
    }
}
