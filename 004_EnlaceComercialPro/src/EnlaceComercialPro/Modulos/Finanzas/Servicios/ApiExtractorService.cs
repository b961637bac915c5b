/*
 * Reads a bank payment receipt (PDF) for the counter-receipt payment upload (ContraReciboController.Pagos),
 * written from its callers. ExtraerDatos reads the PDF text with PdfPig through ComprobantePagoPdf;
 * EnviarComprobanteAIAsync is the call to the outside AI extractor, whose address is not in the
 * source, so it answers that the extractor is not configured.
 */
using Microsoft.AspNetCore.Http;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public sealed class ApiExtractorService
{
    public sealed record DatosExtraidosPdf(string Cliente, string Fecha, DatosComprobantePago Datos);

    public sealed record ResultadoExtractorIA(bool Exito, string Mensaje, int ClienteId, double Confianza);

    public DatosExtraidosPdf? ExtraerDatos(string rutaPdf)
    {
        if (!File.Exists(rutaPdf)) return null;
        var datos = ComprobantePagoPdf.Extraer(LeerTexto(rutaPdf));
        return new DatosExtraidosPdf(datos.Concepto, datos.FechaPago, datos);
    }

    public Task<ResultadoExtractorIA> EnviarComprobanteAIAsync(IFormFile archivo, string rutaPdf, string hash)
        => Task.FromResult(new ResultadoExtractorIA(false, "El extractor de comprobantes no está configurado; capture los datos del pago a mano.", 0, 0));

    internal static string LeerTexto(string rutaPdf)
    {
        using var pdf = PdfDocument.Open(rutaPdf);
        return ComprobantePagoPdf.Limpiar(string.Join(" ", pdf.GetPages().Select(p => p.Text)));
    }
}

/// <summary>Reads the tracking reference of a payment receipt from its PDF text.</summary>
public static class Firmilla
{
    public sealed record DatosOcr(string? Referencia, string? FechaPago);

    public static Task<DatosOcr> ExtraerDatosPdfAsync(string rutaPdf)
    {
        if (!File.Exists(rutaPdf)) return Task.FromResult(new DatosOcr(null, null));
        var datos = ComprobantePagoPdf.Extraer(ApiExtractorService.LeerTexto(rutaPdf));
        return Task.FromResult(new DatosOcr(datos.Rastreo, datos.FechaPago));
    }
}
