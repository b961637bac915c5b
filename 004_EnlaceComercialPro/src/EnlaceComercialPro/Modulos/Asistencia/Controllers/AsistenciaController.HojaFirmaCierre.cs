/*
 * Builds a signable weekly attendance sheet, and closes or reopens a pay period. The sheet request
 * opens one connection and checks the incident tables. It then loads the period's week and
 * resolves a signer per work center through a second identity connection. From that it renders
 * HTML grouped by center and paged at a fixed row count. The HTML goes to an optional PDF
 * converter from the request services, and when none is registered or it throws, the same HTML is
 * returned. Close and reopen pass the period id to helpers and answer a zero result with an error.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System.Data;
using System.Net;
using System.Text;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// API de asistencia (chequeadas) para nómina.
///
/// Lecturas:
///   * <see cref="GetCierreFirmaPdf"/>      GET {id}/cierre-firma/pdf → hoja semanal para firma (PDF, o HTML si no hay conversor).
///
/// Escrituras:
///   * <see cref="PostCerrar"/>             POST {id}/cerrar → cierra el periodo.
///   * <see cref="PostReabrir"/>            POST {id}/reabrir → reabre el periodo con un motivo.
///
/// Día-solo a nivel <see cref="Celda"/>: en la hoja se imprimen solo <c>Entrada</c> y <c>Salida</c>.
/// </summary>
public partial class AsistenciaController : ControllerBase
{
    [HttpGet("{id:int}/cierre-firma/pdf")]
    public async Task<IActionResult> GetCierreFirmaPdf(int id, [FromQuery] bool verificar = false)
    {
        // Rows per printed sheet; each center is paged independently by this count.
        const int filasPorHoja = 12;
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // Without the incident tables nothing can be read, so the request stops with the
            // shared missing-table response.
            if (!await TablasIncidenciasAsync(cn))
                return SinTabla();

            // The helper yields either the period and its week or a ready response, which is
            // returned as is.
            var (cierre, semana, error) = await CierreParaFirmaAsync(cn, id);
            if (error != null)
                return error;
            // A check-only call returns early, before any signer lookup or rendering.
            if (verificar)
                return Ok(new { ok = true, hojas = semana.Filas.Count });

            var empresa = _personal.Nombre;
            // Maps a center key to its signer text; lookups ignore case.
            var firmantes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (await ExisteTablaAsync(cn, "", null))
            {
                var pares = await ResponsablesPorCentroAsync(cn);
                var nombres = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // The identity connection is opened only when there are center and user pairs to
                // name.
                if (pares.Count > 0)
                {
                    using var cnIdentidad = DbIdentidad();
                    var usuarios = pares.Select(x => x.Item2).Distinct().ToList();
                    // Blank display names are skipped, so those users keep their raw identifier
                    // below.
                    foreach (var (usuario, nombre) in await NombresUsuariosAsync(cnIdentidad, usuarios))
                    {
                        if (!string.IsNullOrWhiteSpace(nombre))
                            nombres[usuario] = nombre.Trim();
                    }
                }
                foreach (var grupo in pares.GroupBy(x => x.Item1))
                {
                    // Each center's users become display names, falling back to the identifier,
                    // and repeated names are dropped before joining.
                    firmantes[grupo.Key] = string.Join("",
                        grupo.Select(x => nombres.TryGetValue(x.Item2, out var n) ? n : x.Item2).Distinct());
                }
            }

            var inicio = cierre.FechaInicio.Date;
            var dias = new[] { "", "", "", "", "", "", "" };
            var html = new StringBuilder("");
            var hojas = 0;

            // Center names are trimmed and blank ones share one group, so padded variants of a
            // name print on the same sheets; groups are ordered by key.
            foreach (var centro in semana.Filas
                         .GroupBy(x => string.IsNullOrWhiteSpace(x.Centro) ? "" : x.Centro.Trim())
                         .OrderBy(g => g.Key))
            {
                var filas = centro.OrderBy(x => x.Nombre).ToList();
                // Ceiling division: 25 rows give (25 + 11) / 12 = 3 sheets holding 12, 12 and 1
                // rows.
                var hojasCentro = (filas.Count + filasPorHoja - 1) / filasPorHoja;
                for (var hoja = 0; hoja < hojasCentro; hoja++)
                {
                    // Counts sheets across all centers; zero afterwards means the week had no
                    // rows.
                    hojas++;
                    html.Append("").Append(WebUtility.HtmlEncode(empresa))
                        .Append("").Append(WebUtility.HtmlEncode(centro.Key))
                        .Append("").Append(inicio.ToString(""))
                        .Append("").Append(inicio.AddDays(6).ToString(""))
                        .Append(hojasCentro > 1 ? "" + (hoja + 1) + "" + hojasCentro : "")
                        .Append("");

                    // Seven day columns from the period's start date, matching the six-day span
                    // printed in the header.
                    for (var d = 0; d < 7; d++)
                        html.Append("").Append(dias[d]).Append(' ').Append(inicio.AddDays(d).ToString("")).Append("");
                    html.Append("");
                    for (var d = 0; d < 7; d++)
                        html.Append("");
                    html.Append("");

                    // Takes this sheet's slice; for the third sheet of 25 rows it skips 24 and
                    // takes the last one.
                    foreach (var fila in filas.Skip(hoja * filasPorHoja).Take(filasPorHoja))
                    {
                        html.Append("").Append(WebUtility.HtmlEncode(fila.Nombre)).Append("");
                        for (var d = 0; d < 7; d++)
                        {
                            // A row with fewer than seven days leaves the missing cells blank
                            // instead of failing.
                            var celda = d < fila.Dias.Count ? fila.Dias[d] : null;
                            html.Append("").Append(WebUtility.HtmlEncode(celda?.Entrada))
                                .Append("").Append(WebUtility.HtmlEncode(celda?.Salida))
                                .Append("");
                        }
                        html.Append("");
                    }

                    // A center with no resolved signer prints an empty signer line.
                    html.Append("")
                        .Append(WebUtility.HtmlEncode(firmantes.TryGetValue(centro.Key, out var firmante) ? firmante : ""))
                        .Append("");
                }
            }
            // A week without rows still yields a document, with a placeholder instead of an empty
            // body.
            if (hojas == 0)
                html.Append("");
            html.Append("");
            var contenido = html.ToString();

            // The converter is optional; if it is not registered, the code goes straight to the
            // HTML fallback.
            var conversor = HttpContext.RequestServices.GetService<IHtmlToPdf>();
            byte[]? pdf = null;
            try
            {
                if (conversor != null)
                {
                    pdf = await conversor.RenderAsync(contenido, new PdfOpciones
                    {
                        Etiqueta = "",
                        Horizontal = true,
                        MargenTop = "",
                        MargenBottom = "",
                        MargenLeft = "",
                        MargenRight = ""
                    });
                }
            }
            catch (Exception ex)
            {
                // A conversion failure is only logged as a warning, so the caller still receives
                // the HTML.
                _log.LogWarning(ex, "");
            }

            // A landscape PDF is returned only when conversion succeeded; its file name includes
            // the week's start date.
            if (pdf != null)
                return File(pdf, "", "" + inicio.ToString("") + "");
            return Content(contenido, "");
        }
        catch (Exception ex)
        {
            // Any other failure is logged with the period id and answered with a 500.
            _log.LogError(ex, "", id);
            return StatusCode(500, new { mensaje = "" });
        }
    }

    [HttpPost("{id:int}/cerrar")]
    public async Task<IActionResult> PostCerrar(int id)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // A zero result from the close helper is answered as a period that was not found.
            if (await CerrarAsync(cn, id) != 0)
                return Ok(new { ok = true, mensaje = "" });
            return NotFound(new { mensaje = "" });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "", id);
            return StatusCode(500, new { mensaje = "" });
        }
    }

    [HttpPost("{id:int}/reabrir")]
    public async Task<IActionResult> PostReabrir(int id, ReabrirDto d)
    {
        // The reason is run through Limpio with 300 as its second argument; a null result is
        // rejected before any database work.
        var motivo = Limpio(d?.Motivo, 300);
        if (motivo == null)
            return BadRequest(new { mensaje = "" });
        try
        {
            using var cn = Db();
            // The current user and the cleaned reason go with the id; a zero result is answered as
            // a bad request rather than not found.
            if (await ReabrirAsync(cn, id, Usuario, motivo) != 0)
                return Ok(new { ok = true, mensaje = "" });
            return BadRequest(new { mensaje = "" });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "", id);
            return StatusCode(500, new { mensaje = "" });
        }
    }
}
