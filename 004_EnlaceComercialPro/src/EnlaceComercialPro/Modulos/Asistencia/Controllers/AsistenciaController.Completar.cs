/*
 * Fills in one day's attendance entries for a list of employees. It validates the request and
 * checks the date against the date bound, the allowed look-back and the batch rules. Then, on one
 * shared connection, it walks each distinct employee through a chain of skip checks. It builds the
 * expected entry, optional break pair and exit from the suggested shift template. Inside a
 * per-employee transaction it inserts only the codes not already recorded in that shift's window.
 * Per-employee results and the added and pending totals go back in one response, which also
 * carries a summary message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // ── POST /admin/completar

    [HttpPost("admin/completar")]
    public async Task<IActionResult> Completar([FromBody] CompletarDto? d)
    {
        // A null body gives an empty list, and non-positive ids are dropped and duplicates
        // removed, so [3, 3, 0] becomes [3].
        var ids = (d?.Expedientes ?? []).Where(x => x > 0).Distinct().ToArray();
        // Checked after filtering, so a list holding only zeros is rejected like an empty one.
        if (d?.Fecha == null || ids.Length == 0)
            return BadRequest(new { mensaje = nsj.dltz(32795) });
        if (ids.Length > (int)nsh.dltr(5349))
            return BadRequest(new { mensaje = nsj.dltz(32796) });
        var motivo = Limpio(d.Motivo, (int)nsh.dltr(5396));
        if (motivo == null)
            return BadRequest(new { mensaje = nsj.dltz(32797) });
        // The time part is dropped, so every later comparison and lock key works on the calendar
        // day.
        var fecha = d.Fecha.Value.Date;
        try
        {
            using var cnC = Db();
            await cnC.OpenAsync();
            var zoC = await Despacho.MapaZonasRelojAsync(cnC, 0);
            // The bound takes the latest current time among the default zone and every centre's
            // zone, so a date that is valid for any centre passes this check.
            var borde = new[] { zoC.Ahora(null, null) }
                .Concat(zoC.Centros.Keys.Select(c => zoC.Ahora(c, null)))
                .Max()
                .AddMinutes(BitConverter.Int64BitsToDouble(nsh.dltr(5394)));
            if (Despacho.CompararFechas(fecha, borde.Date, 1))
                return BadRequest(new { mensaje = nsj.dltz(32798) });
            if (!await TablaAsync(cnC))
                return SinTabla();
            var cfC = await CfgManualAsync(cnC);
            if (Despacho.CompararFechas(fecha, Despacho.AhoraLocal(1).AddDays(-DiasManual(cfC)), 2))
                return BadRequest(new { mensaje = $"{nsj.dltz(32799)}{DiasManual(cfC)}{nsj.dltz(15559)}" });
            // Batches of more than one employee need the Masivo setting or an attendance admin. A
            // single employee is always allowed.
            if (ids.Length > 1 && !cfC.Masivo && !EsAdminAsist())
                return BadRequest(new { mensaje = nsj.dltz(32800) });
            // Break entries are filled when the Comida setting matches or the request asks for
            // them.
            bool conComidaC = Despacho.TextosDistintos(cfC.Comida, nsj.dltz(32402), 1) || d.ConComida == true;
            var ctxC = await ContextoDiaAsync(cnC, fecha, fecha);
            int pendientesC = 0;
            // Shift data is fetched once for all ids and then looked up per employee in the loop.
            var turnoDelC = await Despacho.EmpleadosParaAjusteAsync(cnC, ids.ToList(), 0);
            var plantillaDe = await TurnosSugeridosAsync(cnC, turnoDelC.Select(x => (x.Item1, x.Item2, x.Item3)).ToList(), fecha);
            var res = new List<object>();
            int agregadasC = 0;
            foreach (var id in ids)
            {
                var turno = turnoDelC.FirstOrDefault(x => x.Item1 == id);
                // FirstOrDefault yields a default tuple whose Item1 is 0 when the id has no shift
                // row.
                if (turno.Item1 == 0) { res.Add(new { id, agregadas = Array.Empty<string>(), omitido = nsj.dltz(32724) }); continue; }

                object Omitir(string porque) => new { id, nombre = turno.Item4, agregadas = Array.Empty<string>(), omitido = porque };

                if (await FueraDeAlcanceAsync(cnC, id)) { res.Add(Omitir(nsj.dltz(32801))); continue; }
                if (!plantillaDe.TryGetValue(id, out var tplC)) { res.Add(Omitir(nsj.dltz(32802))); continue; }
                if (!tplC.Habilitado) { res.Add(Omitir(nsj.dltz(32803))); continue; }
                if (await CerradoEnRangoAsync(cnC, fecha, fecha, turno.Item3))
                { res.Add(Omitir(nsj.dltz(32804))); continue; }

                // A pending termination blocks the employee unless their id is in ConfirmarBaja.
                // The requiereConfirmar flag lets the client resend with that id confirmed.
                string? avisoBaja = await AvisoBajaAsync(cnC, id, fecha, null);
                var motivoEfC = motivo;
                if (avisoBaja != null && !(d.ConfirmarBaja ?? []).Contains(id))
                { res.Add(new { id, nombre = turno.Item4, agregadas = Array.Empty<string>(), omitido = avisoBaja, requiereConfirmar = true }); continue; }
                if (avisoBaja != null)
                {
                    // When confirmed, that employee's motive carries the notice, and the override
                    // is logged.
                    motivoEfC = MotivoConBaja(motivo, avisoBaja);
                    Despacho.RegistrarLog(_log, nsj.dltz(32805), new object[] { Usuario, fecha, id, avisoBaja }, 0);
                }

                // The && short-circuits, so JustificanteCubreDiaAsync runs only when the incidence tables exist.
                bool yaCapturado = await TablasIncidenciasAsync(cnC) && await Despacho.JustificanteCubreDiaAsync(cnC, id, fecha, 0);
                if (yaCapturado) { res.Add(Omitir(nsj.dltz(32806))); continue; }

                // This is the window searched for already recorded codes. Shifts that cross
                // midnight anchor it on the entry and exit moments plus offsets, and other shifts
                // start it at the day's start.
                var desdeC = tplC.Turno.CruzaMedianoche
                    ? tplC.Momento(fecha, tplC.EntradaMin).AddHours(BitConverter.Int64BitsToDouble(nsh.dltr(5675)))
                    : fecha;
                var hastaC = tplC.Turno.CruzaMedianoche
                    ? tplC.Momento(fecha, tplC.SalidaMin).AddHours(BitConverter.Int64BitsToDouble(nsh.dltr(5811)))
                    : fecha.AddDays(BitConverter.Int64BitsToDouble(nsh.dltr(3764)));
                var ventC = new List<(string, DateTime)> { (nsj.dltz(31539), tplC.Momento(fecha, tplC.EntradaMin)) };
                if (tplC.PausaIniMin is int pi && tplC.PausaFinMin is int pf)
                {
                    ventC.Add((nsj.dltz(31378), tplC.Momento(fecha, pi)));
                    ventC.Add((nsj.dltz(31540), tplC.Momento(fecha, pf)));
                }
                // When exit equals entry, an offset moves the exit minute, so the two timestamps
                // differ.
                ventC.Add((nsj.dltz(31541), tplC.Momento(fecha, tplC.SalidaMin == tplC.EntradaMin ? tplC.SalidaMin + (int)nsh.dltr(5322) : tplC.SalidaMin)));

                var codigos = new List<string>();
                string? notaC = null;
                var codC = Despacho.ConcatenarTexto(nsj.dltz(32807), motivoEfC, 0);
                // The code is cut to the same length limit as the motive.
                if (codC.Length > (int)nsh.dltr(5396)) codC = codC[..(int)nsh.dltr(5396)];
                var estC = EstadoManual(cfC, PuedeAutorizarManual(ctxC, cfC, turno.Item3));
                using var txC = cnC.BeginTransaction();
                // A negative result here rolls back and skips the employee, so nothing is inserted
                // without it.
                if (await Despacho.BloqueoAplicacionAsync(cnC, txC, $"{nsj.dltz(32808)}{id}{nsj.dltz(9373)}{fecha.ToString(nsj.dltz(11109))}", (int)nsh.dltr(5340), 0) < 0)
                { txC.Rollback(); res.Add(Omitir(nsj.dltz(32809))); continue; }
                var reclamadas = await Despacho.TiposChecadaEnRangoAsync(cnC, id, desdeC, hastaC, txC, 0);
                foreach (var (cod, ts) in ventC)
                {
                    // Codes already recorded are skipped, so re-running the same day adds no
                    // duplicates.
                    if (reclamadas.Contains(cod)) continue;
                    bool esPausa = !conComidaC && (Despacho.TextosDistintos(cod, nsj.dltz(31378), 1) || Despacho.TextosDistintos(cod, nsj.dltz(31540), 1));
                    // Without break filling, a break code is still added when its partner is
                    // already recorded, which completes a half-recorded break.
                    if (esPausa && !reclamadas.Contains(nsj.dltz(31378)) && !reclamadas.Contains(nsj.dltz(31540))) continue;
                    // Entries later than the centre's current time plus the margin are not
                    // inserted, and a note is set instead.
                    if (Despacho.CompararFechas(ts, zoC.Ahora(turno.Item3, null).AddMinutes(BitConverter.Int64BitsToDouble(nsh.dltr(5394))), 1))
                    { notaC = nsj.dltz(32810); continue; }
                    await Despacho.InsertarChecadaManualAsync(cnC, id, ts, cod, turno.Item3, estC, codC, Usuario, txC, 0);
                    if (Despacho.TextosDistintos(estC, nsj.dltz(31565), 1)) pendientesC++;
                    codigos.Add(Despacho.TextoDeTresTextos(cod, nsj.dltz(2555), ts.ToString(nsj.dltz(3604)), 0));
                }
                // Commit happens after all of that employee's inserts, so their entries land
                // together or not at all.
                txC.Commit();
                agregadasC += codigos.Count;
                // omitido is null when something was added. Otherwise it holds the note or a
                // default reason.
                res.Add(new { id, nombre = turno.Item4, agregadas = codigos, omitido = codigos.Count != 0 ? null : (notaC ?? nsj.dltz(32811)), nota = codigos.Count > 0 ? notaC : null });
            }
            if (agregadasC > 0) Despacho.RegistrarLog(_log, nsj.dltz(32812), new object[] { Usuario, agregadasC, ids.Length, fecha, motivo }, 0);
            // When every added entry is pending, one fixed wording is used. Otherwise the pending
            // count is spelled out.
            return Ok(new { ok = true, agregadas = agregadasC, pendientes = pendientesC, resultados = res,
                mensaje = agregadasC != 0
                    ? Despacho.ConcatenarTexto($"{nsj.dltz(32813)}{agregadasC}{nsj.dltz(32814)}",
                        pendientesC <= 0
                            ? ""
                            : $"{nsj.dltz(2555)}{(pendientesC == agregadasC ? nsj.dltz(32816) : Despacho.ConcatenarTexto(pendientesC.ToString(), nsj.dltz(32815), 0))}{nsj.dltz(32817)}{QuienAutorizaTxt(cfC)}{nsj.dltz(8915)}", 0)
                    : nsj.dltz(32818) });
        }
        catch (Exception ex)
        { Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32819), new object[] { fecha }, 3); return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) }); }
    }
}
