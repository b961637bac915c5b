/*
 * Sends one SOAP request to the tax authority's public invoice-verification service and maps the
 * first matching elements of the reply into EstatusCfdiSat. An HTTP error status yields null.
 * Network failures, cancellation and unparseable XML reach the caller as exceptions.
 */
namespace EnlaceComercialPro.Services.Fiscal;

/// <summary>
/// Resultado de la consulta al SAT del estatus de un CFDI.
/// </summary>
public sealed class EstatusCfdiSat
{
    public string Estado { get; set; } = "";
    public string EstatusCancelacion { get; set; } = "";
    public string EsCancelable { get; set; } = "";
    public string CodigoEstatus { get; set; } = "";
    public string ValidacionEfos { get; set; } = "";
}

/// <summary>
/// Consulta al servicio de verificación del SAT. Devuelve <c>null</c> cuando el servicio responde
/// con un error HTTP; las fallas de red lanzan la excepción.
/// </summary>
public static class SatConsultaCfdi
{
    private const string Url = "https://consultaqr.facturaelectronica.sat.gob.mx/ConsultaCFDIService.svc";

    public static async Task<EstatusCfdiSat?> ConsultarAsync(HttpClient http,
        string rfcEmisor, string rfcReceptor, decimal total, string uuid, CancellationToken ct)
    {
        // Always eight decimals with the invariant culture, for example 1234.5 becomes
        // "1234.50000000", whatever the server's locale.
        var totalTxt = total.ToString("0.00000000", System.Globalization.CultureInfo.InvariantCulture);
        // The RFCs are trimmed and upper-cased. The UUID is sent exactly as given.
        var expresion =
            $"?re={rfcEmisor.Trim().ToUpperInvariant()}" +
            $"&rr={rfcReceptor.Trim().ToUpperInvariant()}" +
            $"&tt={totalTxt}" +
            $"&id={uuid}";

        // CDATA lets the '&' separators in the query string pass without XML escaping.
        var body =
            "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" " +
            "xmlns:tem=\"http://tempuri.org/\"><soapenv:Header/><soapenv:Body>" +
            $"<tem:Consulta><tem:expresionImpresa><![CDATA[{expresion}]]></tem:expresionImpresa></tem:Consulta>" +
            "</soapenv:Body></soapenv:Envelope>";

        using var req = new HttpRequestMessage(HttpMethod.Post, Url)
        {
            Content = new StringContent(body, System.Text.Encoding.UTF8, "text/xml")
        };
        // SOAPAction selects the Consulta operation of the service.
        req.Headers.TryAddWithoutValidation("SOAPAction", "http://tempuri.org/IConsultaCFDIService/Consulta");

        using var resp = await http.SendAsync(req, ct);
        // Any non-2xx status returns null without reading the body.
        if (!resp.IsSuccessStatusCode) return null;

        var xml = System.Xml.Linq.XDocument.Parse(await resp.Content.ReadAsStringAsync(ct));
        // Matches by local name anywhere in the reply, ignoring namespaces, and takes the first
        // occurrence. A missing element gives an empty string rather than null.
        string Local(string local) => xml.Descendants().FirstOrDefault(e => e.Name.LocalName == local)?.Value?.Trim() ?? "";

        return new EstatusCfdiSat
        {
            CodigoEstatus       = Local("CodigoEstatus"),
            Estado              = Local("Estado"),
            EstatusCancelacion  = Local("EstatusCancelacion"),
            EsCancelable        = Local("EsCancelable"),
            ValidacionEfos      = Local("ValidacionEFOS"),
        };
    }
}
