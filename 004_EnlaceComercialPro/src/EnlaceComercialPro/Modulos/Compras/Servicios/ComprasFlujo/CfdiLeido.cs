/*
 * The supplier CFDI as ComprasFlujoController pieces ProcesarXml (XfCfdi), ProcesarCaptura (CfDiCompraParsed) and CapturaManual
 * (CfdiLeido) read it, written from those callers: ParseCfdi gives the flow's CfdiPayload, which
 * converts to this reading of its XML (header, issuer, VAT by rate, concepts); it converts back to the
 * payload to register and to CfdiDatos for the admission checks.
 */
global using XfCfdi = EnlaceComercialPro.Modulos.Compras.Controllers.CfdiLeido;
global using CfDiCompraParsed = EnlaceComercialPro.Modulos.Compras.Controllers.CfdiLeido;
using System.Globalization;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// One Concepto element of the CFDI; Clave is another name for NoIdentificacion.
/// </summary>
internal sealed class CfdiLeidoConcepto
{
    public string NoIdentificacion { get; set; } = "";
    public string Clave => NoIdentificacion;
    public string Descripcion { get; set; } = "";
    public string ClaveProdServ { get; set; } = "";
    public string ClaveUnidad { get; set; } = "";
    public string Unidad { get; set; } = "";
    public decimal Cantidad { get; set; }
    public decimal ValorUnitario { get; set; }
    public decimal Importe { get; set; }
    public decimal Descuento { get; set; }
    public decimal ImporteIva { get; set; }
    /// <summary>
    /// Null when no VAT transfer of the concept carries a non-empty TasaOCuota.
    /// </summary>
    public decimal? TasaIva { get; set; }
    public bool IvaExento { get; set; }
    public bool NoObjetoImp { get; set; }
}

/// <summary>
/// The reading keeps the payload it came from, so it can be turned back into that payload for
/// registration.
/// </summary>
internal sealed class CfdiLeido
{
    /// <summary>
    /// Leer sets this to the source payload. Converting back returns that same object, so edits
    /// made to this reading's properties do not reach it.
    /// </summary>
    private CfdiPayload _payload = new();

    public string Uuid { get; set; } = "";
    public string Rfc { get; set; } = "";
    public string RazonEmisor { get; set; } = "";
    public string RegimenFiscal { get; set; } = "";
    public string LugarExpedicion { get; set; } = "";
    public string RfcReceptor { get; set; } = "";
    public string TipoDeComprobante { get; set; } = "";
    public string TipoComprobante => TipoDeComprobante;
    public string Serie { get; set; } = "";
    public string SerieFiscal => Serie;
    public string Folio { get; set; } = "";
    public string Moneda { get; set; } = "";
    public string? FormaPago { get; set; }
    public string? MetodoPago { get; set; }
    public string? UsoCfdi { get; set; }
    public decimal SubTotal { get; set; }
    public decimal Descuento { get; set; }
    public decimal Total { get; set; }
    public decimal Iva16 { get; set; }
    public decimal Iva8 { get; set; }
    public decimal IvaOtro { get; set; }
    public string RfcProveedor => Rfc;
    public string NombreProveedor => RazonEmisor;
    public List<CfdiLeidoConcepto> Conceptos { get; } = new();
    public List<CfdiLeidoConcepto> Partidas => Conceptos;

    public static implicit operator CfdiLeido(CfdiPayload p) => Leer(p);
    public static implicit operator CfdiPayload(CfdiLeido c) => c._payload;
    /// <summary>
    /// Maps Rfc to RfcEmisor and TipoDeComprobante to TipoComprobante for the admission checks.
    /// </summary>
    public static implicit operator CfdiDatos(CfdiLeido c) => new()
    {
        Uuid = c.Uuid, RfcEmisor = c.Rfc, RfcReceptor = c.RfcReceptor, TipoComprobante = c.TipoDeComprobante,
        Total = c.Total, Moneda = c.Moneda, FormaPago = c.FormaPago, MetodoPago = c.MetodoPago, UsoCfdi = c.UsoCfdi,
    };

    /// <summary>
    /// Invariant parsing with thousands separators allowed: "1,234.50" gives 1234.50. An empty or
    /// non-numeric value gives 0.
    /// </summary>
    private static decimal Num(string? s) =>
        decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;

