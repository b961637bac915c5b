/*
 * Serves a stamped payroll receipt by reading its packed XML and UUID from the personnel database,
 * unpacking it, rendering HTML with the company logo, and converting that HTML to a Letter-size
 * PDF. The SQL connection is closed before any rendering, so only the XML bytes and UUID leave the
 * using block. If the converter yields no bytes, the HTML itself is returned. Any exception
 * becomes a 502.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Personal.Controllers;

/// <summary>
/// Renderiza el recibo de nómina a PDF vía IHtmlToPdf.
/// El PDF es la representación visual del CFDI timbrado.
/// </summary>
[ApiController]
[Route("api/rrhh/expedientes")]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesReciboPdfController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IHtmlToPdf _pdf;
    private readonly ILogger<ExpedientesReciboPdfController> _log;
    private readonly ILogoAssetService _logos;

    public ExpedientesReciboPdfController(
        IPersonalConnectionAccessor cs, IHtmlToPdf pdf,
        ILogger<ExpedientesReciboPdfController> log, ILogoAssetService logos)
    {
        _cs = cs; _pdf = pdf; _log = log; _logos = logos;
    }

    [HttpGet("recibos-nomina/{reciboId:int}/pdf")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Pdf(int reciboId, bool descargar = false)
    {
        try
        {
            byte[]? xml = null; string? uuid = null;
            using (var cnPers = new SqlConnection(_cs.GetConexionIBC()))
            {
                // A missing table gets the same not-found message as a missing UUID, so callers
                // cannot tell the two apart.
                if (!await cnPers.ExisteTablaAsync(NominaSql.Tabla("recibos_nomina")))
                    return NotFound(new { mensaje = "Recibo no encontrado o sin UUID" });

                (xml, uuid) = await cnPers.ObtenerXmlTimbradoReciboAsync(reciboId);
            }
            // UUID is checked before XML, so a receipt lacking both reports the UUID message.
            if (uuid is null) return NotFound(new { mensaje = "Recibo no encontrado o sin UUID" });
            if (xml is null) return NotFound(new { mensaje = "Recibo sin XML timbrado" });

            var bytesDesempaquetados = BlobEmpaquetado.Desempaquetar(xml, 2);
            // The same parsed document feeds both the HTML render and the PDF file name below.
            var xmlDoc = InfoDocumentoTimbrado.ExtraerXml(bytesDesempaquetados);

            string html = InfoDocumentoTimbrado.RenderizarHtml(
                xmlDoc, uuid, _logos.EmpresaLogo());

            byte[] pdf = await _pdf.RenderAsync(html, new PdfOpciones
            {
                Formato = "Letter", MargenTop = "0.5in", MargenBottom = "0.5in",
                MargenLeft = "0.5in", MargenRight = "0.5in",
                Etiqueta = "Recibo Diverza"
            });

            // Re-renderizado al vuelo, no cachear agresivamente.
            Response.Headers["Cache-Control"] = "private, max-age=0, must-revalidate";

            // Matches both a null and an empty array; the HTML fallback gets no
            // Content-Disposition but keeps the Cache-Control header set above.
            if (pdf is not { Length: > 0 })
            {
                return Content(html, "text/html; charset=utf-8");
            }

            string nombreArchivo = InfoDocumentoTimbrado.NombreArchivoPdf(xmlDoc, uuid);
            // With descargar=true the browser saves the file; otherwise it shows it inline.
            Response.Headers["Content-Disposition"] =
                $"{(descargar ? "attachment" : "inline")}; filename=\"{nombreArchivo}\"";
            return File(pdf, "application/pdf");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpedientesReciboPdfController.Pdf failed");
            // Returns 502 for SQL, unpacking or rendering failures alike; the NotFound results
            // above are returns, not exceptions, so they never reach here.
            return StatusCode(502, new { mensaje = "No se pudo obtener el recibo" });
        }
    }
}
