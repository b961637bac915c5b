/*
 * Serves two attendance endpoints. Exportar validates a date range of at most 31 days and opens a
 * connection. It then loads per-employee summary rows and pending items, and either writes a
 * two-sheet Excel workbook or returns the rows as JSON. RegistrarHorasExtra validates an overtime
 * request and turns the numeric status from ResolverHorasExtraAsync into an HTTP result. Each
 * request opens its own connection, and any exception is logged and answered with a 502 and a
 * generic message.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MiniExcelLibs;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // ---- Exportar resumen de asistencias: hoja por empleado (con una columna por incidencia) y hoja por centro ----

    /// <summary>
    /// GET /api/rrhh/asistencia/exportar?desde&hasta[&centro][&formato]: con <c>formato</c> igual a "json" descarga el
    /// resumen como libro Excel; en otro caso lo devuelve en JSON junto con los pendientes y el catálogo de incidencias.
    /// Validaciones: fechas requeridas → 400; fin &lt; inicio → 400; rango de 31 días o más → 400.
    /// </summary>
    [HttpGet("exportar")]
    public async Task<IActionResult> Exportar([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta,
        [FromQuery] int? centro, [FromQuery(Name = "formato")] string? formato)
    {
        // Both dates are required, so a missing value stops the request before any database work.
        if (desde == null || hasta == null)
            return BadRequest(new { mensaje = "Los campos de fecha son obligatorias" });
        // Time parts are dropped so that the comparisons and the file name use whole days.
        DateTime inicio = desde.Value.Date, fin = hasta.Value.Date;
        if (fin < inicio)
            return BadRequest(new { mensaje = "La fecha inicial debe ser menor o igual a fecha final" });
        // The end day is not counted in the difference. So 1 to 31 January gives 30 and passes,
        // while 1 January to 1 February gives 31 and is rejected, which allows at most 31 calendar
        // days.
        if ((fin - inicio).TotalDays >= 31)
            return BadRequest(new { mensaje = "El rango de fecha no debe exceder de 31 dias" });

        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();

            // A centro of zero or below is passed as null, the same as leaving it out.
            var (filas, pendientes) =
                await ResumenAsync(cn, inicio, fin, centro is > 0 ? centro.Value : null);
            // These are the sorted incidence keys found across all rows, so every employee row
            // gets the same extra columns in the same order.
            var claves = filas.SelectMany(f => f.Incidencias.Keys).Distinct().OrderBy(k => k).ToList();

            // Only a formato of "json", in any letter case, produces the workbook; any other
            // value, or none, returns JSON.
            if (string.Equals(formato, "json", StringComparison.OrdinalIgnoreCase))
            {
                var porEmpleado = filas.Select(f =>
                {
                    var r = new Dictionary<string, object?>
                    {
                        ["PERIODO INICIAL"] = f.PeriodoInicial,
                        ["PERIODO FINAL"] = f.PeriodoFinal,
                        ["CENTRO"] = f.Centro,
                        ["NOMINA"] = f.Nomina,
                        ["CAT NOM"] = f.CatNom,
                        ["ASISTENCIAS"] = f.Asistencias,
                        ["FALTAS"] = f.Faltas,
                        ["RETARDOS"] = f.Retardos,
                        ["< 9"] = Hm(f.He2Min),
                        [">= 9"] = Hm(f.He3Min),
                        ["FALTAS OTROS"] = f.FaltasOtros,
                        ["HORAS LABORADAS"] = f.HorasLabor,
                        ["HORAS PAGAR"] = f.HorasPagar,
                    };
                    // A row that lacks a key still gets that column, holding the default value,
                    // which keeps the columns aligned across rows.
                    foreach (var k in claves) r[k] = f.Incidencias.GetValueOrDefault(k);
                    return r;
                }).ToList();

                // Rows with no centre are grouped under "Sin centro". % FALTAS is faltas divided
                // by asistencias plus faltas, rounded to one decimal, so 18 and 2 give 10.0. A
                // group where both sums are zero gets 0 instead of dividing by zero.
                var porCentro = filas.GroupBy(f => f.Centro ?? "Sin centro").Select(g => new Dictionary<string, object?>
                {
                    ["CENTRO"] = g.Key,
                    ["EMPLEADOS"] = g.Count(),
                    ["ASISTENCIAS"] = g.Sum(x => x.Asistencias),
                    ["FALTAS"] = g.Sum(x => x.Faltas),
                    ["RETARDOS"] = g.Sum(x => x.Retardos),
                    ["< 9"] = Hm(g.Sum(x => x.He2Min)),
                    [">= 9"] = Hm(g.Sum(x => x.He3Min)),
                    ["% FALTAS"] = g.Sum(x => x.Asistencias + x.Faltas) == 0
                        ? 0d
                        : Math.Round(100d * g.Sum(x => x.Faltas) / g.Sum(x => x.Asistencias + x.Faltas), 1),
                }).ToList();

                // Each key of this dictionary becomes one sheet name in the MiniExcel output.
                var hoja = new Dictionary<string, object?>();
                // When there are no rows, a single placeholder row is written so that the sheet is
                // not empty.
                hoja["EMPLEADOS"] = porEmpleado.Count > 0
                    ? porEmpleado
                    : new List<Dictionary<string, object?>>
                    {
                        new() { ["EMPLEADOS"] = "Sin horario (periodo no actualizado)" },
                    };
                hoja["INCIDENCIAS"] = porCentro.Count > 0
                    ? porCentro
                    : new List<Dictionary<string, object?>> { new() { ["CENTRO"] = "Sin incidencias" } };

                // The stream is not disposed here, because the FileStreamResult returned below
                // disposes it after the response is written.
                var ms = new MemoryStream();
                MiniExcel.SaveAs(ms, hoja);
                // Rewinds the stream after writing; otherwise the response would start reading at
                // the end and send nothing.
                ms.Position = 0;
                return File(ms,
                    "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", $"Resumen asistencias {inicio:yyyy-MM-dd} a {fin:yyyy-MM-dd}.xlsx");
            }

            // Each entry in incidencias pairs a key with its name from TiposJustificante, and uses
            // the key itself when no name is found.
            return Ok(new
            {
                desde = inicio.ToString("yyyy-MM-dd"),
                hasta = fin.ToString("yyyy-MM-dd"),
                filas,
                pendientes,
                incidencias = claves.Select(k => new
                {
                    clave = k,
                    nombre = AsistenciaCalculo.TiposJustificante
                        .GetValueOrDefault(k, k),
                }),
            });
        }
        catch (Exception ex)
        {
            // inicio and fin are declared before the try block, so the log records the requested
            // range.
            _log.LogError(ex, "Asistencias: exportación falló ({Inicio}-{Fin})", inicio, fin);
            // Every failure, including query errors, gets the same 502 answer.
            return StatusCode(502, new { mensaje = "Error de conexión" });
        }
    }

    // ---- Horas extra ---------------------------------------------------------------------------------------------

    /// <summary>
    /// POST /api/rrhh/asistencia/horas-extra: registra los minutos de tiempo extra de un expediente en una fecha,
    /// autorizados o pendientes según <c>Autorizar</c>.
    /// </summary>
    [HttpPost("horas-extra")]
    public async Task<IActionResult> RegistrarHorasExtra([FromBody] HoraExtraDto? d)
    {
        // Rejects a missing body, a non-positive ExpedienteId or a missing Fecha; Minutos and Nota
        // are not checked here.
        if (d == null || d.ExpedienteId <= 0 || d.Fecha == null)
            return BadRequest(new { mensaje = "Parámetros inválidos" });
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            if (!await TablasIncidenciasAsync(cn)) return SinTabla();
            // Only the date part of Fecha is passed on.
            var (r, msg) = await AutorizarHoraExtraAsync(cn, d.ExpedienteId, d.Fecha.Value.Date,
                d.Autorizar, d.Minutos, d.Nota);
            // Status codes 200, 409 and 404 from the resolver are passed through, and any other
            // code becomes a 400 carrying the resolver's message.
            return r switch
            {
                200 => Ok(new { ok = true, mensaje = msg }),
                409 => StatusCode(409, new { mensaje = msg }),
                404 => NotFound(new { mensaje = msg }),
                _ => BadRequest(new { mensaje = msg }),
            };
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencias: alta de horas extra falló");
            return StatusCode(502, new { mensaje = "Error de conexión" });
        }
    }
}
