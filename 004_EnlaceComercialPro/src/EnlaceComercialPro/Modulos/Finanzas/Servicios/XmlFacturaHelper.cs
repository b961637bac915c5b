/*
 * XmlFacturaHelper, written from its caller (FinanzasController.Imprimir, Print): the payment receipt
 * (REP, CFDI 4.0 with Pagos 2.0) rebuilt from its header (PAG_CABCFDI) and its related documents
 * (PAG_DOCDTOS), and the payment tokens of a REP's template. The statements that read those tables
 * are not in the source (FinanzasControladoresSql, compile-only); the rows carry the columns named
 * below.
 */
using System.Globalization;
using System.Xml.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controladores;

public static class XmlFacturaHelper
{
    /// <summary>
    /// The three namespaces are the CFDI 4.0 root, the Pagos 2.0 complement and the digital stamp.
    /// Each element below takes its namespace from one of them, and the xmlns attributes added
    /// further down bind them to the cfdi, pago20 and tfd prefixes.
    /// </summary>
    private static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/4";
    private static readonly XNamespace Pago20 = "http://www.sat.gob.mx/Pagos20";
    private static readonly XNamespace Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";

    /// <summary>
    /// Reads the header first. With no header it returns null and never queries the documents.
    /// Otherwise it runs the document query with the same operacionId and casts each Dapper dynamic
    /// row to a dictionary, so ConstruirXmlRepDesdeBd can look up columns by name. The document
    /// list may be empty.
    /// </summary>
    public static async Task<(IDictionary<string, object?>, List<IDictionary<string, object?>>)?> ObtenerRepCabDoctosDesdeBD(SqlConnection cn, long operacionId)
    {
        var cab = await cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.RepCabecera, new { operacionId });
        if (cab == null) return null;
        var docs = await cn.QueryAsync(FinanzasControladoresSql.RepDocumentos, new { operacionId });
        return ((IDictionary<string, object?>)cab, docs.Select(d => (IDictionary<string, object?>)d).ToList());
    }

    public static async Task<(string? IncluyePago, string? FormaPagoPago)> ObtenerDatosPagoRepDesdeBD(SqlConnection cn, long operacionId)
    {
        // With no row the result is (null, null). With a row, a missing, null or DBNull column
        // gives "" rather than null, because Texto defaults to "".
        var fila = await cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.DatosPagoRep, new { operacionId });
        if (fila == null) return (null, null);
        var f = (IDictionary<string, object?>)fila;
        return (Texto(f, "IncluyePago"), Texto(f, "FormaPagoPago"));
    }

    // A REP with no related document is no REP: null.
    public static string? ConstruirXmlRepDesdeBd(IDictionary<string, object?> cab, List<IDictionary<string, object?>> docs)
    {
        if (docs.Count == 0) return null;
        // Invariant culture with "F2" always writes a dot and two decimals, whatever the server
        // culture: 1234.5 becomes "1234.50".
        var ci = CultureInfo.InvariantCulture;
        // MonedaP defaults to "MXN" and TipoCambioP is fixed at "1". A missing or null Monto is
        // written as "0.00".
        var pago = new XElement(Pago20 + "Pago",
            new XAttribute("FechaPago", Texto(cab, "FechaPago")),
            new XAttribute("FormaDePagoP", Texto(cab, "FormaPagoP")),
            new XAttribute("MonedaP", Texto(cab, "MonedaP", "MXN")),
            new XAttribute("TipoCambioP", "1"),
            new XAttribute("Monto", Numero(cab, "Monto").ToString("F2", ci)));
        // Adds one DoctoRelacionado per document row, in the order the query returned them.
        // MonedaDR defaults to "MXN", NumParcialidad to "1" and ObjetoImpDR to "01", and
        // EquivalenciaDR is fixed at "1".
        foreach (var d in docs)
            pago.Add(new XElement(Pago20 + "DoctoRelacionado",
                new XAttribute("IdDocumento", Texto(d, "IdDocumento")),
                new XAttribute("Serie", Texto(d, "Serie")),
                new XAttribute("Folio", Texto(d, "Folio")),
                new XAttribute("MonedaDR", Texto(d, "MonedaDR", "MXN")),
                new XAttribute("EquivalenciaDR", "1"),
                new XAttribute("NumParcialidad", Texto(d, "NumParcialidad", "1")),
                new XAttribute("ImpSaldoAnt", Numero(d, "ImpSaldoAnt").ToString("F2", ci)),
                new XAttribute("ImpPagado", Numero(d, "ImpPagado").ToString("F2", ci)),
                new XAttribute("ImpSaldoInsoluto", Numero(d, "ImpSaldoInsoluto").ToString("F2", ci)),
                new XAttribute("ObjetoImpDR", Texto(d, "ObjetoImpDR", "01"))));

        // MontoTotalPagos repeats the header's Monto, so the total always equals the single Pago's
        // amount.
        var complemento = new XElement(Cfdi + "Complemento",
            new XElement(Pago20 + "Pagos", new XAttribute(XNamespace.Xmlns + "pago20", Pago20), new XAttribute("Version", "2.0"),
                new XElement(Pago20 + "Totales", new XAttribute("MontoTotalPagos", Numero(cab, "Monto").ToString("F2", ci))),
                pago));
        // Texto gives "" for a missing or null Uuid, so an unstamped header produces no
        // TimbreFiscalDigital element. A DateTime FechaTimbrado is written through Texto's fixed
        // format.
        var uuid = Texto(cab, "Uuid");
        if (uuid.Length > 0)
            complemento.Add(new XElement(Tfd + "TimbreFiscalDigital", new XAttribute(XNamespace.Xmlns + "tfd", Tfd),
                new XAttribute("Version", "1.1"), new XAttribute("UUID", uuid),
                new XAttribute("FechaTimbrado", Texto(cab, "FechaTimbrado")),
                new XAttribute("RfcProvCertif", Texto(cab, "RfcProvCertif")),
                new XAttribute("SelloCFD", Texto(cab, "SelloCFD")),
                new XAttribute("NoCertificadoSAT", Texto(cab, "NoCertificadoSAT")),
                new XAttribute("SelloSAT", Texto(cab, "SelloSAT"))));

        // The root carries fixed values: SubTotal and Total 0, Moneda "XXX", type "P", and one
        // Concepto with zero amounts. The money appears only in the complement. Issuer and
        // receiver come from header columns.
        var comprobante = new XElement(Cfdi + "Comprobante", new XAttribute(XNamespace.Xmlns + "cfdi", Cfdi),
            new XAttribute("Version", "4.0"), new XAttribute("Serie", Texto(cab, "Serie")), new XAttribute("Folio", Texto(cab, "Folio")),
            new XAttribute("Fecha", Texto(cab, "Fecha")), new XAttribute("SubTotal", "0"), new XAttribute("Moneda", "XXX"),
            new XAttribute("Total", "0"), new XAttribute("TipoDeComprobante", "P"), new XAttribute("Exportacion", "01"),
            new XAttribute("LugarExpedicion", Texto(cab, "LugarExpedicion")),
            new XElement(Cfdi + "Emisor", new XAttribute("Rfc", Texto(cab, "RfcEmisor")), new XAttribute("Nombre", Texto(cab, "NombreEmisor")),
                new XAttribute("RegimenFiscal", Texto(cab, "RegimenEmisor"))),
            new XElement(Cfdi + "Receptor", new XAttribute("Rfc", Texto(cab, "RfcReceptor")), new XAttribute("Nombre", Texto(cab, "NombreReceptor")),
                new XAttribute("DomicilioFiscalReceptor", Texto(cab, "CpReceptor")), new XAttribute("RegimenFiscalReceptor", Texto(cab, "RegimenReceptor")),
                new XAttribute("UsoCFDI", "CP01")),
            new XElement(Cfdi + "Conceptos", new XElement(Cfdi + "Concepto", new XAttribute("ClaveProdServ", "84111506"),
                new XAttribute("Cantidad", "1"), new XAttribute("ClaveUnidad", "ACT"), new XAttribute("Descripcion", "Pago"),
                new XAttribute("ValorUnitario", "0"), new XAttribute("Importe", "0"), new XAttribute("ObjetoImp", "01"))),
            complemento);
        // The XDeclaration prints as the xml version/encoding line and is concatenated directly to
        // the unformatted root. The result is a single line with nothing between the declaration
        // and the root.
        return new XDocument(new XDeclaration("1.0", "UTF-8", null), comprobante).Declaration + comprobante.ToString(SaveOptions.DisableFormatting);
    }

    // The REP template's payment tokens; the form of payment falls back to the XML's FormaDePagoP.
    public static Dictionary<string, string> ConstruirTokensPagoRep(string? xml, string? incluyePago, string? formaPagoPago)
    {
        // An explicit form of payment wins unless it is null or whitespace. Only then is the XML
        // consulted.
        string forma = formaPagoPago ?? "";
        if (string.IsNullOrWhiteSpace(forma) && !string.IsNullOrWhiteSpace(xml))
        {
            try
            {
                // Matches by local name, so any prefix or namespace works, and takes the first
                // Pago in document order. A missing element or attribute gives "". Malformed XML
                // raises XmlException, which is swallowed, leaving forma at its earlier value.
                forma = XDocument.Parse(xml).Descendants().FirstOrDefault(e => e.Name.LocalName == "Pago")
                    ?.Attribute("FormaDePagoP")?.Value ?? "";
            }
            catch (System.Xml.XmlException) { }
        }
        // Both tokens are always present; a null incluyePago becomes "".
        return new Dictionary<string, string>
        {
            ["__INCLUYE_PAGO__"] = incluyePago ?? "",
            ["__FORMA_PAGO_PAGO__"] = forma,
        };
    }

    /// <summary>
    /// A missing column, null or DBNull gives the default. A DateTime becomes seconds-precision
    /// text with no fraction or offset. Anything else becomes its invariant string.
    /// </summary>
    private static string Texto(IDictionary<string, object?> fila, string columna, string porOmision = "")
        => fila.TryGetValue(columna, out var v) && v is not null and not DBNull
            ? (v is DateTime f ? f.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture) ?? porOmision)
            : porOmision;

    /// <summary>
    /// A missing column, null or DBNull gives 0m. Any other value goes through Convert.ToDecimal
    /// with invariant culture, so a string amount must use a dot as its decimal separator.
    /// </summary>
    private static decimal Numero(IDictionary<string, object?> fila, string columna)
        => fila.TryGetValue(columna, out var v) && v is not null and not DBNull ? Convert.ToDecimal(v, CultureInfo.InvariantCulture) : 0m;
}
