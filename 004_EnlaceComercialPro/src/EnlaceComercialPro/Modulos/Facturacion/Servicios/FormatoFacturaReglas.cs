/*
 * Static helpers that prepare invoice HTML and print tokens, sharing no state beyond two compiled
 * patterns. Payment codes map to fixed texts, and regime codes give way to a matching accounting
 * description. Email links and markers are dropped when no non-blank value backs them. TokensRep
 * reads regime and payment form from the invoice XML.
 */
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static class FormatoFacturaReglas
{
    /// <summary>
    /// The lazy group stops at the first closing anchor, so each link is matched on its own.
    /// </summary>
    private static readonly Regex LigaCorreoVacio = new(
        "<a[^>]*\\{\\{CORREO\\}\\}[^>]*>(.*?)</a>",
        RegexOptions.Compiled);

    private static readonly Regex TokenCorreoVacio = new(
        "\\{\\{CORREO\\}\\}",
        RegexOptions.Compiled);

    public static string MetodoPagoDescripcion(string codigo)
    {
        // Null becomes empty, and matching ignores case, so " vigesimo " gives the single-payment
        // text. Unknown codes come back trimmed, in their own case.
        var c = (codigo ?? "").Trim();
        var u = c.ToUpperInvariant();
        if (u == "VIGESIMO") return "Pago en una sola exhibicion";
        if (u == "DIECIC") return "Pago en parcialidades o diferido";
        // Sin catalogo local para la clave: se imprime la misma que trae el XML
        return c;
    }

    /// <summary>
    /// A key counts only if its value is non-blank, so whitespace is treated like absence.
    /// </summary>
    private static bool Util(IDictionary<string, string>? tokens, string token)
        => tokens != null
            && tokens.TryGetValue(token, out var v)
            && !string.IsNullOrWhiteSpace(v);

    public static string QuitarDomiciliosVacios(string html, IDictionary<string, string>? tokens)
    {
        html = LigaCorreoVacio.Replace(html, m => Util(tokens, "{{CORREO}}") ? m.Value : "");
        // Each marker left over is removed unless the dictionary has a non-blank value under the
        // full matched text, braces included.
        return TokenCorreoVacio.Replace(html, m => Util(tokens, m.Groups[0].Value) ? m.Value : "");
    }

    // XML trae el codigo y BriteVex guarda "codigo - descripcion": se prefiere la
    // descripcion cuando arranca con el mismo codigo.
    public static string RegimenConDescripcion(string codigoXml, string descripcionBritevex)
    {
        var c = (codigoXml ?? "").Trim();
        var d = (descripcionBritevex ?? "").Trim();
        // Code "601" with "601 - General" gives the description, and with "6011 - X" it gives
        // "601".
        return c.Length > 0 && d.Length > c.Length && d.StartsWith(c + " - ") ? d : c;
    }

    /// <summary>
    /// Null or blank input becomes empty, so the concatenations below never see null.
    /// </summary>
    private static string Norm(string s) => string.IsNullOrWhiteSpace(s) ? "" : s
        .Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o");

    public static Dictionary<string, string> TokensRep(string? xml, string regimenBritevex, string formaPagoBritevex)
    {
        var tokens = new Dictionary<string, string>();
        XElement raiz;
        // Null or malformed XML yields an empty dictionary rather than an exception.
        try { raiz = XDocument.Parse(xml ?? "").Root!; }
        catch { return tokens; }
        if (raiz is null) return tokens;

        // The root and its descendants are searched, matching by local name in any namespace, and
        // the first element with the attribute wins.
        string? Atrib(string elemento, string nombre)
        {
            foreach (var n in raiz.DescendantsAndSelf())
                if (n.Name.LocalName == elemento && n.Attribute(nombre) is { } a)
                    return a.Value;
            return null;
        }

        var clave = Atrib("Emisor", "RegimenFiscal");
        var formaPago = Atrib("Comprobante", "FormaPago");
        // Each token is set only when its XML attribute exists, holding the normalized code
        // followed directly by the normalized description.
        if (clave != null) tokens["REGIMENFISCAL"] = Norm(clave) + Norm(regimenBritevex);
        if (formaPago != null) tokens["FORMAPAGO"] = Norm(formaPago) + Norm(formaPagoBritevex);
        return tokens;
    }
}
