/*
 * Returns the daily attendance records for a date range as JSON, reading everything over a single
 * SQL connection. The action first checks that the incident tables exist, then loads the caller's
 * scope, a day context, the day rows filtered by status and each employee's shift history. The
 * filters for scope and work center are applied in memory, and each row becomes an anonymous
 * object with clock times, formatted and decimal hours, incident and vacation data, rest-day and
 * holiday flags and the shift in effect that day. Any exception is logged and the caller gets a
 * 500 with a generic message.
 */
using System.Security.Cryptography;
using System.Linq;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Nomina;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>Asistencia: jornadas del mes, capturas y días bloqueados.</summary>
public partial class AsistenciaController : ControllerBase
{
    [HttpGet("jornadas")]
    public async Task<IActionResult> Jornadas(
        [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta,
        [FromQuery] int? centro, [FromQuery] string? estado)
    {
        // Missing bounds default to 30 days before and 7 days after the current UTC date, and
        // `.Date` drops the time of day so both bounds are whole days.
        DateTime d0 = (desde ?? DateTime.UtcNow.Date.AddDays(-30)).Date;
        DateTime d1 = (hasta ?? DateTime.UtcNow.Date.AddDays(7)).Date;
        // The `using var` keeps the connection open until the method returns, after the response
        // object has already been built.
        using var cn = Db();
        try
        {
            await cn.OpenAsync();

            // Si esas tablas aún no existen, informarlo en vez de fallar:
            if (!await TablasIncidenciasAsync(cn))
                return SinTabla();

            // A null scope means no restriction, because the filter below lets every row through
            // when `alcance` is null.
            HashSet<int>? alcance = await AlcanceAsync(cn);
            // El desacanso calcula contra el día anterior y el siguiente: leer
            // con ese margen para que la 6ª/7ª del mes sea visible.
            Ctx ctx = await ContextoDiaAsync(cn, d0.AddDays(-1), d1.AddDays(1));
            // The status is normalized before the query: null becomes empty, then it is trimmed
            // and upper-cased with invariant culture, so " activo " becomes "ACTIVO".
            string est = (estado ?? "").Trim().ToUpperInvariant();
            var rows = await NomConfigService.LeerJornadasMesAsync(cn, d0, d1, est);

            // Lecturas de apoyo, una sola vez: turnos base por empleado, roles y
            // turnos fila a fila. Sin ellas, cada día consultaba 2-3 veces.
            var turnos = await LeerTurnosBaseAsync(cn);
            var roles = await NomRolDescansoService.LeerIndicePorEmpleadoAsync(
                cn, rows.Select(x => GetI(x, "EmpresaEmpleadoId")!.Value));
            // The history is read over the same window widened by one day that the context uses,
            // so boundary dates can still resolve their shift.
            var hist = await NomTurnoEmpleadoService.LeerIndicePorEmpleadoAsync(
                cn, rows.Select(x => GetI(x, "EmpresaEmpleadoId")!.Value),
                d0.AddDays(-1), d1.AddDays(1));
            // A row passes only if it is in scope and matches `centro`; when `centro` is given,
            // rows with a null work center never match. A null EmpresaEmpleadoId or Fecha throws
            // inside the projection and ends in the 500 path. For `esDesacanso`, an entry in
            // `ctx.Cal` for the pair (employee, date) wins when its value is `Desacanso`; only
            // pairs that are missing fall back to `EsDesacanso`.
            var items = rows
                .Where(x => (alcance == null || alcance.Contains(GetI(x, "EmpresaEmpleadoId")!.Value))
                         && (centro == null || GetI(x, "CentroTrabajoId") == centro))
                .Select(x => new
                {
                    empresaEmpleadoId = GetI(x, "EmpresaEmpleadoId"),
                    employeeId = GetI(x, "EmployeeId"),
                    codigo = GetS(x, "CodigoEmpleado"),
                    nombre = GetS(x, "NombreEmpleado"),
                    centroTrabajoId = GetI(x, "CentroTrabajoId"),
                    centroNombre = GetS(x, "CentroTrabajoNombre"),
                    estadoVisual = GetS(x, "EstadoVisual"),
                    estadoCalculo = GetS(x, "EstadoCalculo"),
                    sucursal = GetS(x, "Sucursal"),
                    entradaHora = GetDt(x, "EntradaHora"),
                    salidaHora = GetDt(x, "SalidaHora"),
                    trabajadasFormato = FormatearHHmm(GetD(x, "HorasTrabajadas")),
                    tardeFormato = FormatearHHmm(GetD(x, "Retardo")),
                    extraFormato = FormatearHHmm(GetD(x, "Extra")),
                    // HorasTrabajadas/Retardo/Extra vienen calculadas en SQL
                    // (fn_CalcularAsistencia): el turno cruza medianoche y las
                    // tolerancias de entrada/salida usan el turno real del día.
                    // Recalcular en C# con Entrada..Salida mostraba horas
                    // incorrectas en los turnos nocturnos.
                    horasTrabajadasDec = GetD(x, "HorasTrabajadas"),
                    minRetardoDec      = GetD(x, "Retardo"),
                    minExtraDec        = GetD(x, "Extra"),
                    tipoIncidencia = GetS(x, "TipoIncidencia"),
                    claveVac = GetS(x, "ClaveVacacion"),
                    // El desacanso ya viene calculado en SQL (avanza la semana
                    // a domingo respetando el rol y los feriados); fuera de
                    // vista se calcula con la política genérica.
                    esDesacanso = ctx.Cal.ContainsKey((GetI(x, "EmpresaEmpleadoId")!.Value, ((DateTime)GetDt(x, "Fecha")!).Date))
                        ? ((NomConfigService.AsistenciaDiaCtx.Desc)ctx.Cal[(GetI(x, "EmpresaEmpleadoId")!.Value, ((DateTime)GetDt(x, "Fecha")!).Date)] == NomConfigService.AsistenciaDiaCtx.Desc.Desacanso)
                        : EsDesacanso((GetI(x, "EmpresaEmpleadoId")!.Value, ((DateTime)GetDt(x, "Fecha")!).Date), ctx),
                    // El feriado también cae en fin de semana (el PPP no depende
                    // del día).
                    esFeriado = ctx.Fer.Contains(((DateTime)GetDt(x, "Fecha")!).Date),
                    fecha = ((DateTime)GetDt(x, "Fecha")!).ToString("yyyy-MM-dd"),
                    diaSemana = ((DateTime)GetDt(x, "Fecha")!).DayOfWeek.ToString(),
                    tipoJornada = ((Func<int?>)(() =>
                    {
                        // `tj` stays null when the employee has no shift history, so `tipoJornada`
                        // is null for that row.
                        hist.TryGetValue(GetI(x, "EmpresaEmpleadoId")!.Value, out var tj);
                        var turnoDia = tj == null ? null
                            : NomTurnoEmpleadoService.ResolverTurnoDeFecha(tj, (DateTime)GetDt(x, "Fecha")!);
                        // A missing shift and a JornadaId of zero or less both produce null; for
                        // example, JornadaId 0 gives null and 3 gives 3.
                        return turnoDia?.JornadaId > 0 ? turnoDia.JornadaId : (int?)null;
                    }))(),
                    turnoId = GetI(x, "EmpresaEmpleadoId") is int ue2 && hist.TryGetValue(ue2, out var tj2)
                        ? NomTurnoEmpleadoService.ResolverTurnoDeFecha(tj2, (DateTime)GetDt(x, "Fecha")!)?.Id : null
                })
                .ToList();
            // If no rows pass the filters, the response is an empty JSON array and not an error.
            return Ok(items);
        }
        catch (Exception ex)
        {
            // The full exception goes only to the log; the client sees just the fixed message.
            _log.LogError(ex, "Error al consultar jornadas del mes");
            return StatusCode(500, new { mensaje = "Error al consultar asistencia." });
        }
    }
} // clase AsistenciaController
