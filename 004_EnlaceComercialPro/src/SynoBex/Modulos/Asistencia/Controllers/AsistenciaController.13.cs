/*
 * Serves two per-employee GET endpoints that share one pattern: open a SQL connection, refuse
 * employees outside the caller's scope, gather data through helper queries, and return an
 * anonymous JSON object, logging any exception and answering 500. The face endpoint combines the
 * stored face record, its photos, the file photo and whether the engine is installed. The vacation
 * endpoint takes the seniority figures from PrestacionesService and adds a count of vacation days
 * already reserved from attendance incidents.
 */
using System.Data;
using System.Security.Claims;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.FileProviders;
using Microsoft.Extensions.Options;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Nomina.Servicios;
using Dapper;
using EnlaceComercialPro.Filters;
using Scriban;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    [HttpGet("rostro/{expedienteId:int}")]
    public async Task<IActionResult> Rostro(int expedienteId)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // The table check comes before the scope check, so a database without the face table
            // answers SinTabla even for out-of-scope employees.
            if (!await TablaRostroAsync(cn)) return SinTabla();
            if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();
            var registro = await RegistroRostroAsync(cn, expedienteId);
            var fotos = await FotosRostroAsync(cn, expedienteId);
            var fotoExpediente = await FotoExpedienteAsync(cn, expedienteId);
            // registrado is derived only from whether a record row came back; photos and
            // fotoExpediente are returned either way.
            return Ok(new
            {
                registrado = registro != null,
                registro,
                fotos,
                fotoExpediente,
                instalado = MotorRostroInstalado()
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33211), expedienteId);
            return StatusCode(500, new { error = nsj.dltz(12893) });
        }
    }

    // Vacaciones del empleado: días según antigüedad (aniversario), saldo y proporcional antes de cumplir.
    [HttpGet("vacaciones/{expedienteId:int}")]
    public async Task<IActionResult> Vacaciones(int expedienteId)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();
            // CalcularAsync computes benefits for every employee for the current year; Item1 is
            // then searched for this one.
            var all = await HttpContext.RequestServices.GetRequiredService<PrestacionesService>()
                .CalcularAsync(DateTime.Today.Year);
            var prestacion = all.Item1.FirstOrDefault(r => r.ExpedienteId == expedienteId);
            // An employee with no benefits row gets a 200 with ok false, not a 404.
            if (prestacion == null) return Ok(new { ok = false, mensaje = nsj.dltz(33212) });
            // The count starts at the last anniversary, then the seniority date, and otherwise one
            // year back from today. The time of day is stripped on the next line.
            var desde = prestacion.UltimoAniversario ?? prestacion.AntiguedadDesde ?? DateTime.Today.AddYears(-1);
            desde = desde.Date;
            int dedDem = 0;
            if (await TablasIncidenciasAsync(cn))
            {
                var ctx = await ContextoDiaAsync(cn, desde, DateTime.Today.AddYears(1));
                var (turnoId, rolId) = await TurnoYRolAsync(cn, expedienteId);
                var turnosV = await TurnosAsync(cn);
                var hasta = DateTime.Today.AddYears(1);
                var turnoDe = TurnoPorDia(expedienteId, turnoId, rolId, turnosV,
                    await PeriodosTurnoAsync(cn, new[] { expedienteId }, desde, hasta),
                    await RolesDescansoAsync(cn, new[] { expedienteId }, desde, hasta));
                // Only this employee's justifications whose Escuela is 0 and whose type code maps
                // to "VAC" are kept.
                var vacs = ctx.Justificantes.Where(j => j.ExpedienteId == expedienteId && j.Escuela == 0 && ctx.TipoCodigo.TryGetValue(j.TipoId, out var c) && c == "VAC").ToList();
                dedDem = vacs.Sum(j =>
                {
                    // The day's shift is used when it exists and is nonzero. Otherwise Escuela is
                    // used, which is always 0 after the filter above.
                    var f = turnoDe.TryGetValue((j.ExpedienteId, j.Fecha), out var t) && t != 0 ? t : j.Escuela;
                    // A day counts only if incidents matter for that shift and date, and is
                    // skipped if a Faltas entry already exists. For example, three matching days
                    // with one in Faltas give 2.
                    if (!ctx.ImportanIncidencias.Contains((f, j.Fecha))) return 0;
                    return ctx.Faltas.ContainsKey((j.ExpedienteId, j.Fecha)) ? 0 : 1;
                });
                // Decisions for this employee that EsEnCurso accepts are subtracted, and the
                // result is clamped at zero.
                dedDem -= ctx.Decisiones.Count(d => d.Key.ExpedienteId == expedienteId && HandshakeSvc.EsEnCurso(d.Value));
                if (dedDem < 0) dedDem = 0;
            }

            return Ok(new
            {
                ok = true,
                saldoRecibos = prestacion.SaldoVac,            // disponible hoy
                diasDelAnio = prestacion.DiasVacAnioCumplido,
                tomadosRecibos = prestacion.DiasVacTomados,
                aprobadasAsistencia = dedDem,               // ya reservadas/solicitadas, aún no cumplidas
                aniversario = prestacion.UltimoAniversario?.ToString("yyyy-MM-dd"),
                proximo = prestacion.ProximoAniversario?.ToString("yyyy-MM-dd"),
                proporcional = prestacion.DiasVacProporcional,
                aniosCumplidos = prestacion.AniosCumplidos
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33213), expedienteId);
            return StatusCode(500, new { error = nsj.dltz(12893) });
        }
    }
}
