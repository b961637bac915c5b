/*
 * Reviews batches of clock-in records and compares a closing's payroll send with what payroll
 * holds now. The batch endpoint cleans the requested ids, opens one connection and hands it to
 * RevisarChecadasAsync. That method loads scope, manual-review settings and day context once, then
 * skips each record that fails a check, collecting one reason per skipped record. The endpoint
 * folds those reasons into its message. FirmarNominaAsync parses the expected counts from the
 * closing's send record, recounts them on a separate payroll connection and returns an anonymous
 * result, or null when there is nothing to compare or anything fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    [NonAction]
    public async Task<(int vigentes, List<string> noManual)> RevisarChecadasAsync(
        SqlConnection db, long[] ids, bool aceptar, string? nota)
    {
        var checadas = await AsistenciaDatos.ObtenerPorIdsAsync(db, ids);
        // Settings, context and scope are read once before the loop and shared by every record.
        var cfgManual = await CfgManualAsync(db);
        var ctx = await ContextoDiaAsync(db);
        var alcance = await AlcanceAsync(db);
        int vigentes = 0;
        var noManual = new List<string>();
        foreach (var c in checadas)
        {
            // A null scope applies no centre restriction. With a scope, a record without a centre
            // is always skipped.
            if (alcance != null
                && (c.CentroTrabajoId == null
                    || !alcance.Contains(c.CentroTrabajoId.Value)))
            {
                noManual.Add("checada de un centro fuera de tu operación");
                continue;
            }
            // Only records on the "documental" channel go through the manual-review check. A
            // non-null motivo is the reason for skipping.
            if (string.Equals(c.Canal, "documental", StringComparison.Ordinal))
            {
                var motivo = NoPuedeRevisarManual(ctx, cfgManual,
                    c.CentroTrabajoId, c.Usuario);
                if (motivo != null)
                {
                    noManual.Add(motivo);
                    continue;
                }
            }
            // The record's timestamp is passed as both ends of the range, so only its own month
            // and centre are checked.
            if (await CerradoEnRangoAsync(db, c.FechaHora, c.FechaHora, c.CentroTrabajoId))
            { noManual.Add("el mes de la checada está cerrado"); continue; }
            // Only records that passed every check reach here; vigentes is the sum of the returned
            // values.
            vigentes += await AsistenciaDatos.RevisarChecadaAsync(db, c.Id, aceptar,
                Usuario, Limpio(nota, App.Max("Txt250")), ObtenerUsuarioId());
        }
        return (vigentes, noManual);
    }

    /// <summary>Compara lo que el cierre envió a nómina con lo que la nómina conserva hoy.</summary>
    private async Task<object?> FirmarNominaAsync(SqlConnection cn, int cierreId, string nominaCs)
    {
        try
        {
            var envio = await CierresDatos.EnvioAsync<ResultadoEnvio>(cn, cierreId);
            // A missing send row, period id or result text returns null, the same signal as a
            // failure.
            if (envio?.IdPer is not int idPer || string.IsNullOrWhiteSpace(envio.EnvRes))
                return null;
            var mEnv = RxEnviado.Match(envio.EnvRes);
            if (!mEnv.Success) return null;
            // Groups 1 and 2 hold the expected incident and payment counts. A value too large for
            // int throws and is caught below.
            int incEsp = int.Parse(mEnv.Groups[1].Value);
            int pagEsp = int.Parse(mEnv.Groups[2].Value);
            if (incEsp + pagEsp == 0) return null;
            var codigos = CodigosDeResumen(envio.Resumen);
            var conceptosPd = ConceptosDePD(envio.PD);
            using var npd = new SqlConnection(nominaCs);
            await npd.OpenAsync();
            bool? firma = await NominaLecturaDatos.PeriodoAfectadoAsync(npd, idPer);
            // A null signature means payroll has no such period, so it is reported as missing with
            // current counts of zero.
            if (firma == null)
                return new { falta = true, periodoExiste = false, incEsp, pagEsp, incHoy = 0, pagHoy = 0 };
            int incHoy = 0;
            int pagHoy = 0;
            decimal impEsp = ImporteDePD(envio.PD);
            decimal impHoy = 0m;
            // With no matching concept ids, incHoy, pagHoy and impHoy stay zero.
            var ids = codigos.Count == 0
                ? new List<int>()
                : await NominaLecturaDatos.IdsPorCodigosAsync(npd, codigos.ToList());
            if (ids.Count > 0)
            {
                incHoy = await NominaLecturaDatos.IncidenciasEnviadasAsync(npd, idPer, ids, firma.Value);
                if (conceptosPd.Count > 0)
                {
                    var idsPd = await NominaLecturaDatos.IdsPercepcionesAsync(npd, conceptosPd.ToList());
                    if (idsPd.Count > 0)
                        (pagHoy, impHoy) = await NominaLecturaDatos.MovimientosEnviadosAsync(npd, idPer, ids, idsPd, firma.Value);
                }
            }
            // The 0.05 tolerance absorbs rounding. With impEsp 100.00, impHoy 99.96 passes (100.01
            // is not below 100.00), while 99.90 fails (99.95 < 100.00).
            bool faltaImporte = impEsp > 0m && impHoy + 0.05m < impEsp;
            return new
            {
                falta = incHoy < incEsp || pagHoy < pagEsp || faltaImporte,
                periodoExiste = true,
                incEsp,
                pagEsp,
                incHoy,
                pagHoy,
                impEsp,
                impHoy
            };
        }
        catch (Exception ex)
        {
            // Parse errors, connection errors and query errors all return null after a warning.
            _log.LogWarning(ex, "FirmarNomina: cierre {CierreId}; evaluación de la jornada E+1", cierreId);
            return null;
        }
    }

    [HttpPut("checadas/revision-lote")]
    public async Task<IActionResult> RevisarLote([FromBody] RevisarLoteDto d)
    {
        // Ids that are zero or negative are dropped and duplicates removed before the cap, so the
        // cap counts distinct ids.
        var ids = (d?.Ids ?? Array.Empty<long>())
            .Where(x => x > 0).Distinct()
            .Take(App.Max("LoteRevision"))
            .ToArray();
        if (ids.Length == 0)
            return BadRequest(new { mensaje = "No se recibieron checadas para revisar." });
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // d is non-null here, because a null body yields no ids and returns early above.
            var (ok, noManual) = await RevisarChecadasAsync(cn, ids, d!.Aceptar, d.Nota);
            if (ok > 0)
            {
                _log.LogInformation("Revisión de checadas en lote: {Usr} · revisar {Acc} · {N}",
                    Usuario, d.Aceptar ? "aceptar" : "rechazar", ok);
            }
            // Repeated reasons are merged with a count, for example three closed-month skips
            // become "el mes de la checada está cerrado (3)".
            var nm = noManual.GroupBy(x => x).Select(g => g.Key + (g.Count() > 1
                ? $" ({g.Count()})"
                : "")).ToList();
            string resumen = d.Aceptar
                ? $"Se confirmaron {ok} checada(s) en la revisión de asistencia."
                : $"Se rechazaron {ok} checada(s) en la revisión de asistencia.";
            return Ok(new
            {
                ok = true,
                hechas = ok,
                omitidas = noManual.Count,
                mensaje = resumen
                    + (noManual.Count > 0
                        ? string.Concat(" No se revisaron ", noManual.Count.ToString(), ": ",
                            string.Join("; ", nm))
                        : "")
            });
        }
        catch (Exception ex)
        {
            // Any failure, including one partway through the batch, returns a generic 500 message.
            _log.LogError(ex, "Error al revisar checadas en lote");
            return StatusCode(500, new { mensaje = "No se pudo completar la revisión de checadas." });
        }
    }
}
