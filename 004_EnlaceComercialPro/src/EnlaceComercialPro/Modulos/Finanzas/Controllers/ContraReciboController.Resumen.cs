/*
 * Serves four read endpoints for receipts: a period's payment movements, the catalog of available
 * reviewers, one receipt's summary with its detail lines, and a report download as PDF. Each
 * action opens its own SqlConnection from _connectionString and hands the query to
 * SetupSchemaHelpers or _dashboardRepository. Client access is settled before data leaves. Ids
 * pass through ScopeClienteId, and for non-internal users the caller's client id is compared or
 * passed to the lookup. Failures are logged with LogError under the action name and returned as
 * status 500 payloads with fixed messages, so exception text never reaches the caller.
 */
using System.Diagnostics;
using System.IO;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// Movimientos del período, acotados al cliente que el usuario puede ver.
        /// </summary>
        [HttpGet]
        [Route("api/contrarecibos/movimientos-periodo")]
        public async Task<IActionResult> MovimientosPeriodo(int mes, int anio, int idCliente)
        {
            try
            {
                // Scoping inverso: un externo ve solo lo suyo.
                idCliente = ScopeClienteId(idCliente);
                var rows = await _dashboardRepository
                    .ObtenerPagosPeriodoAsync(mes, anio, idCliente);
                // The repository result is serialized as is, so its shape is the response shape.
                return Json(rows);
            }
            catch (Exception ex)
            {
                LogError(ex, nameof(MovimientosPeriodo));
                return StatusCode(500, new { error = "Error al consultar movimientos del período." });
            }
        }

        /// <summary>Catálogo de revisores disponibles para el cliente.</summary>
        [HttpGet]
        [Route("api/contrarecibos/revisores-disponibles")]
        public async Task<IActionResult> RevisoresDisponibles(int clienteId)
        {
            try
            {
                // Scoping inverso: un externo solo consulta su hoja.
                clienteId = ScopeClienteId(clienteId);
                using var sql = new SqlConnection(_connectionString);
                var data = await SetupSchemaHelpers.GetRevisoresCatalogoAsync(sql, clienteId, 48);
                // Each row is cast to IDictionary<string, object> so it serializes as a
                // column-name to value object, and an invalid cast is caught below as a 500.
                return Ok(data.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                LogError(ex, nameof(RevisoresDisponibles));
                return StatusCode(500, new { error = "Error al consultar los revisores disponibles." });
            }
        }

        /// <summary>Resumen del contrarecibo con sus líneas de detalle.</summary>
        [HttpGet]
        [Route("api/contrarecibos/{id:int}/resumen")]
        public async Task<IActionResult> ObtenerResumen(int id)
        {
            try
            {
                using var sql = new SqlConnection(_connectionString);
                dynamic? encabezado = await SetupSchemaHelpers.GetContraReciboResumenAsync(sql, id, 16);
                // A missing header returns 404 before any access check or detail query runs.
                if (encabezado == null) return NotFound();

                // Un EXTERNO solo abre los de su propio cliente.
                if (!EsInterno())
                {
                    // The check fails closed: an external user with no client id is refused, as is
                    // one whose id differs from the header's client value, where a null value
                    // counts as 0.
                    var aclClienteId = ContraReciboEmailService.GetCurrentUserClienteId(User);
                    var clienteRegistro = Convert.ToInt64(((IDictionary<string, object>)encabezado)[""] ?? 0L);
                    if (!aclClienteId.HasValue || clienteRegistro != aclClienteId.Value)
                        return Forbid();
                }

                // Details are fetched only after the access check passes, reusing the same
                // connection and a value taken from the header row.
                var detalles = await SetupSchemaHelpers.GetContraReciboResumenDetallesAsync(
                    sql, id, Convert.ToInt64(((IDictionary<string, object>)encabezado)[""] ?? 0L));
                var row = (IDictionary<string, object>)encabezado;
                var lista = detalles.Select(x => (IDictionary<string, object>)x).ToList();
                // The response pairs selected header fields with the detail list, each detail row
                // again exposed as a dictionary.
                return Ok(new { idCliente = row[""], fecha = row[""], planta = row[""], detalles = lista });
            }
            catch (Exception ex)
            {
                LogError(ex, nameof(ObtenerResumen));
                return StatusCode(500, new { error = "" });
            }
        }

        /// <summary>
        /// Entrega el reporte del folio en PDF: usa el PDF ya generado si existe;
        /// si no, lo convierte con la herramienta externa disponible.
        /// </summary>
        [HttpGet]
        [Route("api/contrarecibos/reporte/{folio}/pdf")]
        public async Task<IActionResult> DescargarReportePdf(string folio)
        {
            // Anonymous callers get a Challenge before any database or file work.
            if (!(User.Identity?.IsAuthenticated ?? false))
                return Challenge();

            try
            {
                using var sql = new SqlConnection(_connectionString);
                // Internal users pass a null client id, so the route lookup is not narrowed by
                // client. External users pass their own id, and if they have none they are refused
                // on the next check.
                long? aclClienteId = !EsInterno()
                    ? ContraReciboEmailService.GetCurrentUserClienteId(User)
                    : null;
                if (!EsInterno() && !aclClienteId.HasValue)
                    return Forbid();

                // An empty or whitespace route from the lookup is answered with 404.
                var ruta = await SetupSchemaHelpers.GetReporteRutaAsync(sql, folio, aclClienteId);
                if (string.IsNullOrWhiteSpace(ruta))
                    return NotFound(new { message = "" });

                // The stored path is trimmed first, because surrounding whitespace would make the
                // extension and existence checks fail.
                ruta = ruta.Trim();
                if (!ruta.EndsWith("", StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(ruta))
                    return NotFound(new { message = "" });

                var rutaPdf = Path.ChangeExtension(ruta, "");
                // A PDF already beside the report path is served directly and skips the external
                // conversion.
                if (System.IO.File.Exists(rutaPdf))
                {
                    var existente = await System.IO.File.ReadAllBytesAsync(rutaPdf);
                    return File(existente, "", "" + folio + "");
                }

                var rutaFuente = Path.ChangeExtension(ruta, "");
                // The first candidate executable that exists on disk is used. If none exists, or
                // the source file is missing, the result is 404.
                var ejecutable = _wkRepCandidatos.FirstOrDefault(System.IO.File.Exists);
                if (!System.IO.File.Exists(rutaFuente) || string.IsNullOrEmpty(ejecutable))
                    return NotFound(new { message = "" });

                // Naming the temporary output with a new Guid keeps concurrent requests from
                // writing to the same file.
                var salida = Path.Combine(Path.GetTempPath(), "" + Guid.NewGuid() + "");
                var psi = new ProcessStartInfo
                {
                    FileName = ejecutable,
                    Arguments = "" + Path.GetDirectoryName(rutaFuente) + "" + rutaFuente + "" + salida + "",
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true
                };

                using (var proceso = Process.Start(psi))
                {
                    if (proceso == null)
                        return StatusCode(500, new { message = "" });

                    // Empty handlers with asynchronous reads drain the redirected streams so the
                    // child cannot stall on a full pipe while being awaited.
                    proceso.OutputDataReceived += (_, _) => { };
                    proceso.ErrorDataReceived += (_, _) => { };
                    proceso.BeginOutputReadLine();
                    proceso.BeginErrorReadLine();

                    // The conversion gets 60 seconds. On timeout, Kill(true) ends the whole
                    // process tree, any kill error is ignored, and 504 is returned.
                    using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
                    {
                        try
                        {
                            await proceso.WaitForExitAsync(cts.Token);
                        }
                        catch (OperationCanceledException)
                        {
                            try
                            {
                                proceso.Kill(true);
                            }
                            catch
                            {
                            }
                            return StatusCode(504, new { message = "" });
                        }
                    }
                }

                // The exit code is not read; success is judged only by the output file existing.
                if (!System.IO.File.Exists(salida))
                    return StatusCode(500, new { message = "" });

                // The bytes are loaded into memory before the delete, so the temporary file can be
                // removed even though a failed delete is ignored and the PDF is still returned.
                var bytes = await System.IO.File.ReadAllBytesAsync(salida);
                try
                {
                    System.IO.File.Delete(salida);
                }
                catch
                {
                }
                return File(bytes, "", "" + folio + "");
            }
            catch (Exception ex)
            {
                LogError(ex, nameof(DescargarReportePdf));
                return StatusCode(500, new { message = "" });
            }
        }
    }
}
