/*
 * Links a bank movement to a received payment inside one SQL transaction. The request is checked
 * first, then locks keyed by both ids are taken in a fixed order and the pair is validated. The
 * rounded amount difference then decides whether a note is required and which match type is
 * stored, and only after that is the change applied and committed. Every early exit rolls back
 * first. A second helper copies a document's folder summary into a card's extra fields and ignores
 * any failure.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

public partial class FinanzasController
{
    // ================================================================
    // POST conciliacion/conciliar
    // Liga un depósito (movimiento bancario) con un pago recibido.
    // Primero se adquieren los candados de ambos registros, luego se
    // valida el par y sólo entonces se aplica la conciliación.
    // ================================================================
    [HttpPost("conciliacion/conciliar")]
    public async Task<IActionResult> ConciliarAsync([FromBody] ConciliacionRequest req)
    {
        if (req == null || req.IdMovBanco <= 0 || !req.IdPagoRecibido.HasValue
            || req.IdPagoRecibido.Value == 0)
            return BadRequest(new { error = "IdMovBanco e IdPagoRecibido son requeridos y no nulos." });

        int idPago = req.IdPagoRecibido.Value;
        string notasLimpias = (req.Notas ?? "").Trim();
        // Notes are trimmed before truncation, so a note of only spaces counts as empty and 200
        // characters is the most ever stored.
        if (notasLimpias.Length > 200) notasLimpias = notasLimpias[..200];
        string uKey = UsuarioConciliacion();

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = db.BeginTransaction();

            try
            {
                // ---------------- Fase 1: ADQUIRIR candados ----------------
                if (!await ConcAdquirirLockAsync(db, tx, $"MB{req.IdMovBanco}")
                    || !await ConcAdquirirLockAsync(db, tx, $"PR{idPago}"))
                {
                    // The payment lock is never attempted when the movement lock returns false,
                    // because || short-circuits; either refusal rolls back and answers 409.
                    tx.Rollback();
                    return Conflict(new { error = "El depósito o el pago está siendo conciliado/modificado por otro usuario; intente de nuevo en unos segundos." });
                }

                // ---------------- Fase 2: VALIDAR el par ----------------
                var par = await ConcValidarParAsync(db, tx, req.IdMovBanco, idPago);
                // A non-null Error from validation brings its own HTTP status, which is returned
                // unchanged after rollback.
                if (par.Error != null)
                {
                    tx.Rollback();
                    return StatusCode(par.Status, new { error = par.Error });
                }

                // The difference is deposit minus payment, rounded to cents. An abono of 1000.00
                // against a pago of 998.50 gives 1.50, which is above 1 and so requires a note. A
                // difference of exactly 1.00 needs none.
                decimal diferencia = Math.Round(par.Abono - par.MontoPago, 2);
                decimal difAbs = Math.Abs(diferencia);

                // ---------------- Fase 3: VALIDAR diferencia vs nota ----------------
                if (difAbs > 1m && notasLimpias.Length == 0)
                {
                    tx.Rollback();
                    return BadRequest(new { error = $"Ratio completo: este pago queda cubierto al {difAbs:0.####} por este y otros depósitos. Escriba una nota que explique el vínculo y vuelva a confirmar." });
                }

                // ---------------- Fase 4: APLICAR ----------------
                string tipoMatch = difAbs < 0.01m ? "COMPLETA" : "PARCIAL";
                // Any difference of at least one cent is stored as PARCIAL. An empty note is
                // passed as null rather than as an empty string.
                await ConcAplicarAsync(db, tx, req.IdMovBanco, idPago, par.Folio,
                                       tipoMatch, diferencia,
                                       notasLimpias.Length == 0 ? null : notasLimpias, uKey);

                // Commit happens only after the apply step returns, and the response carries the
                // signed difference.
                tx.Commit();
                return Ok(new { success = true, tipoMatch, diferencia });
            }
            catch (SqlException ex) when (EsViolacionUnica(ex))
            {
                // Rollback is wrapped because it can throw itself, which would replace the 409
                // response.
                try { tx.Rollback(); } catch { }
                return Conflict(new { error = "Este movimiento ya fue conciliado por otro usuario." });
            }
            catch
            {
                // The rethrow reaches the outer catch, which logs the error and answers 500.
                try { tx.Rollback(); } catch { }
                throw;
            }
        }
        catch (Exception ex)
        {
            // Every other exception, including a failure to open the connection, ends here as a
            // generic 500.
            _logger.LogError(ex, "[FIN-CONC] Error al aplicar conciliación.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { error = "Error al aplicar la conciliación. Intente de nuevo." });
        }
    }

    // Enriquecer un ítem ya cargado con el resumen de carpeta del documento indicado.
    private static async Task ConcEnriquecerConDocumentoAsync(Microsoft.Data.SqlClient.SqlConnection db, long docId, Dictionary<string, string?> extra)
    {
        try
        {
            // Item1 fills both state keys and Item2 fills both name keys, with null becoming an
            // empty string. Keys written before a failure stay in the dictionary.
            var d = await ResolverDocumentoAsync(db, docId);
            extra["resolucionEstado"] = d.Item1 ?? "";
            extra["carpetaEstado"] = d.Item1 ?? "";
            extra["resolucionNombre"] = d.Item2 ?? "";
            extra["carpetaNombre"] = d.Item2 ?? "";
            extra["carpetaNrecep"] = d.Item3 ?? "";
        }
        catch { /* aditivo: si falla, el panel simplemente no pinta el resumen */ }
    }
}