    internal static CfdiLeido Leer(CfdiPayload p)
    {
        // Malformed XML makes XDocument.Parse throw. The UUID is taken from the payload, not
        // re-read from the XML.
        var raiz = XDocument.Parse(p.Xml).Root ?? throw new InvalidOperationException("XML sin comprobante.");
        // A gives "" for a missing element or attribute. Hijo looks only at direct children,
        // matched by local name, whatever their namespace.
        string A(XElement? e, string n) => (string?)e?.Attribute(n) ?? "";
        XElement? Hijo(XElement e, string n) => e.Elements().FirstOrDefault(x => x.Name.LocalName == n);
        var emisor = Hijo(raiz, "Emisor");
        var receptor = Hijo(raiz, "Receptor");
        var c = new CfdiLeido
        {
            _payload = p,
            Uuid = p.Uuid,
            Rfc = A(emisor, "Rfc").Trim().ToUpperInvariant(),
            RazonEmisor = A(emisor, "Nombre").Trim(),
            RegimenFiscal = A(emisor, "RegimenFiscal"),
            LugarExpedicion = A(raiz, "LugarExpedicion"),
            RfcReceptor = A(receptor, "Rfc").Trim().ToUpperInvariant(),
            UsoCfdi = A(receptor, "UsoCFDI"),
            TipoDeComprobante = A(raiz, "TipoDeComprobante"),
            Serie = A(raiz, "Serie"),
            Folio = A(raiz, "Folio"),
            Moneda = A(raiz, "Moneda"),
            FormaPago = A(raiz, "FormaPago"),
            MetodoPago = A(raiz, "MetodoPago"),
            SubTotal = Num(A(raiz, "SubTotal")),
            Descuento = Num(A(raiz, "Descuento")),
            Total = Num(A(raiz, "Total")),
        };
        var conceptos = Hijo(raiz, "Conceptos");
        // Without a Conceptos element the loop runs zero times, leaving no concepts and all VAT
        // totals at 0.
        foreach (var e in conceptos?.Elements().Where(x => x.Name.LocalName == "Concepto") ?? [])
        {
            // Descendants reaches the Traslado elements nested under the concept's taxes. Only
            // those with Impuesto "002" are taken as VAT.
            var ivas = e.Descendants().Where(x => x.Name.LocalName == "Traslado" && A(x, "Impuesto") == "002").ToList();
            // ImporteIva sums all of the concept's VAT amounts, and TasaIva is the first non-empty
            // rate. IvaExento is true if any VAT transfer has TipoFactor "Exento".
            var k = new CfdiLeidoConcepto
            {
                NoIdentificacion = A(e, "NoIdentificacion"),
                Descripcion = A(e, "Descripcion"),
                ClaveProdServ = A(e, "ClaveProdServ"),
                ClaveUnidad = A(e, "ClaveUnidad"),
                Unidad = A(e, "Unidad"),
                Cantidad = Num(A(e, "Cantidad")),
                ValorUnitario = Num(A(e, "ValorUnitario")),
                Importe = Num(A(e, "Importe")),
                Descuento = Num(A(e, "Descuento")),
                ImporteIva = ivas.Sum(x => Num(A(x, "Importe"))),
                TasaIva = ivas.Select(x => A(x, "TasaOCuota")).Where(t => t.Length > 0).Select(t => (decimal?)Num(t)).FirstOrDefault(),
                IvaExento = ivas.Any(x => A(x, "TipoFactor") == "Exento"),
                NoObjetoImp = A(e, "ObjetoImp") == "01",
            };
            c.Conceptos.Add(k);
            // Decimal equality ignores trailing zeros, so "0.160000" goes to Iva16. Rates
            // 0.160000/160.00 and 0.080000/8.00 give Iva16 160 and Iva8 8. A missing rate parses
            // to 0 and lands in IvaOtro.
            foreach (var t in ivas)
            {
                var tasa = Num(A(t, "TasaOCuota"));
                var imp = Num(A(t, "Importe"));
                if (tasa == 0.16m) c.Iva16 += imp;
                else if (tasa == 0.08m) c.Iva8 += imp;
                else c.IvaOtro += imp;
            }
        }
        return c;
    }
}
