/*
 * Exposes the bank reconciliation endpoints. An admin-only POST undoes a reconciled closing inside
 * one transaction, appends an audit note and calls a follow-up step before committing. Two GET
 * endpoints list deposits and electronic payment receipts for a validated date range, plus
 * orphaned reconciliations. Each endpoint logs its failures and returns a generic 500 message.
 */
using System.Text.Json;
using System.Text.Json.Serialization;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// Controlador del modulo Finanzas: conciliacion bancaria.
    /// </summary>
    public partial class FinanzasController : Controller
    {
        // ===================== CONCILIACION =====================

        [HttpPost("/Finanzas/api/conciliacion/cierres/desvincular")]
        [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin")]
        public async Task<IActionResult> DesvincularCierreConciliadoParaCompras(
            int id, [FromBody] ConciliacionDeshacerRequest? body)
        {
            // A non-positive id gets the same NotFound response as an id that matches no row, so
            // the caller cannot tell the two cases apart.
            if (id <= 0)
                return NotFound(new { error = "Cierre conciliado no valido." });

            // A missing body or a null Motivo becomes an empty string. Trimming before the length
            // check means a reason made only of spaces is rejected.
            var motivo = (body?.Motivo ?? "").Trim();
            if (motivo.Length < 5)
                return BadRequest(new { error = "El motivo debe tener al menos 5 caracteres." });
            // An overlong reason is cut rather than rejected: a 620-character reason keeps its
            // first 500 characters.
            if (motivo.Length > 500)
                motivo = motivo[..500];

            var emailOperador = UsuarioConciliacion();

            try
            {
                using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();
                // The update and the follow-up call share this transaction, so either both are
                // committed or neither is.
                using var tx = cn.BeginTransaction();
                try
                {
                    // Only a contract that is 'Conciliado' is reset, and only when its bank
                    // statement is not cancelled and no transaction on that statement has a
                    // 'Vigente' match. The note is added to the existing Observaciones, with " | "
                    // as a separator unless they were blank, and the whole text is capped at 950
                    // characters. The command timeout is 12 seconds.
                    var afectadas = await cn.ExecuteAsync(
                        @"UPDATE cc SET EstadoConciliacion='PendienteConciliacion', IdConciliacionBanco=NULL,
                                ConciliadoPor=NULL, FechaConciliacion=NULL,
                                Observaciones = NULLIF(LEFT(ISNULL(cc.Observaciones,N'') + CONCAT(
                                    CASE WHEN LTRIM(RTRIM(ISNULL(cc.Observaciones,N'')))=N'' THEN N'' ELSE N' | ' END,
                                    N'Conciliado desvinculado (', FORMAT(SYSUTCDATETIME(),'yyyy-MM-dd HH:mm:ss'), N' UTC). Operador: ',
                                    @Op, N' Motivo: ', @Mot),950),N'')
                            FROM ContratosCobrar cc
                            INNER JOIN ESTADO_CUENTA_BANCO e ON e.ID_ESTADO_CUENTA=cc.IdConciliacionBanco
                            WHERE cc.IdContrato=@Id AND cc.EstadoConciliacion='Conciliado'
                              AND ISNULL(e.EsCancelado,0)=0
                              AND NOT EXISTS (SELECT 1 FROM TRANSACCION_BANCO tb
                                  INNER JOIN CONCILIACION_MATCH m ON m.ID_TRANSACCION_BANCO=tb.ID_TRANSACCION_BANCO
                                  WHERE tb.ID_ESTADO_CUENTA=e.ID_ESTADO_CUENTA AND m.Estado=N'Vigente')",
                        new { Id = id, Op = emailOperador, Mot = motivo },
                        transaction: tx, commandTimeout: 12);
                    // Zero rows covers every case: an unknown id, a contract that is not
                    // reconciled, or one of the blocking conditions.
                    if (afectadas == 0)
                    {
                        tx.Rollback();
                        return NotFound(new { error = "Cierre conciliado no valido." });
                    }
                    // This runs before the commit and uses the same connection and transaction. If
                    // it throws, the catch below rolls back the update as well.
                    await PropagarPcpsCobroContratoConciliableAsync(cn, tx, id);
                    tx.Commit();
                }
                catch
                {
                    // A failing rollback is ignored, so the original exception is rethrown and the
                    // outer catch turns it into a 500.
                    try { tx.Rollback(); } catch { /* best effort */ }
                    throw;
                }
                // This is logged only after a successful commit.
                _logger.LogInformation("Conciliacion: desvinculado cierre una transaccion por {Email}, cierre#{Id}.",
                    emailOperador, id);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error desvinculando cierre conciliado");
                return StatusCode(500, new { error = "Error interno desvinculando el conciliado." });
            }
        }

        [HttpGet("/Finanzas/api/conciliacion/candidatos")]
        public async Task<IActionResult> CandidatosConciliacion(
            string? desde, string? hasta, string? inicio, string? fin, int? anio, int? mes)
        {
            // Several parameter styles are accepted for the range, and the helper resolves them
            // into one pair of dates. Any error it returns is sent back as a 400.
            if (!TryRangoConciliacionCompat(desde, hasta, inicio, fin, anio, mes,
                    out var fechaDesde, out var fechaHasta, out var error))
                return BadRequest(new { error });

            try
            {
                using var cn = new SqlConnection(_connectionString);
                // Both queries receive the same unopened connection, one after the other.
                var abonos = await ConsultarAbonosConciliacionAsync(cn, fechaDesde, fechaHasta);
                var reps = await ConsultarRepsConciliacionAsync(cn, fechaDesde, fechaHasta);
                // Each row is cast to a dictionary so the JSON carries its column names as keys.
                // The tolerances are fixed constants sent for client-side matching, and the dates
                // use invariant yyyy-MM-dd formatting.
                return Ok(new
                {
                    abonos = abonos.Select(x => (IDictionary<string, object>)x).ToList(),
                    reps = reps.Select(x => (IDictionary<string, object>)x).ToList(),
                    desde = fechaDesde.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),
                    hasta = fechaHasta.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),
                    toleranciaExacta = 0.01m,
                    toleranciaSinNota = 1m
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando candidatos de conciliacion");
                return StatusCode(500, new { error = "Error interno consultando los candidatos de conciliacion." });
            }
        }

        [HttpGet("/Finanzas/api/conciliacion/huerfanas")]
        public async Task<IActionResult> ConciliacionesHuerfanas()
        {
            try
            {
                using var cn = new SqlConnection(_connectionString);
                // No date filter is applied here, and total is simply the size of the returned
                // list.
                var huerfanas = (await ConsultarHuerfanasConciliacionAsync(cn))
                    .Select(x => (IDictionary<string, object>)x).ToList();
                return Ok(new { huerfanas, total = huerfanas.Count });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando conciliaciones huerfanas");
                return StatusCode(500, new { error = "Error interno consultando las conciliaciones huerfanas." });
            }
        }
    }
}
