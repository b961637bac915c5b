/*
 * Reconciles a posted batch of bank-movement/payment pairs inside one SQL transaction. The action
 * first moves incomplete and duplicated pairs out of the batch into a rejection list. It opens a
 * connection only when pairs remain and takes application locks on every movement, then every
 * payment, in ascending id order. It then validates each pair with ConcValidarParAsync and
 * registers an Abono for the smaller of the two amounts. A failed validation is added to the
 * rejections without stopping the batch, but a lock failure, a unique-key violation or any other
 * error rolls back every pair.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

/// <summary>
/// Conciliación masiva (Bulk): procesa un lote de pares movimiento bancario /
/// pago recibido dentro de una sola transacción.
/// </summary>
public partial class FinanzasController : Controller
{
    [HttpPost("conciliacion/bulk")]
    public async Task<IActionResult> ConciliacionBulk([FromBody] List<ConciliacionRequest>? reqs)
    {
        if (reqs == null || reqs.Count == 0)
            return BadRequest(new { error = "Lista de conciliaciones vacía." });

        // Tope defensivo: un lote demasiado grande se rechaza completo.
        const int MaxItemsBulk = 500;
        if (reqs.Count > MaxItemsBulk)
            return BadRequest(new { error = $"Máximo {MaxItemsBulk} conciliaciones por petición." });

        // Normalizar duplicados: un IdMovBanco o IdPagoRecibido repetido en el lote
        // no se procesa (evita doble abono).
        var errores = new List<object>();
        var uniq    = new List<(int IdMovBanco, int IdPago)>();
        foreach (var r in reqs)
        {
            // A zero payment id is rejected but a negative one passes, since ConcValidarParAsync
            // treats negative ids as alternate payments.
            if (r == null || r.IdMovBanco <= 0 || !r.IdPagoRecibido.HasValue || r.IdPagoRecibido.Value == 0)
            {
                // r may be null here, so the ids are read with ?. and the movement id defaults to
                // 0.
                errores.Add(new { idMovBanco = r?.IdMovBanco ?? 0, idPagoRecibido = r?.IdPagoRecibido, motivo = "Se requiere IdMovBanco e IdPagoRecibido" });
                continue;
            }
            uniq.Add((r.IdMovBanco, r.IdPagoRecibido.Value));
        }
        // Collects ids used by more than one valid pair; for example (1,10),(2,10),(1,11) gives
        // movsRep {1} and pagosRep {10}.
        var movsRep  = uniq
            .GroupBy(x => x.IdMovBanco)
            .Where(g => g.Count() > 1)
            .Select(g => g.Key)
            .ToHashSet();
        var pagosRep = uniq
            .GroupBy(x => x.IdPago)
            .Where(g => g.Count() > 1)
            .Select(g => g.Key)
            .ToHashSet();
        // Reportar cada par con IdMovBanco o IdPago repetido como error al cliente.
        foreach (var (movId, pagoId) in uniq.Where(x => movsRep.Contains(x.IdMovBanco) || pagosRep.Contains(x.IdPago)))
            errores.Add(new { idMovBanco = movId, idPagoRecibido = (int?)pagoId, motivo = pagosRep.Contains(pagoId) ? "IdPagoRecibido duplicado en el lote" : "IdMovBanco duplicado en el lote" });
        // Every pair touching a repeated movement or payment is dropped; in the example above all
        // three pairs go, and all three appear in errores.
        uniq = uniq.Where(x => !movsRep.Contains(x.IdMovBanco) && !pagosRep.Contains(x.IdPago)).ToList();

        var usuario    = UsuarioConciliacion();
        int exitosas   = 0;

        try
        {
            using var conn = new SqlConnection(_connectionString);
            await ConciliacionSql.PrepararConexionAsync(conn);
            // With nothing left, no connection is opened and the result is 200 with procesados 0
            // plus the rejections.
            if (uniq.Count > 0)
            {
                await conn.OpenAsync();

                using var trx = conn.BeginTransaction();
                try
                {
                    // 1) Orden canónico (ascendente) de todos los locks — movs y pagos —
                    //    adquiridos antes de cualquier escritura. Un orden consistente en
                    //    todas las transacciones Bulk impide el deadlock cíclico.
                    foreach (var idMov in uniq.Select(u => u.IdMovBanco).OrderBy(x => x))
                    {
                        // One lock not obtained aborts the whole batch with 409 and releases the
                        // locks taken so far through the rollback.
                        if (!await ConcAdquirirLockAsync(conn, trx, $"CONC_MOV_{idMov}"))
                        {
                            trx.Rollback();
                            return Conflict(new { error = "El movimiento bancario está siendo conciliado por otro proceso." });
                        }
                    }
                    // Payments are locked after all movements, also ascending, so negative
                    // alternate ids are taken first.
                    foreach (var idPago in uniq.Select(u => u.IdPago).OrderBy(x => x))
                    {
                        if (!await ConcAdquirirLockAsync(conn, trx, $"CONC_PAGO_{idPago}"))
                        {
                            trx.Rollback();
                            return Conflict(new { error = "El pago está siendo conciliado por otro proceso." });
                        }
                    }

                    // 2) Operaciones (dentro de la MISMA transacción).
                    foreach (var (idMov, idPago) in uniq)
                    {
                        var val = await ConcValidarParAsync(conn, trx, idMov, idPago);
                        // An invalid pair only adds a rejection; earlier registrations stay in the
                        // transaction.
                        if (val.Error != null) { errores.Add(new { idMovBanco = idMov, idPagoRecibido = (int?)idPago, motivo = val.Error }); continue; }

                        // Only the pending amount is credited, e.g. a 1500.00 movement against a
                        // 1200.00 payment registers 1200.00.
                        decimal montoAbono = Math.Round(Math.Min(val.Abono, val.MontoPago), 2);
                        // Amounts under one cent are rejected rather than registered.
                        if (Math.Abs(montoAbono) < 0.01m) { errores.Add(new { idMovBanco = idMov, idPagoRecibido = (int?)idPago, motivo = $"Monto sin saldo pendiente ({Math.Abs(montoAbono):N2})" }); continue; }

                        await ConciliacionSql.RegistrarConciliacionAsync(conn, trx, idMov, idPago, val.Folio, "Abono", montoAbono, "Automático", usuario);
                        exitosas++;
                    }

                    // Nothing is committed until every pair has been processed.
                    trx.Commit();
                }
                catch (SqlException ex) when (EsViolacionUnica(ex))
                {
                    // A failing rollback is ignored so the 409 response is still returned.
                    try { trx.Rollback(); } catch {}
                    return Conflict(new { error = "El movimiento bancario ya fue conciliado." });
                }
                catch
                {
                    try { trx.Rollback(); } catch {}
                    // The rethrown exception reaches the outer catch, which logs it and answers
                    // 500.
                    throw;
                }
            }

            return Ok(new { success = true, procesados = exitosas, rechazados = errores });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ConciliacionBulk");
            return StatusCode(500, new { error = "Error al procesar la conciliación masiva" });
        }
    }

    // Adquiere el applock del recurso dentro de la transacción; false si no se obtuvo.
    private static async Task<bool> ConcAdquirirLockAsync(
        SqlConnection db, IDbTransaction trx, string recurso)
    {
        var lk = await SqlAppLockHelper.TryAdquirirAsync(db, trx, recurso);
        // Any non-negative result from TryAdquirirAsync counts as acquired.
        return lk >= 0;
    }

    /// <summary>
    /// Validación de un par movimiento/pago dentro de la transacción del lote.
    /// </summary>
    private static async Task<ConcValidacionPar> ConcValidarParAsync(SqlConnection db, IDbTransaction trx, int idMovBanco, int idPago)
    {
        // Error stays null when the pair is valid; the caller reads Error, Abono, MontoPago and
        // Folio.
        var r = new ConcValidacionPar();
        var montoMov = await ConciliacionSql.ObtenerMontoMovimientoAsync(db, trx, idMovBanco);
        if (!montoMov.HasValue) { r.Status = 404; r.Error = "Movimiento bancario no encontrado."; return r; }
        // A zero or negative amount is not a credit, so it cannot be reconciled as an Abono.
        if (montoMov.Value <= decimal.Zero) { r.Status = 400; r.Error = "El movimiento bancario no es un abono."; return r; }
        r.Abono = montoMov.Value;

        // The movement must not already have a reconciliation.
        if ((await ConciliacionSql.ObtenerConciliacionMovimientoAsync(db, trx, idMovBanco)).HasValue) { r.Status = 409; r.Error = "El movimiento bancario ya fue conciliado."; return r; }

        if (idPago > 0)
        {
            var pg = await ConciliacionSql.ObtenerPagoRecibidoAsync(db, trx, idPago);
            if (!pg.Item1.HasValue) { r.Status = 404; r.Error = "Pago recibido no encontrado."; return r; }
            r.MontoPago   = pg.Item1.Value;
            r.Folio       = pg.Item2;
        }
        else
        {
            // A negative id is looked up as an alternate payment by its absolute value, e.g. -7
            // reads payment 7.
            var pg = await ConciliacionSql.ObtenerPagoAlternoAsync(db, trx, -idPago);
            if (!pg.Item1.HasValue) { r.Status = 404; r.Error = "Pago no encontrado."; return r; }
            r.MontoPago   = pg.Item1.Value;
            r.Folio       = pg.Item2;
        }

        // The existing-reconciliation check uses the signed id, so alternate payments are checked
        // under their negative id.
        if ((await ConciliacionSql.ObtenerConciliacionPagoAsync(db, trx, idPago)).HasValue) { r.Status = 409; r.Error = "El pago ya está conciliado con otro movimiento."; return r; }

        return r;
    }
}
