/*
 * Closes a period's attendance and loads the automatic-closing and manual-capture settings from
 * Confi. Cerrar resolves the period window, checks for overlapping closures, computes the closure
 * and rejects it if it has no rows or has unresolved employees. It then writes the batch inside
 * one transaction guarded by BloqueoAsync. The two loaders start from default config objects and
 * override only the values that parse and pass their range or allowed-set checks.
 */
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    #region Cierre de periodo

    /// <summary>
    /// Cierra la asistencia del periodo que contiene la fecha, en una sola transaccion:
    /// calcula el cierre (CalcularCierreAsync), rechaza traslapes con cierres previos y
    /// registra el lote.
    /// </summary>
    [HttpPost("cerrar")]
    public async Task<IActionResult> Cerrar([FromBody] CerrarDto d)
    {
        // A missing body or date is rejected with 400 before any database work.
        if (d is null || d.Fecha is null)
            return BadRequest(new { mensaje = "Indica la fecha." });
        // A centro of zero or less becomes null, so only positive values reach the overlap check
        // and the inserted batch.
        int? centro = d.Centro.HasValue && d.Centro.Value > 0 ? d.Centro.Value : null;

        try
        {
        var (per, _) = await PeriodoCierreAsync(d.Fecha, d.Tipo);
        // With no period found, the window ends on the requested date and starts three days
        // earlier: Fecha D gives limIni D-3 and limFin D.
        DateTime limIni = per?.Ini ?? d.Fecha.Value.AddDays(-3);
        DateTime limFin = per?.Fin ?? limIni.AddDays(3);

        using var db = Db();
        await db.OpenAsync();
        if (!await TablasIncidenciasAsync(db)) return SinTabla();
        bool log = await HistorialService.HayLogAsync(db);
        // hayLectura is true only when the log table exists and a period was resolved; the overlap
        // checks receive it along with the period type and the weekly flag.
        bool hayLectura = log && per != null;
        bool periodoSemanal = per is { EsSemanal: true };
        // This first overlap check runs with no transaction, so an already-closed period is
        // refused before the costly calculation.
        if (await HistorialService.HayCierreQueTraslapaAsync(
                db, limIni, centro, hayLectura, per?.IdTipo, periodoSemanal, null))
            return BadRequest(new { mensaje = "Ya hay un cierre que cubre parte de este periodo.\n" +
                                              "Revóquelo antes de cerrarlo de nuevo." });

        var sem = await CalcularCierreAsync(db, per, limIni, centro);
        // A calculation with no rows is refused, so no batch is ever inserted with a zero row
        // count.
        if (sem.Filas.Count == 0)
            return BadRequest(new { mensaje = "No hay NUMERO_CHECADOR dentro del periodo." });
        // Only the first five pending employees appear in the message, while the full list is
        // still returned. For example, 8 blockers list five and add "(y 3 más)".
        if (sem.Bloqueos.Count > 0)
            return BadRequest(new { mensaje = "Hay empleados en el cálculo de esta semana pero sin aplicar.\n" +
                                              "Márquelos como «Sin aplicar» o «Extraordinario» y vuelva a cerrar.\n" +
                                              "Pendientes: " + string.Join(", ", sem.Bloqueos.Take(5)) +
                                              (sem.Bloqueos.Count > 5 ? $" (y {sem.Bloqueos.Count - 5} más)" : ""),
                                    bloqueos = sem.Bloqueos });

        // Files and the JSON snapshot are built before the transaction opens, so its duration
        // covers only the lock, the recheck and the inserts.
        var (abrev, hash, altN) = GenerarArchivos(sem);
        string weeksJson = JsonSerializer.Serialize(new
        {
            sem.Lunes, sem.Domingo, sem.Filas,
            sem.NominaDb, sem.Periodo, sem.Ejercicio
        });

        // ---- BD: una sola transaccion; cualquier fallo → rollback completo. ----
        using var tr = db.BeginTransaction(System.Data.IsolationLevel.ReadCommitted);
        // If the lock is not obtained, the method returns 503; disposing the uncommitted
        // transaction rolls it back.
        if (!await BloqueoAsync(db, tr))
            return StatusCode(503, new { mensaje = "Hay otro periodo de asistencia cerrando en este momento. Intenta en unos segundos." });

        // The overlap check is repeated under the lock and transaction, so a closure committed
        // between the first check and the lock is still caught.
        if (await HistorialService.HayCierreQueTraslapaAsync(db, limIni, centro, hayLectura, per?.IdTipo, periodoSemanal, tr))
            return BadRequest(new { mensaje = "Ya hay un cierre que cubre parte de este periodo.\n" +
                                              "Revóquelo antes de cerrarlo de nuevo." });

        // An empty hash is stored as null. The snapshot and row count go in with the batch.
        int idCierre = await InsertarLoteAsync(db, tr, limIni, limFin, centro, sem.NominaDb,
                                               sem.Ejercicio, sem.Periodo,
                                               abrev, hash.Length > 0 ? hash : null, weeksJson, sem.Filas.Count, Usuario);
        // The period type is linked to the batch only when the log table exists and the
        // calculation resolved a positive period type id.
        if (log && sem.IdTipoPeriodo > 0)
            await AsignarPeriodoLoteAsync(db, tr, idCierre, sem.IdTipoPeriodo, sem.TipoPeriodo);
        // Nothing is persisted until this commit; every earlier return leaves the transaction to
        // roll back on disposal.
        tr.Commit();
        return Ok(new { ok = true, id = idCierre,
                        mensaje = $"Periodo {sem.TipoPeriodo ?? "Asistencia"} {sem.Periodo} cerrado: " +
                                  $"{sem.Filas.Count} checador(es), {altN} archivo(s)." });
        }
        catch (Exception ex)
        {
            // Any failure, including during the transaction, is logged and answered with a generic
            // 500.
            _log.LogError(ex, "Cerrar asistencia");
            return StatusCode(500, new { mensaje = "Error interno." });
        }
    }

    #endregion

    #region Meta / catalogos

    // Carga de la configuracion de "cierre automatico" (columnas Confi).
    private async Task<CfgCierre> LoadCfgCierreAsync(System.Data.IDbConnection db)
    {
        var cfg = new CfgCierre();
        // Without the config table, every setting keeps the CfgCierre defaults.
        if (!await HayCfgCIAsync(db)) return cfg;
        var c = await CargarConfiAsync(db);
        cfg.PuntMonto    = CfgDec(nameof(CfgCierre.PuntMonto), ref c);
        cfg.PuntConcepto = CfgInt(nameof(CfgCierre.PuntConcepto), ref c) ?? Esquema.Concepto.Puntualidad;
        cfg.PuntTolerancia = CfgInt(nameof(CfgCierre.PuntTolerancia), ref c) ?? 0;
        cfg.CptFestivo   = CfgInt(nameof(CfgCierre.CptFestivo), ref c) ?? 1360;
        cfg.CptDescanso  = CfgInt(nameof(CfgCierre.CptDescanso), ref c) ?? 1359;
        cfg.CptVac       = CfgInt(nameof(CfgCierre.CptVac), ref c) ?? 45;
        cfg.CptPrimaVac  = CfgInt(nameof(CfgCierre.CptPrimaVac), ref c) ?? 46;
        // A missing key makes PrimaDomActivo false, whatever the argument to ToDbBool.
        cfg.PrimaDomActivo = c.TryGetValue(nameof(CfgCierre.PrimaDomActivo), out var pdv)
                              && pdv.ToDbBool(true);
        cfg.CptPrimaDom  = CfgInt(nameof(CfgCierre.CptPrimaDom), ref c) ?? Esquema.Concepto.PrimaDom;
        // The percentage is accepted only if it parses with invariant culture and lies from 50 to
        // 200; "150" is applied, while "40" leaves the default.
        if (c.TryGetValue(nameof(CfgCierre.PrimaDomPct), out var pdpct)
            && decimal.TryParse(pdpct, System.Globalization.NumberStyles.Any,
                                System.Globalization.CultureInfo.InvariantCulture, out var pdp)
            && pdp >= 50 && pdp <= 200) cfg.PrimaDomPct = pdp;
        // Same pattern, but the lower limit is 0.
        if (c.TryGetValue(nameof(CfgCierre.PrimaVacPct), out var pvpct)
            && decimal.TryParse(pvpct, System.Globalization.NumberStyles.Any,
                                System.Globalization.CultureInfo.InvariantCulture, out var pvp)
            && pvp >= 0 && pvp <= 200) cfg.PrimaVacPct = pvp;
        cfg.AsisMonto    = CfgDec(nameof(CfgCierre.AsisMonto), ref c);
        cfg.AsisConcepto = CfgInt(nameof(CfgCierre.AsisConcepto), ref c);
        // The AsisPct, PuntPct and DespPct values pass through Acotar with limits 0 and 200.
        cfg.AsisPct      = Acotar(CfgDec(nameof(CfgCierre.AsisPct), ref c), 0m, 200m);

        cfg.PuntPct      = Acotar(CfgDec(nameof(CfgCierre.PuntPct), ref c), 0m, 200m);

        cfg.DespMonto     = CfgDec(nameof(CfgCierre.DespMonto), ref c);
        cfg.DespPct       = Acotar(CfgDec(nameof(CfgCierre.DespPct), ref c), 0m, 200m);
        cfg.DespConcepto  = CfgInt(nameof(CfgCierre.DespConcepto), ref c) ?? Esquema.Concepto.Despensa;
        // Pipe-separated lists are trimmed and empty entries dropped: "A| B||C" becomes {A, B, C}.
        if (c.TryGetValue(nameof(CfgCierre.DespPierde), out var dp))
            cfg.DespPierde = dp.Split('|', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries).ToHashSet();
        if (c.TryGetValue(nameof(CfgCierre.AsisPierde), out var ap))
            cfg.AsisPierde = ap.Split('|', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries).ToHashSet();
        // A missing key leaves RetDescuenta true; only a stored value can turn it off.
        cfg.RetDescuenta = !c.TryGetValue(nameof(CfgCierre.RetDescuenta), out var rd) || rd.ToDbBool(false);
        // A mode outside ModosIncompleta is ignored and the default kept.
        if (c.TryGetValue(nameof(CfgCierre.IncompletaModo), out var im) && ModosIncompleta.Contains(im))
            cfg.IncompletaModo = im;
        cfg.SalAntActivo = c.TryGetValue(nameof(CfgCierre.SalAntActivo), out var sa) && sa.ToDbBool(true);
        // Tolerances default to 15 and are clamped to 0–720, so 900 becomes 720 and -5 becomes 0.
        cfg.SalAntTol    = Math.Clamp(CfgInt(nameof(CfgCierre.SalAntTol), ref c) ?? 15, 0, 720);
        // A key that passes ClaveHoraValida is stored trimmed and uppercased.
        if (c.TryGetValue(nameof(CfgCierre.SalAntClave), out var sac) && ClaveHoraValida(sac))
            cfg.SalAntClave = sac.Trim().ToUpperInvariant();
        cfg.ExcComActivo = c.TryGetValue(nameof(CfgCierre.ExcComActivo), out var ec) && ec.ToDbBool(true);
        cfg.ExcComTol    = Math.Clamp(CfgInt(nameof(CfgCierre.ExcComTol), ref c) ?? 15, 0, 720);
        if (c.TryGetValue(nameof(CfgCierre.ExcComClave), out var ecc) && ClaveHoraValida(ecc))
            cfg.ExcComClave = ecc.Trim().ToUpperInvariant();
        return cfg;
    }

    #endregion

    #region Manual

    // Carga de todo Confi que usa el Manual (capturador).
    private async Task<CfgManual> LoadCfgManualAsync(System.Data.IDbConnection db)
    {
        var cfg = new CfgManual();
        if (!await HayCfgCIAsync(db)) return cfg;
        // Only Confi rows whose Nom starts with "c.i.manual." are read.
        var c = await DictAsync(db,
            "SELECT Nom, Clave1 FROM Confi WHERE Nom LIKE 'c.i.manual.%'");
        // Autoriza, Quien and Comida change only to values in their allowed sets.
        if (c.TryGetValue(nameof(CfgManual.Autoriza), out var a) && ModosAutoriza.Contains(a)) cfg.Autoriza = a;
        if (c.TryGetValue(nameof(CfgManual.Quien), out var q) && ModosQuien.Contains(q)) cfg.Quien = q;
        cfg.Propia = c.TryGetValue(nameof(CfgManual.Propia), out var p) && p.ToDbBool(true);
        // Dias must parse as an integer from 1 to 365; anything else keeps the default.
        if (c.TryGetValue(nameof(CfgManual.Dias), out var d) && int.TryParse(d, out var di) && di is >= 1 and <= 365) cfg.Dias = di;
        // As with RetDescuenta, Masivo stays true unless a stored value disables it.
        cfg.Masivo = !c.TryGetValue(nameof(CfgManual.Masivo), out var mv) || mv.ToDbBool(false);
        if (c.TryGetValue(nameof(CfgManual.Comida), out var comi) && ModosComida.Contains(comi)) cfg.Comida = comi;
        // Reasons are split on '|', trimmed, with empty entries dropped, and capped at the first
        // 200.
        if (c.TryGetValue(nameof(CfgManual.Motivos), out var mo) && !string.IsNullOrWhiteSpace(mo))
            cfg.Motivos = mo.Split('|', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                            .Where(x => x.Length > 0).Take(200).ToList();
        return cfg;
    }

    #endregion
}
