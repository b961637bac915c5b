/*
 * Serves three attendance operations from a partial controller: a printable closing-week report,
 * an access gate for the module, and an employee's suggested shift for a date. The report first
 * resolves the closing period or a week start. It then gets per-employee rows from
 * CalcularCierreAsync and builds one HTML sheet per employee. An optional IHtmlToPdf service
 * renders that HTML, and the HTML itself is returned when no PDF comes back. Each action opens its
 * own connection from Db() and turns unexpected exceptions into a 500 with a generic message.
 */
using Google.Apis.Calendar.v3.Data;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System.Collections.Concurrent;
using System.Net;
using System.Text;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using static EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // GET /api/rrhh/asistencia/cierre-pdf?fecha=yyyy-MM-dd[&tipo=1][&centro=6]
    // PDF imprimible de la semana de cierre: una hoja por empleado con sus checadas por día,
    // horas, horas extra e incidencias, y el resumen de faltas y retardos.
    // Sin periodo de cierre se toma la semana de la fecha indicada (o la de hace una semana).
    // centro > 0 limita el cálculo a ese centro. Si no hay generador de PDF se devuelve el HTML.
    [HttpGet("cierre-pdf")]
    public async Task<IActionResult> CierrePdf([FromQuery] DateTime? fecha, [FromQuery] int? tipo, [FromQuery] int? centro)
    {
        // Database and issuer values all pass through Enc, so characters such as < and & in names
        // show as text instead of markup, and null becomes an empty cell.
        static string Enc(string? s) => WebUtility.HtmlEncode(s ?? "");

        try
        {
            var (periodo, _) = await PeriodoCierreAsync(fecha, tipo);
            // With no closing period, the week start comes from the given date, or, without one,
            // from the date seven days before now.
            var ini = periodo?.Ini ?? InicioSemana(fecha ?? DateTime.Now.AddDays(-7));

            using var cn = Db();
            await cn.OpenAsync();
            // The incidence tables are checked before any calculation, and their absence is
            // answered with the SinTabla result.
            if (!await TablasIncidenciasAsync(cn)) return SinTabla();

            // A centro of zero, a negative centro or a missing centro becomes null, so no center
            // filter is passed.
            var semana = await CalcularCierreAsync(cn, periodo, ini, centro > 0 ? centro : null);

            var emisorSvc = HttpContext.RequestServices.GetService<IEmisorFiscalService>();
            var empresa = "";
            // The company name is only a heading: if the service is not registered or throws, the
            // heading stays empty and the report still renders.
            try
            {
                if (emisorSvc != null)
                    empresa = (await emisorSvc.ObtenerAsync())?.Nombre ?? "";
            }
            catch
            {
            }

            var html = new StringBuilder("<!DOCTYPE html><html><head><meta charset=\"utf-8\">")
                .Append("<style>@page{size:letter;margin:10mm}body{font-family:Arial,sans-serif;font-size:11px}")
                .Append("table{width:100%;border-collapse:collapse}th,td{border:1px solid #999;padding:3px;text-align:center}.hoja{page-break-after:always}</style>")
                .Append("</head><body>");
            // Labels are matched by position with ini.AddDays(i) in the day loop below.
            var dias = new[] { "Lun", "Mar", "Mié", "Jue", "Vie", "Sáb", "Dom" };

            foreach (var fila in semana.Filas)
            {
                // Each employee is a div of class hoja, whose page-break-after rule prints every
                // employee on a separate page.
                html.Append("<div class=\"hoja\"><h2>").Append(Enc(empresa)).Append("</h2>")
                    .Append("<h3>").Append(Enc(fila.Nombre)).Append(' ')
                    .Append(fila.Codigo != null ? string.Concat("#", Enc(fila.Codigo)) : "")
                    .Append("</h3><p>").Append(Enc(fila.Puesto)).Append("</p>")
                    .Append("<p>Centro: ").Append(Enc(fila.Centro))
                    .Append(" · Turno: ").Append(Enc(fila.Turno ?? "Sin turno"))
                    .Append(" · Semana: ").Append(ini.ToString("dd/MM/yyyy"))
                    .Append(" al ").Append(ini.AddDays(6).ToString("dd/MM/yyyy"))
                    .Append(semana.Periodo.HasValue ? string.Concat(" · Periodo ", semana.Periodo.ToString(), "") : "")
                    .Append("</p>")
                    .Append("<table><thead><tr><th>Día</th><th>Entrada</th><th>Comida</th><th>Regreso</th><th>Salida</th><th>Horas</th><th>H. extra</th><th>Incidencia</th></tr></thead><tbody>");

                // Expects fila.Dias to hold at least seven entries, where entry i is the day ini
                // plus i.
                for (var i = 0; i < 7; i++)
                {
                    var dia = fila.Dias[i];
                    // Overtime minutes show as h:mm, so a HeMin of 135 prints as 2:15, and zero
                    // leaves the cell blank. The incidence cell stays blank for days whose Clase
                    // is ok or descanso, compared ignoring case.
                    html.Append("<tr><td>").Append(dias[i]).Append(' ').Append(ini.AddDays(i).ToString("dd/MM"))
                        .Append("</td><td>").Append(Enc(dia.Entrada))
                        .Append("</td><td>").Append(Enc(dia.Comida))
                        .Append("</td><td>").Append(Enc(dia.Regreso))
                        .Append("</td><td>").Append(Enc(dia.Salida))
                        .Append("</td><td>").Append(dia.Horas?.ToString("0.00") ?? "")
                        .Append("</td><td>").Append(dia.HeMin > 0 ? $"{dia.HeMin / 60}:{dia.HeMin % 60:00}" : "")
                        .Append("</td><td>")
                        .Append(Enc(string.Equals(dia.Clase, "ok", StringComparison.CurrentCultureIgnoreCase)
                                    || string.Equals(dia.Clase, "descanso", StringComparison.CurrentCultureIgnoreCase)
                            ? "" : dia.Texto))
                        .Append("</td></tr>");
                }

                // The weekly overtime is He2Min plus He3Min and is always printed, so 90 plus 45
                // shows as 2:15 and zero shows as 0:00.
                var heMin = fila.He2Min + fila.He3Min;
                html.Append("</tbody></table><p>Faltas: ").Append(fila.Faltas)
                    .Append(" · Retardos: ").Append(fila.Retardos)
                    .Append(fila.RetardoMin > 0 ? $" ({fila.RetardoMin} min)" : "")
                    .Append(" · Horas extra: ")
                    .Append($"{heMin / 60}:{heMin % 60:00}")
                    .Append("</p>")
                    .Append("<p style=\"margin-top:40px\">_______________________________<br>Firma del empleado</p>")
                    .Append("</div>");
            }

            // When the calculation yields no rows, a single note replaces the employee sheets.
            if (semana.Filas.Count == 0)
                html.Append("<p>Sin empleados para el periodo.</p>");
            html.Append("</body></html>");
            var contenido = html.ToString();

            var pdfSvc = HttpContext.RequestServices.GetService<IHtmlToPdf>();
            byte[]? pdf = null;
            // A rendering failure is only logged as a warning; pdf stays null and the response
            // falls back to HTML.
            try
            {
                if (pdfSvc != null)
                    pdf = await pdfSvc.RenderAsync(contenido, new PdfOpciones
                    {
                        Etiqueta = "asistencia-cierre",
                        MargenTop = "10mm",
                        MargenBottom = "10mm",
                        MargenLeft = "10mm",
                        MargenRight = "10mm"
                    });
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "No se pudo generar el PDF del cierre de asistencia.");
            }

            // The download name carries the week start formatted as yyyyMMdd.
            if (pdf != null)
                return File(pdf, "application/pdf", $"asistencia-cierre-{ini:yyyyMMdd}.pdf");
            // Reached when no renderer is registered or rendering failed; the @page rules keep the
            // HTML printable on letter paper.
            return Content(contenido, "text/html; charset=utf-8");
        }
        catch (Exception ex)
        {
            // Any other failure is logged, and the response body carries no exception details.
            _log.LogError(ex, "Error al generar el cierre de asistencia en PDF.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error interno." });
        }
    }

    // El módulo Asistencia requiere nómina de personal cuando el usuario supervisa 8 o más personas.
    // Devuelve null si el acceso procede.
    private async Task<IActionResult?> ValidarAccesoAsync()
    {
        using var cn = Db();
        await cn.OpenAsync();
        // Missing tables short-circuit to SinTabla before any employees are counted.
        if (!await TablaAsync(cn) || !await TablasIncidenciasAsync(cn)) return SinTabla();
        // Only the count matters: seven listed employees pass and eight or more are refused with
        // 403. The list is capped at 2000 rows.
        var lista = await EmpleadosEncargado.ListarAsync(cn, Usuario, 2000);
        if (lista.Count >= 8)
            return StatusCode(StatusCodes.Status403Forbidden,
                new { ok = false, mensaje = $"Tu usuario supervisa {8} o más personas: el módulo Asistencia requiere nómina de personal para resultados confiables." });
        return null;
    }

    // GET /api/rrhh/asistencia/empleado/{id}/turno-sugerido?fecha=yyyy-MM-dd
    // Turno sugerido del empleado para la fecha (default: hoy) con sus horarios en HH:mm.
    [HttpGet("empleado/{id:int}/turno-sugerido")]
    public async Task<IActionResult> TurnoSugerido(int id, [FromQuery] DateTime? fecha)
    {
        // Only the date part is kept, and it defaults to today by the server clock.
        var dia = (fecha ?? DateTime.Now).Date;
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // Scope is checked before the lookup, so an employee outside the user's reach gets 403
            // whether or not they exist.
            if (await FueraDeAlcanceAsync(cn, id)) return Forbid();

            var empleado = await EmpleadoParaTurnoAsync(cn, id);
            // An Item1 of zero from the lookup means no employee was found.
            if (empleado.Item1 == 0) return NotFound(new { mensaje = "Empleado no encontrado." });

            // The single employee is wrapped in an array so the batch method can be reused. An id
            // missing from the result means no shift applies, and that is reported as a successful
            // reply with conTurno false, not as 404.
            var sugeridos = await TurnosSugeridosAsync(cn, new[] { empleado }, dia);
            if (!sugeridos.TryGetValue(id, out var sugerido))
                return Ok(new { ok = true, conTurno = false });

            // Minute values are turned into HH:mm by HoraDeMinutos. Comida and regreso are null
            // when the suggestion has no meal times.
            return Ok(new
            {
                ok = true,
                conTurno = true,
                nombre = sugerido.Turno.Nombre,
                labora = sugerido.Labora,
                entrada = HoraDeMinutos(sugerido.Entrada),
                salida = HoraDeMinutos(sugerido.Salida),
                comida = sugerido.Comida is int comida ? HoraDeMinutos(comida) : null,
                regreso = sugerido.Regreso is int regreso ? HoraDeMinutos(regreso) : null,
                comidaMin = sugerido.Turno.ComidaMin,
                cruzaMedianoche = sugerido.Turno.CruzaMedianoche
            });
        }
        catch (Exception ex)
        {
            // The log entry records the employee id and the requested date, so a failed lookup can
            // be traced.
            _log.LogError(ex, "Error al obtener el turno sugerido del empleado {Id} para {Fecha}", id, dia);
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error interno." });
        }
    }
}
