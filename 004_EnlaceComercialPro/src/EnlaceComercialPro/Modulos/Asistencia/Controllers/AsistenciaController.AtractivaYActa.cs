/*
 * Serves a worker's clock-in export as a downloadable text file and prepares an absence record for
 * a worker over a date range. The download picks the original or filtered content from one
 * resolved record and builds the file name from it. Record preparation checks the dates against
 * the database's current date, checks the worker is within reach and computes the range. It then
 * turns that worker's missed days into a document, returning either an error result or the
 * document with the worker's name.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

#nullable enable

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // Descarga del fichero Atractiva de un trabajador: el contenido original o la versión
    // filtrada para Enlace, según el tipo pedido.
    [HttpGet("trabajadores/{id:int}/atractiva")]
    public async Task<IActionResult> AtractivaTrabajador(int id, [FromQuery] string? tipo = null)
    {
        try
        {
            using var cn = Db();
            var t = await ResolverAtractivaAsync(cn, id);
            // Matching is case-insensitive. A null or any other type gives null and so a 404, as
            // does missing content for a valid type.
            var raw = string.Equals(tipo, "enlace", StringComparison.OrdinalIgnoreCase) ? t.Item2
                : string.Equals(tipo, "original", StringComparison.OrdinalIgnoreCase) ? t.Item1
                : null;
            if (raw == null) return NotFound();
            // Only letters, digits, underscore and hyphen are kept for the file name, so "EXP
            // 12/3" becomes "EXP123". A null value gives an empty part.
            var expediente = Regex.Replace(t.Item4 ?? "", @"[^A-Za-z0-9_-]", "");
            return File(FitFormato.Latin1.GetBytes(raw), "text/plain", $"Atractiva{(string.Equals(tipo, "enlace", StringComparison.OrdinalIgnoreCase) ? "Enlace" : "Original")}_{expediente}_{t.Item3}.937");
        }
        catch (Exception ex)
        {
            // Any failure, including while resolving the record, ends as a bare 500 with no body.
            _log.LogError(ex, "No se pudo descargar el fichero Atractiva del trabajador {Id}", id);
            return StatusCode(500);
        }
    }

    // Prepara el acta de faltas de asistencia de un trabajador en un rango de fechas.
    // Devuelve el error a responder, o bien el documento generado y el nombre del trabajador.
    private async Task<(IActionResult? Error, string? Documento, string? Nombre)> PrepararActaFaltasAsync(int id, DateTime? desde, DateTime? hasta)
    {
        if (desde == null || hasta == null) return (BadRequest(new { mensaje = "Indica desde y hasta (dd/mm/aaaa)." }), null, null);
        var desdeD = desde.Value.Date;
        var hastaD = hasta.Value.Date;
        using var cn = Db();
        await cn.OpenAsync();
        if (!await TablaAsync(cn)) return (SinTabla(), null, null);
        var hoy = (await FechaHoyAsync(cn)).Date;
        // Dates are compared without time. The span may be at most 31 days, so 1 March to 1 April
        // passes and 1 March to 2 April is rejected. An end date after today is also rejected.
        if (hastaD < desdeD || hastaD > hoy || (hastaD - desdeD).TotalDays > 31)
            return (BadRequest(new { mensaje = "El rango de fechas no es válido o supera el máximo permitido." }), null, null);
        // Reach is checked before the range is computed.
        if (await FueraDeAlcanceAsync(cn, id)) return (NotFound(new { mensaje = "Trabajador no encontrado." }), null, null);
        var s = await CalcularRangoAsync(cn, desdeD, hastaD, null, false, null, id);
        // The computed rows may lack this worker, and that case is answered with a 404.
        var fila = s.Filas.FirstOrDefault(r => r.Personal == id);
        if (fila == null) return (NotFound(new { mensaje = "Trabajador no encontrado." }), null, null);
        var dias = FechasFalta(fila).ToList();
        if (dias.Count == 0) return (BadRequest(new { mensaje = "Sin días olvidados en el rango seleccionado." }), null, null);
        var emisor = HttpContext.RequestServices.GetService<EnlaceComercialPro.Services.IEmisorFiscalService>();
        // The issuer service is optional. If it is absent or its lookup throws, the company name
        // stays empty.
        string empresa = ""; try { if (emisor != null) empresa = (await emisor.ObtenerAsync())?.Nombre ?? ""; } catch { }
        // Today's date is read from the database again for the document.
        var documento = ActaFaltasFormato.Generar(new ActaFaltasFormato.Datos(empresa, fila.Nombre, fila.Puesto, fila.Centro, fila.Codigo ?? fila.CodigoExpediente, dias, await FechaHoyAsync(cn)));
        return (null, documento, fila.Nombre);
    }
}
