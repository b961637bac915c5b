/*
 * Builds the pipe-delimited original string of a CFDI 4.0 invoice. It walks the comprobante
 * element, then Emisor, Receptor, each Concepto with its transferred taxes, and finally the global
 * Impuestos, in a fixed order. Every attribute value is whitespace-normalized before it is
 * appended. The sequence of Add and AddReq calls is the format itself: moving, adding or removing
 * one changes the resulting string and anything compared against it.
 */
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Construcción de la cadena original del CFDI 4.0 (anexo 20 del SAT).
/// </summary>
public static class CfdiCadenaOriginal
{
    /// <summary>
    /// Trims the value and collapses each run of whitespace to one space, so "  A \n B " becomes "A
    /// B". Null becomes empty.
    /// </summary>
    internal static string Norm(string? s) => Regex.Replace((s ?? "").Trim(), @"\s+", " ");

    /// <summary>
    /// Reads an attribute by local name with no namespace and returns null when it is absent.
    /// </summary>
    internal static string? Valor(XElement e, string n) => (string?)e.Attribute(n);

    /// <summary>
    /// Always writes a separator, so a missing attribute still leaves an empty field between two
    /// pipes.
    /// </summary>
    private static void Add(XElement e, string n, ref Cadena t)
    {
        t.sb.Append('|').Append(Norm(Valor(e, n)));
    }

    /// <summary>
    /// An absent attribute writes nothing, not even the separator. An attribute that is present but
    /// empty still writes an empty field.
    /// </summary>
    private static void AddReq(XElement e, string n, ref Cadena t)
    {
        string? v = Valor(e, n);
        if (v == null) return;
        t.sb.Append('|').Append(Norm(v));
    }

    /// <param name="fechaOverride">
    /// Fecha que se escribe en la cadena en lugar del atributo Fecha del comprobante.
    /// </param>
    public static string Construir(XElement comp, XNamespace c, string fechaOverride)
    {
        // The helpers take this struct by ref and all append through its single builder.
        Cadena t;
        t.sb = new StringBuilder("|");
        XElement? emisor = comp.Element(c + "Emisor");
        XElement? receptor = comp.Element(c + "Receptor");
        XElement? impuestos = comp.Element(c + "Impuestos");

        t.sb.Append('|').Append(Norm(Valor(comp, "Version")));
        AddReq(comp, "Serie", ref t);
        AddReq(comp, "Folio", ref t);
        // The override is appended as given, without Norm, so the caller fully controls its text.
        t.sb.Append('|').Append(fechaOverride);
        AddReq(comp, "FormaPago", ref t);
        Add(comp, "NoCertificado", ref t);
        AddReq(comp, "CondicionesDePago", ref t);
        Add(comp, "SubTotal", ref t);
        AddReq(comp, "Descuento", ref t);
        Add(comp, "Moneda", ref t);
        AddReq(comp, "TipoCambio", ref t);
        Add(comp, "Total", ref t);
        Add(comp, "TipoDeComprobante", ref t);
        Add(comp, "Exportacion", ref t);
        AddReq(comp, "MetodoPago", ref t);
        Add(comp, "LugarExpedicion", ref t);
        AddReq(comp, "Confirmacion", ref t);

        // Emisor, Receptor and Conceptos must exist. If any is missing, the null-forgiving
        // accesses lead to a NullReferenceException.
        Add(emisor!, "Rfc", ref t);
        Add(emisor!, "Nombre", ref t);
        Add(emisor!, "RegimenFiscal", ref t);
        AddReq(emisor!, "FacAtrAdquirente", ref t);

        Add(receptor!, "Rfc", ref t);
        Add(receptor!, "Nombre", ref t);
        Add(receptor!, "DomicilioFiscalReceptor", ref t);
        AddReq(receptor!, "ResidenciaFiscal", ref t);
        AddReq(receptor!, "NumRegIdTrib", ref t);
        Add(receptor!, "RegimenFiscalReceptor", ref t);
        Add(receptor!, "UsoCFDI", ref t);

        foreach (XElement cp in comp.Element(c + "Conceptos")!.Elements(c + "Concepto"))
        {
            Add(cp, "ClaveProdServ", ref t);
            AddReq(cp, "NoIdentificacion", ref t);
            Add(cp, "Cantidad", ref t);
            Add(cp, "ClaveUnidad", ref t);
            AddReq(cp, "Unidad", ref t);
            Add(cp, "Descripcion", ref t);
            Add(cp, "ValorUnitario", ref t);
            Add(cp, "Importe", ref t);
            AddReq(cp, "Descuento", ref t);
            Add(cp, "ObjetoImp", ref t);
            // A concept with no Impuestos or Traslados yields an empty sequence and adds no tax
            // fields.
            foreach (XElement im in cp.Element(c + "Impuestos")?.Element(c + "Traslados")?.Elements(c + "Traslado")
                                     ?? Enumerable.Empty<XElement>())
            {
                Add(im, "Base", ref t);
                Add(im, "Impuesto", ref t);
                Add(im, "TipoFactor", ref t);
                AddReq(im, "TasaOCuota", ref t);
                AddReq(im, "Importe", ref t);
            }
        }

        // Without a global Impuestos element, none of the tax summary fields are written.
        if (impuestos != null)
        {
            AddReq(impuestos, "TotalImpuestosRetenidos", ref t);
            foreach (XElement im in impuestos.Element(c + "Traslados")?.Elements(c + "Traslado")
                                    ?? Enumerable.Empty<XElement>())
            {
                Add(im, "Base", ref t);
                Add(im, "Impuesto", ref t);
                Add(im, "TipoFactor", ref t);
                AddReq(im, "TasaOCuota", ref t);
                AddReq(im, "Importe", ref t);
            }
            // The transferred total comes after the list of Traslado entries, while the retained
            // total comes before it.
            AddReq(impuestos, "TotalImpuestosTrasladados", ref t);
        }

        // Closes the string with a double pipe, mirroring the opening.
        t.sb.Append("||");
        return t.sb.ToString();
    }

    private struct Cadena
    {
        public StringBuilder sb;
    }
}
