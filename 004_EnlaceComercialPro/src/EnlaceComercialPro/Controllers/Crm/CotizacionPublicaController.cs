/*
 * Serves quotes to anonymous visitors by hash, either as rendered HTML or as a PDF download. Each
 * request first resolves the hash to a quote through the advanced quotes service, then hands that
 * quote's id to the PDF service.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Cotizaciones;

namespace EnlaceComercialPro.Controllers.Crm;

[AllowAnonymous]
public class CotizacionPublicaController : Controller
{
    private readonly ICotizacionesAvanzadoService _avanzado;
    private readonly ICotizacionPdfService _pdf;

    public CotizacionPublicaController(
        ICotizacionesAvanzadoService avanzado,
        ICotizacionPdfService pdf)
    {
        _avanzado = avanzado;
        _pdf = pdf;
    }

    [HttpGet("/cot/{hash}")]
    public async Task<IActionResult> Ver(string hash)
    {
        var cot = await _avanzado.ObtenerPorHashAsync(hash);
        if (cot == null)
            return NotFound("Cotización no encontrada o el link expiró.");

        var html = await _pdf.RenderHtmlAsync(cot.Cabecera.IdCotizacion);
        if (html == null) return NotFound();
        return Content(html, "text/html");
    }

    [HttpGet("/cot/{hash}/pdf")]
    public async Task<IActionResult> Pdf(string hash)
    {
        var cot = await _avanzado.ObtenerPorHashAsync(hash);
        if (cot == null) return NotFound();

        var bytes = await _pdf.GenerarPdfAsync(cot.Cabecera.IdCotizacion);
        if (bytes == null) return NotFound();
        // The download is named from the quote's web folio, falling back to the hash when no folio
        // is set, e.g. Cotizacion-abc.pdf for hash abc.
        return File(bytes, "application/pdf", $"Cotizacion-{cot.Cabecera.FolioWeb ?? hash}.pdf");
    }
}
