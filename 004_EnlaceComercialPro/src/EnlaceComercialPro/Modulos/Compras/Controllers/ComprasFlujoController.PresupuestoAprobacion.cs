/*
 * Handles three purchasing-budget operations: sending a draft budget for approval, listing budgets
 * awaiting approval, and copying one month's budget figures to another. Every action opens its own
 * SqlConnection and hands the database work to SqlHelper. Submit and copy run their writes inside
 * a single transaction, so a failure partway leaves nothing half-applied. Errors are logged and
 * returned as a 500 with ok=false, while validation failures return 400 before any database
 * access.
 */
using System;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    // ═══════════════════════════════════════════════════════════════════
    // ComprasFlujoController — workflow de envío y aprobación de
    // PRESUPUESTOS del módulo Compras.
    //
    // Endpoints:
    //   · PUT    /api/compras-flujo/{id}/submit   body: { presupuestoId, notas?, itemIds? }
    //   · GET    /api/compras-flujo/pendientes   ?estado=submit|all
    //   · POST   /api/compras-flujo/presupuestos/copiar   body: { eje, anioOrigen, mesOrigen, anioDestino, mesDestino, sobrescribir }
    // ═══════════════════════════════════════════════════════════════════
    public partial class ComprasFlujoController : ControllerBase
    {
        // ── PUT /api/compras-flujo/{presupuestoId}/submit ───────────────
        [HttpPut("{presupuestoId:long}/submit")]
        public async Task<IActionResult> Submit([FromBody] JsonElement body)
        {
            // The role check runs before the body is parsed, so such callers get 403 even when
            // their request body is malformed.
            if (EsRolExternoCompras()) return Forbid();

            // The id is read from the JSON body. A missing, non-numeric or out-of-range value
            // becomes 0, which the check below rejects.
            long presId = body.TryGetProperty("presupuestoId", out var pr0)
                          && pr0.TryGetInt64(out var pid) ? pid : 0;
            if (presId <= 0)
                return BadRequest(new { ok = false, error = "presupuestoId inválido." });

            // An empty array means the whole budget is submitted rather than selected items, as
            // the notes condition further down relies on.
            var itemIds = LeerItemIds(body);

            // Non-string values such as numbers or JSON null count as no notes. Trimming happens
            // before the length check, so surrounding whitespace does not count toward the 500
            // limit.
            string notas = body.TryGetProperty("notas", out var nel)
                && nel.ValueKind == JsonValueKind.String
                ? (nel.GetString() ?? "").Trim()
                : "";
            if (notas.Length > 500)
                return BadRequest(new { ok = false, error = "notas excede 500 caracteres." });

            try
            {
                // The using declaration disposes the connection, and with it any open transaction,
                // when the try block exits on any path.
                using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                // Debe existir y estar en estado borrador para poder enviarse.
                bool esBorrador = await SqlHelper.EstaEnEstadoAsync(cn, presId);
                if (!esBorrador)
                    return NotFound(new { ok = false, error = "Presupuesto no existe o no está en borrador." });

                string usuario = User?.Identity?.Name ?? "";
                using var tx = cn.BeginTransaction();

                // The draft check above runs outside the transaction. If the state changes before
                // this update, it affects nothing and returns false, giving 409 instead of the
                // earlier 404.
                var exito = await SqlHelper.SetearApprobState(cn, tx, presId);
                if (!exito)
                {
                    tx.Rollback();
                    return Conflict(new { ok = false, error = "Presupuesto no está en borrador." });
                }

                // A count of zero rolls back the state change made just above, so the budget stays
                // in draft.
                int cnt = await SqlHelper.RegistrarEventosLog(cn, tx, presId, itemIds, usuario);
                if (cnt == 0)
                {
                    tx.Rollback();
                    return Conflict(new { ok = false, error = "Sin items aplicables en borrador." });
                }

                // Marca notas en el header SOLO si se mandó sin filtro
                // de items (submit completo).
                if (itemIds.Length == 0 && !string.IsNullOrEmpty(notas))
                {
                    // Notes are validated on every submit but saved only on a full submit. With an
                    // item filter they are discarded.
                    await SqlHelper.GuardarNotasSubmit(cn, tx, presId, notas);
                }

                // Recalcula estado del header.
                await RecalcEstadoSubmitAsync(cn, presId, usuario, tx);

                // The commit comes after the header recalculation, so the state change, the
                // events, the notes and the recalculated header are saved together or not at all.
                tx.Commit();
                // The response field rechazados carries the count returned by RegistrarEventosLog.
                return Ok(new { ok = true, rechazados = cnt });
            }
            catch (Exception ex)
            {
                // An exception thrown after BeginTransaction leaves the transaction uncommitted,
                // and disposing it rolls the writes back.
                _logger.LogError(ex, "[compras-flujo] Error en Submit");
                return StatusCode(500, new { ok = false, error = "Error interno al enviar." });
            }
        }

        // ── GET /api/compras-flujo/pendientes?estado=submit|all ─
        [HttpGet("pendientes")]
        public async Task<IActionResult> Pendientes([FromQuery] string estado = "submit")
        {
            if (EsRolExternoCompras()) return Forbid();
            try
            {
                using var cn = new SqlConnection(_connectionString);
                // Any value other than "all", compared case-insensitively, behaves like the
                // default, including unrecognised values.
                bool todos = estado.Equals("all", StringComparison.OrdinalIgnoreCase);
                var datos = await SqlHelper.CargarListaPendientes(cn, todos);
                return Ok(new { ok = true, items = datos });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[compras-flujo] Error en Pendientes");
                return StatusCode(500, new { ok = false, error = "Error interno al listar pendientes." });
            }
        }

        // ── POST /api/compras-flujo/presupuestos/copiar ──────────────────
        // Copia las filas del mes origen al mes destino para el eje
        // indicado. Si sobrescribir=true, primero actualiza las filas
        // existentes en destino.
        // ──────────────────────────────────────────────────────────────
        [HttpPost("presupuestos/copiar")]
        public async Task<IActionResult> PresupuestoCopiar([FromBody] PresupuestoCopiarReq req)
        {
            // req?.Eje lets a null body reach the check below instead of throwing. A null from
            // EjeValido means the axis is not accepted.
            string eje = EjeValido(req?.Eje);
            if (req == null || eje == null)
                return BadRequest(new { ok = false, error = "eje debe ser: cuenta, fam, sfam o servicio." });

            if (!SqlHelper.EsMesValido(req.AnioOrigen, req.MesOrigen) ||
                !SqlHelper.EsMesValido(req.AnioDestino, req.MesDestino))
                return BadRequest(new { ok = false, error = "Año/mes inválido (4 dígitos + mes 1-12)." });

            // Copying a month onto itself is rejected even when both dates are otherwise valid.
            if (req.AnioOrigen == req.AnioDestino && req.MesOrigen == req.MesDestino)
                return BadRequest(new { ok = false, error = "Origen y destino son el mismo mes." });

            try
            {
                using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                // An empty source period returns 200 with ok=false rather than 400, so callers
                // must read the ok flag.
                bool origenTieneData = await SqlHelper.PresupuestoOrigenTieneData(cn, eje, req.AnioOrigen, req.MesOrigen);
                if (!origenTieneData)
                {
                    return Ok(new {
                        ok = false,
                        error = "El período origen no tiene datos cargados."
                    });
                }

                string usuario = User.Identity?.Name ?? "";
                // BeginTransactionAsync returns a DbTransaction, and the cast gives back the
                // SqlTransaction type from this SqlConnection.
                using var tx = (SqlTransaction)await cn.BeginTransactionAsync();

                int actualizados = 0;
                // The overwrite step runs first, inside the same transaction, so the updated and
                // inserted counts are reported separately and commit together.
                if (req.Sobrescribir)
                {
                    actualizados = await SqlHelper.PresupuestoActualizarDestino(
                        cn, tx, eje, req.AnioOrigen, req.MesOrigen,
                        req.AnioDestino, req.MesDestino, usuario);
                }

                int insertados = await SqlHelper.PresupuestoCopiar(
                    cn, tx, eje, req.AnioOrigen, req.MesOrigen,
                    req.AnioDestino, req.MesDestino, usuario);

                // The debug event is written only after a successful commit. In its message,
                // months are padded with :00, so month 3 appears as 03.
                await tx.CommitAsync();

                // Registra el evento (fuera de tx).
                await SqlHelper.LogEventoDebug(cn, usuario, "presupuesto_copia",
                    $"{eje} {req.AnioOrigen}-{req.MesOrigen:00} → {req.AnioDestino}-{req.MesDestino:00}" +
                    $" (insertados={insertados}, actualizados={actualizados})",
                    SqlHelper.CalcularIp(HttpContext), null);

                return Ok(new { ok = true, insertados, actualizados });
            }
            catch (Exception ex)
            {
                // An exception raised before CommitAsync leaves the copy uncommitted, so neither
                // the updates nor the inserts are kept.
                _logger.LogError(ex, "[compras-flujo] Error en PresupuestoCopiar");
                return StatusCode(500, new { ok = false, error = "Error interno al copiar." });
            }
        }
    }
}
