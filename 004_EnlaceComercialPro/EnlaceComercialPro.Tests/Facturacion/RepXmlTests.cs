/*
 * Tests RepXmlReconstruido, which rebuilds a payment-complement CFDI XML from a header and related
 * documents, parses dates and reads the timbre chain, along with FormatoFacturaReglas.TokensRep.
 * The namespaces let the tests find the CFDI, Pagos 2.0 and timbre elements in the output.
 */
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Tests.Facturacion;

public class RepXmlTests
{
    private static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/4";
    private static readonly XNamespace Pago20 = "http://www.sat.gob.mx/Pagos20";
    private static readonly XNamespace Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";

    /// <summary>
    /// A positional header defaulting to USD at 17.25. Only the currency, the exchange rate and the
    /// UUID vary between tests, and NumOperacion is passed empty.
    /// </summary>
    private static RepCabecera Cabecera(string moneda = "USD", decimal tc = 17.25m, string uuid = "UUID-1") => new(
        "P", "10", "2026-01-02T10:00:00", "SELLO", "0001", "CERT", "06000",
        "EKU9003173C9", "EMISOR & CIA", "601", "XAXX010101000", "RECEPTOR", "06000", "616",
        "2026-01-02T00:00:00", "03", moneda, tc, 100m, "",
        uuid, "2026-01-02T10:05:00", "SELLOSAT", "0002", "SAT970701NN3");

    private static readonly RepDocto[] Doctos = [new("D-1", "A", "1", "USD", 1m, 1, 100m, 100m, 0m, "01")];

    [Fact]
    public void Construir_arma_un_rep_legible()
    {
        var xml = RepXmlReconstruido.Construir(Cabecera(), Doctos);

        var doc = XDocument.Parse(xml);
        var pago = doc.Descendants(Pago20 + "Pago").Single();
        Assert.Equal("P", doc.Root!.Attribute("TipoDeComprobante")!.Value);
        // The ampersand in the emitter's name must be escaped for XDocument.Parse to read it back
        // unchanged.
        Assert.Equal("EMISOR & CIA", doc.Root.Element(Cfdi + "Emisor")!.Attribute("Nombre")!.Value);
        // The total is converted to pesos: 100 × 17.25 = 1725.00.
        Assert.Equal("1725.00", doc.Descendants(Pago20 + "Totales").Single().Attribute("MontoTotalPagos")!.Value);
        Assert.Equal("17.25", pago.Attribute("TipoCambioP")!.Value);
        // The empty NumOperacion leaves the attribute out.
        Assert.Null(pago.Attribute("NumOperacion"));
        Assert.Equal("100.00", pago.Element(Pago20 + "DoctoRelacionado")!.Attribute("ImpPagado")!.Value);
        Assert.Equal("1.1", doc.Descendants(Tfd + "TimbreFiscalDigital").Single().Attribute("Version")?.Value);
    }

    [Fact]
    public void Construir_sin_uuid_o_documentos_da_null_y_mxn_tipo_cambio_1()
    {
        // A blank UUID or an empty document list gives null rather than XML.
        Assert.Null(RepXmlReconstruido.Construir(Cabecera(uuid: " "), Doctos));
        Assert.Null(RepXmlReconstruido.Construir(Cabecera(), []));
        // For MXN the exchange rate is written as 1, whatever rate is passed.
        Assert.Contains("TipoCambioP=\"1\"", RepXmlReconstruido.Construir(Cabecera("MXN", 17.25m), Doctos));
    }

    [Fact]
    public void Lectura_de_fechas_y_cadena_del_timbre()
    {
        // dd/MM/yyyy becomes ISO at midnight, and text that cannot be parsed gives "".
        Assert.Equal("2026-03-01T00:00:00", RepXmlReconstruido.FechaIso("01/03/2026"));
        Assert.Equal("", RepXmlReconstruido.FechaIso("no"));
        // In a version 1.1 chain, the fifth and sixth fields are returned as the provider RFC and
        // the seal. A version 1.0 chain gives an empty pair.
        Assert.Equal(("SAT970701NN3", "SELLO"), RepXmlReconstruido.DatosCadenaTimbre("||1.1|UUID|2026-01-02T10:05:00|SAT970701NN3|SELLO|0002||"));
        Assert.Equal(("", ""), RepXmlReconstruido.DatosCadenaTimbre("||1.0|UUID|F|R|S|N||"));
    }

    [Fact]
    public void Tokens_toman_la_forma_de_pago_del_comprobante_raiz()
    {
        // FormaPago comes from the root Comprobante and RegimenFiscal from the Emisor. Each token
        // is the code, one space, then the trimmed description.
        var tokens = FormatoFacturaReglas.TokensRep(
            $"<cfdi:Comprobante xmlns:cfdi=\"{Cfdi}\" FormaPago=\"03\"><cfdi:Emisor RegimenFiscal=\"601\"/></cfdi:Comprobante>",
            " General", " Transferencia");

        Assert.Equal("03 Transferencia", tokens["FORMAPAGO"]);
        Assert.Equal("601 General", tokens["REGIMENFISCAL"]);
    }
}
