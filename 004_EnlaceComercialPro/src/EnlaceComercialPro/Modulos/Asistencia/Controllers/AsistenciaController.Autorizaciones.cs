/*
 * Handles two supervisor actions on attendance records: resolving an absence justification request
 * through the POST resolver endpoint, and authorizing or rejecting one day's overtime. Each action
 * returns a status code and message pair, and the endpoint turns that pair into an HTTP response.
 * Both actions check for a missing record, a work centre the caller may not use, and dates inside
 * a closed period, and they write nothing when any of these applies.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// Recomputes the day's overtime from the effective shift and clock punches instead of taking
    /// the caller's figure, then stores the full extra minutes alongside the approved amount.
    /// </summary>
    private async Task<(int Code, string Msg)> AutorizarHoraExtraAsync(SqlConnection db, int expedienteId, DateTime f, bool autorizar, int? minutos, string? nota)
    {
        var (empleadoId, turnoId, centroId) = await AsistenciaData.ExpedienteAsistenciaAsync(db, expedienteId);
        if (empleadoId == 0) return (404, "Expediente no encontrado");
        var cx = await ContextoDiaAsync(db, f, f);
        if (!cx.CentroPermitido(centroId)) return (403, "Centro de trabajo no permitido");
        if (await CerradoEnRangoAsync(db, f, f, centroId))
            return (409, PeriodoCerradoMsg);
        var dto = new HoraExtraDto { ExpedienteId = expedienteId, Fecha = f, Autorizar = autorizar, Minutos = minutos, Nota = nota };
        // The shift is resolved in steps: first the one in force for the employee on that date
        // from the period assignments, then its definition for the centre, and finally the
        // employee's exceptions for that day.
        var periodos = await AsistenciaData.TurnosPorPeriodoAsync(db, new[] { empleadoId }, f, f, false);
        var turnoVigente = AsistenciaData.TurnoVigente(periodos, empleadoId, f, turnoId);
        var turnoBase = await AsistenciaData.TurnoAsync(db, turnoVigente, centroId, f, null);
        var turno = await AsistenciaData.TurnoConExcepcionesAsync(db, turnoBase, empleadoId, f, f);
        var (desde, hasta) = VentanaChecadas(f, turno);
        var checadas = await AsistenciaData.ChecadasAsync(db, empleadoId, desde, hasta);
        var ahora = await AsistenciaData.AhoraCentroAsync(db, centroId);
        var dia = CalcularDia(f, turno, checadas, ahora, null, cx.Festivos.GetValueOrDefault(f), cx.HeMinimo, cx.HeBloque);
        if (dia.ExtraMin <= 0) return (409, "No hay tiempo extra en la fecha");
        // Requested minutes are capped at the computed overtime, floored at zero, then rounded
        // down to whole blocks. For example, 95 extra minutes with no request and a 30-minute
        // block gives 95 / 30 = 3, so 90 minutes are approved and shown as 1:30 h. A request of 20
        // rounds to 0 and is refused.
        var aprobados = dto.Autorizar
            ? Math.Min(dia.ExtraMin, Math.Max(0, dto.Minutos ?? dia.ExtraMin)) / cx.HeBloque * cx.HeBloque
            : 0;
        if (dto.Autorizar && aprobados <= 0)
            return (409, $"Los minutos a autorizar deben cubrir al menos un bloque de {cx.HeBloque} min");
        await AsistenciaData.GuardarHoraExtraAsync(db, empleadoId, f, dia.ExtraMin, aprobados,
            dto.Autorizar ? "autorizado" : "rechazado", Limpio(dto.Nota, 500), Usuario);
        return (200, dto.Autorizar
            ? $"Horas extra autorizadas: {aprobados / 60}:{aprobados % 60:00} h"
            : "Horas extra rechazadas");
    }

    [HttpPost("{id:int}/resolver")]
    public async Task<IActionResult> Resolver(int id, [FromBody] ResolverDto? d)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablasIncidenciasAsync(db)) return SinTabla();
            var (code, msg) = await ResolverJustificanteAsync(db, id, d?.Aprobar ?? false, d?.Nota);
            // Codes other than 200, 403 and 404, including the 409 results, are answered as 400
            // Bad Request.
            return code switch
            {
                200 => Ok(new { ok = true, mensaje = msg }),
                404 => NotFound(new { mensaje = msg }),
                403 => StatusCode(403, new { mensaje = msg }),
                _ => BadRequest(new { mensaje = msg })
            };
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia resolver falló id={Id}", id);
            return StatusCode(500, new { mensaje = "No se pudo resolver el justificante" });
        }
    }


    private async Task<(int Code, string Msg)> ResolverJustificanteAsync(System.Data.IDbConnection db, int id, bool aprobar, string? nota)
    {
        var r = await AsistenciaData.ResolverJustificanteAsync(db, id);
        if (r is null) return (404, "Solicitud no encontrada");
        // Only an already approved request is blocked. Pending or rejected ones can be resolved
        // again in either direction.
        if (r.Estado == "aprobado") return (409, "No se puede rechazar una solicitud aprobada");
        if (await CerradoEnRangoAsync(db, r.FechaInicio, r.FechaFin, r.CentroTrabajoId))
            return (409, PeriodoCerradoMsg);
        var cx = await ContextoDiaAsync(db, r.FechaInicio, r.FechaInicio);
        if (!cx.CentroPermitido(r.CentroTrabajoId)) return (403, "No tiene permitido este centro de trabajo");
        await AsistenciaData.ResolverJustificanteUpdateAsync(db, id, aprobar, Usuario, Limpio(nota, 500));
        return (200, aprobar ? "Aprobado" : "Rechazado");
    }

}
