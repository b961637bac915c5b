/*
 * Two endpoints of a partial controller: a mobile-app POST that files the calling employee's own
 * justification, and a GET that returns computed daily attendance for a date range. The POST
 * checks the type against TiposEmpleado and the pending limit through TopePendientesAsync. It then
 * passes a JustificanteForm to GuardarJustificanteCoreAsync with forzarPendiente set. The GET
 * opens one connection, computes rows with CalcularRangoAsync, filters them by the scope from
 * AlcanceAsync and joins each row with per-employee day context. A database failure in either
 * endpoint maps to 503.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>JSON de la app móvil: el empleado registra un justificante propio, que queda siempre pendiente.</summary>
        [HttpPost("mis-justificantes")]
        public async Task<IActionResult> MisJustificantes(string tipo, DateTime? inicio, DateTime? fin, string? folio, string? motivo, IFormFile? documento)
        {
            // Only callers with a positive _empleadoApp go on, and ExpedienteId is always taken
            // from it, never from the request.
            if (_empleadoApp <= 0) return SoloApp();
            // A null tipo counts as empty, and the check trims and upper-cases it, so stray spaces
            // or casing do not fail it; the untrimmed tipo is still what gets saved.
            if (!TiposEmpleado.Contains((tipo ?? "").Trim().ToUpperInvariant()))
                return BadRequest(new { ok = false, mensaje = "Tipo inválido." });
            // A non-null result from TopePendientesAsync becomes the response and refuses the
            // filing; an exception there returns 503 before anything is saved.
            try { var tope = await TopePendientesAsync(); if (tope != null) return tope; } catch (Exception ex) { _log.Err(ex, "Asistencia.mis-justificantes.tope", _empleadoApp); return StatusCode(503, new { ok = false, mensaje = "Sin conexión a la base de datos." }); }
            return await GuardarJustificanteCoreAsync(new JustificanteForm
            {
                ExpedienteId = _empleadoApp, Tipo = tipo, Inicio = inicio, Fin = fin,
                Folio = folio, Motivo = motivo
            }, documento, forzarPendiente: true);
        }

        /// <summary>JSON de la app móvil: asistencia CALCULADA sobre el alcance del personal. NO escribe (rellenar es el
        /// batch/precálculo). <c>incidencia/minutos/reglaId/reglaClave/reglaNombre/permiteJustificar</c> de cada día salen de
        /// la regla de jornada asignada.</summary>
        [HttpGet("asistencia-dia")]
        public async Task<IActionResult> AsistenciaDia(DateTime? desde, DateTime? hasta)
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                // If the schema is not ready, the caller gets an empty list rather than an error.
                if (!await EsquemaListoAsync(cn, EsquemaAsistencia)) return Ok(Array.Empty<object>());
                DateTime hoy = DateTime.UtcNow.Date;
                // With no arguments the range runs from six days before today to today in UTC,
                // seven days inclusive; supplied dates lose their time part.
                DateTime desdeD = (desde ?? hoy.AddDays(-6)).Date, hastaD = (hasta ?? hoy).Date;
                var alcance = await AlcanceAsync(cn);
                var rs = await CalcularRangoAsync(cn, desdeD, hastaD);
                // A null scope keeps every computed row; otherwise rows of employees outside the
                // scope are dropped after the whole range is computed.
                if (alcance != null) rs = rs.Where(r => alcance.Contains(r.empleado)).ToList();
                var ctx = await ContextoDiaAsync(cn, hoy, DateTime.UtcNow.Date);
                // abierto is null when ctx.hoy has no entry for the employee, and pendiente is
                // true only when ctx.venc holds exactly this row's date.
                return Ok(rs.Select(r => new
                {
                    empleado = r.empleado, trabajadorId = r.trabajadorId, apellidos = r.apellidos,
                    rpeId = r.rpeId, nombre = r.nombre, fecha = r.fecha, dia = r.dia,
                    incidencia = r.incidencia, minutos = r.minutos, observacion = r.obs,
                    reglaId = r.reglaId, reglaClave = r.regla, reglaNombre = r.reglaNombre,
                    permiteJustificar = r.J, permiteHuella = r.H,
                    abierto = ctx.hoy.TryGetValue(r.empleado, out var b) ? b : (bool?)null,
                    pendiente = ctx.venc.TryGetValue(r.empleado, out var v) && v == r.fecha
                }));
            }
            catch (Exception ex) { _log.Err(ex, "Asistencia.asistencia-dia"); return StatusCode(503, new { mensaje = "Sin conexión a la base de datos." }); }
        }
    }
}
