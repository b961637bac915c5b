/*
 * Handles a request to send a purchase order for approval on a given date. It validates the input,
 * checks the approval schema, then locks the order and runs every check and write in one SQL
 * transaction. Business refusals come back as 200 with ok false, bad input as 400, and any
 * exception as 500. The order is rescheduled before the request is recorded, and only then is the
 * transaction committed.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        // ── POST /api/compras-flujo/solicitar ──────────────────────────────
        [HttpPost("solicitar")]
        public async Task<IActionResult> Solicitar([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                // A missing or non-numeric idOc becomes 0, so the check below rejects it.
                long idOc = body.TryGetProperty("idOc", out var iOc) && iOc.ValueKind == System.Text.Json.JsonValueKind.Number
                    ? iOc.GetInt64() : 0;
                if (idOc <= 0) return BadRequest(new { ok = false, error = "idOc requerido." });

                string fechaStr = body.TryGetProperty("fechaSolicitud", out var iFs) && iFs.ValueKind == System.Text.Json.JsonValueKind.String
                    ? iFs.GetString() ?? ""
                    : "";
                // The date is parsed with the invariant culture and no style flags, so the parsed
                // value does not depend on the server's locale.
                if (!DateTime.TryParse(fechaStr, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var fechaSolicitud))
                    return BadRequest(new { ok = false, error = "fechaSolicitud inválida." });
                // The time part is dropped, so an input with 10:30 becomes midnight of that day.
                fechaSolicitud = fechaSolicitud.Date;

                using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                // This runs before the transaction starts, so null is passed as the transaction.
                if (!await AutorizacionSchemaOkAsync(cn, null))
                    return AutSchemaFaltaResult();

                // Every exit below either rolls back or commits, so a refused request leaves no
                // partial writes.
                using var tx = cn.BeginTransaction();
                try
                {
                    if (!await LockAutorizacionAsync(cn, tx, idOc))
                    {
                        tx.Rollback();
                        return Ok(new { ok = false, error = "La Orden de Compra no existe." });
                    }

                    var oc = await LeerOcSolicitudAsync(cn, tx, idOc, SaldoRealSql("CompUnidad.Estatus"));
                    if (oc == null)
                    {
                        // A null status also gets the "already authorized" message; any status
                        // other than 4 means it is still in process.
                        int? estatusActual = await EstatusAutorizacionAsync(cn, tx, idOc);
                        tx.Rollback();
                        return Ok(new { ok = false, error = estatusActual.HasValue && estatusActual.Value != 4
                            ? "La OC ya está en proceso de autorización."
                            : "La OC ya fue autorizada." });
                    }

                    // Zero and negative amounts fail here.
                    if (Convert.ToDecimal(oc.importe) < 0.01m)
                    {
                        tx.Rollback();
                        return Ok(new { ok = false, error = "La OC no puede entrar a autorización en su estado actual." });
                    }

                    var parametros = await LeerParametrosCompraAsync(cn, tx, idOc, 1);
                    // The request stops if no parameters are returned, or if proveedor2 equals the
                    // literal checked here.
                    if (parametros == null || (string)parametros.proveedor2 == "xOnline")
                    {
                        tx.Rollback();
                        return Ok(new { ok = false, error = "No se pudo aplicar el monto de la Orden de Compra; la clave quedó bloqueada. Notifícalo a Sistemas." });
                    }

                    long? nuevasOrdenes = parametros.NuevasOrdenes == null
                        ? null
                        : Convert.ToInt32(parametros.NuevasOrdenes);

                    // If no rows change, there were not enough credits, and the transaction is
                    // rolled back.
                    int actualizadas = await ReprogramarSolicitudAsync(cn, tx, fechaSolicitud, idOc, nuevasOrdenes);
                    if (actualizadas == 0)
                    {
                        tx.Rollback();
                        return Ok(new { ok = false, error = "No hay créditos suficientes (nuevas órdenes) para contabilizar la Orden de Compra. Compra cancelada automáticamente." });
                    }

                    // This insert shares the transaction with the rescheduling, so both commit
                    // together or neither does.
                    await RegistrarSolicitudAsync(cn, tx, fechaSolicitud, idOc);

                    tx.Commit();

                    return Ok(new { ok = true, nuevaFecha = fechaSolicitud.ToString("yyyy-MM-dd") });
                }
                catch
                {
                    // A failing rollback is swallowed so that the original exception still reaches
                    // the outer handler, which logs it and returns 500.
                    try { tx.Rollback(); } catch { }
                    throw;
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ComprasFlujoController.Solicitar error");
                return StatusCode(500, new { ok = false, error = "Error interno al solicitar autorización." });
            }
        }
    }
}
