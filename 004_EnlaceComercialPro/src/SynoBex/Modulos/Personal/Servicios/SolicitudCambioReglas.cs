/*
 * Holds the storage-independent rules for an employee's request to change one personal field.
 * Validar turns raw form values into a normalized dictionary or an error message. Igual and
 * YaEnBritevex decide whether that result matches the stored data, using the values Actuales
 * gathers or the DatosCpq record. Texto renders either side as readable text. Every public entry
 * point first resolves its field key through Campo, so an unknown key falls to each switch's
 * default branch.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using SynoBex.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>
/// Reglas de las solicitudes de cambio que NO dependen de la base de datos: qué datos se reciben,
/// qué documento acompaña a cada dato y cómo se validan/normalizan.
///
/// QUÉ SE RECIBE: como máximo un teléfono, un correo, la dirección, la cuenta bancaria y el
/// contacto de emergencia.
///
/// CADA DATO TIENE SU PROPIO COMPROBANTE:
///. Cuenta bancaria     → la carátula o estado de cuenta del banco
///. Dirección           → recibo de servicio
///. Teléfono, correo y contacto de emergencia → sin comprobante
///
/// VALIDACIONES:
///. Estado          → se elige de la lista, nunca se escribe libre.
///. Código Postal   → 5 dígitos.
///. Cuenta bancaria → CLABE de 18 dígitos con su dígito verificador.
/// </summary>
public static class SolicitudCambioReglas
{
    /// <summary>
    /// DeBritevex and PideComprobante are true only for the address and the bank account. For those
    /// two, TipoDocumento repeats the field key and QueComprobante holds the upload instruction;
    /// the other fields carry null and an empty string.
    /// </summary>
    public sealed record CampoSolicitud(string Clave, string Nombre, bool DeBritevex, bool PideComprobante, string? TipoDocumento, string QueComprobante);

    // El teléfono, el correo y el contacto de emergencia no llevan comprobante obligatorio; los
    // demás llevan el documento que sustenta el dato.
    public static readonly IReadOnlyList<CampoSolicitud> Campos =
    [
        new(CampoTelefono, "Teléfono", false, false, null, ""),
        new(CampoCorreo, "Correo", false, false, null, ""),
        new(CampoDireccion, "Dirección", true, true, CampoDireccion, "Sube el recibo de luz, agua, teléfono, Casatel, Turbus o similar a tu nombre actual, donde se vea la dirección."),
        new(CampoBancario, "Cuenta bancaria", true, true, CampoBancario, "Sube la carátula o un estado de cuenta de ese banco, donde se vea la CLABE."),
        new(CampoEmergencia, "Contacto de emergencia", false, false, null, ""),
    ];

    /// <summary>
    /// The face photo is not in Campos, so Campo returns null for it; only Nombre and Texto
    /// recognize it, by comparing the key directly.
    /// </summary>
    public const string Rostro = "ROSTRO";
    public const string NombreRostro = "Foto para el reconocimiento";

    /// <summary>Campo por su clave; null si no es de la solicitud.</summary>
    public static CampoSolicitud? Campo(string? clave)
        => Campos.FirstOrDefault(c => c.Clave.Equals((clave ?? "").Trim(), StringComparison.OrdinalIgnoreCase));

    /// <summary>Nombre visible del campo. La foto del rostro no está entre los Campos pero tiene su
    /// propio nombre; cualquier otra clave se muestra tal cual.</summary>
    public static string Nombre(string? clave) => Campo(clave)?.Nombre ?? (string.Equals(clave, Rostro, StringComparison.OrdinalIgnoreCase) ? NombreRostro : clave ?? "");

    /// <summary>
    /// These are compile-time constants, so Campos can use them even though they are declared below
    /// it.
    /// </summary>
    private const string CampoTelefono = "TELEFONO";
    private const string CampoCorreo = "CORREO_ELECTRONICO";
    private const string CampoDireccion = "DIRECCION";
    private const string CampoBancario = "DATOS_BANCARIOS";
    private const string CampoEmergencia = "CONTACTO_EMERGENCIA";

    /// <summary>Estados válidos (32 entidades de SEPOMEX), tal cual los espera BriteVex.</summary>
    public static readonly IReadOnlyList<string> Estados =
    [
        "Aguascalientes", "Baja California", "Baja California Sur", "Campeche", "Chiapas",
        "Chihuahua", "Ciudad de México", "Coahuila de Zaragoza", "Colima", "Durango",
        "Estado de México", "Guanajuato", "Guerrero", "Hidalgo", "Jalisco", "Michoacán de Ocampo",
        "Morelos", "Nayarit", "Nuevo León", "Oaxaca", "Puebla", "Querétaro", "Quintana Roo",
        "San Luis Potosí", "Sinaloa", "Sonora", "Tabasco", "Tamaulipas", "Tlaxcala",
        "Veracruz de Ignacio de la Llave", "Yucatán", "Zacatecas",
    ];

    /// <summary>Teléfono a 10 dígitos (acepta un código de país 52 o 521 delante de 10 dígitos).
    /// null si no es válido.</summary>
    public static string? Diez(string? tel)
    {
        // Every non-digit is dropped first, so "(55) 1234-5678" and "+52 55 1234 5678" both reach
        // the length checks as plain digits.
        var d = new string((tel ?? "").Where(char.IsDigit).ToArray());

        // The 12-digit "52" case is tested first. For example "+52 1 55 1234 5678" gives 13 digits
        // starting "521" and becomes "5512345678". A 10-digit number that happens to start with 52
        // is left untouched.
        if (d.Length == 12 && d.StartsWith("52"))
        {
            d = d[2..];
        }
        else if (d.Length == 13 && d.StartsWith("521"))
        {
            d = d[3..];
        }

        // Any other length, including empty or null input, yields null. Callers use null as
        // "invalid".
        return d.Length != 10 ? null : d;
    }

    /// <summary>CLABE válida: 18 dígitos con el dígito verificador correcto
    /// (pesos 3-7-1 sobre los 17 primeros). La CLABE incluye los 3 dígitos del BANCO.</summary>
    public static bool ClabeValida(string? clabe)
    {
        // The pattern test rejects null and any length other than 18 before the digit test runs.
        if (clabe is not { Length: 18 } || !clabe.All(char.IsDigit))
        {
            return false;
        }

        // The weights cycle 3, 7, 1 over positions 0 to 16, so position 3 uses 3 again.
        int[] pesos = [3, 7, 1];
        var suma = 0;
        for (int i = 0; i < 17; i++)
        {
            // Multiplication and modulo share precedence and apply left to right, so each term is
            // (digit × weight) mod 10. For example, a digit 9 at weight 7 adds 63 mod 10 = 3.
            suma += (clabe[i] - '0') * pesos[i % 3] % 10;
        }

        // The check digit is what brings the sum up to the next multiple of ten. A sum of 94
        // expects 6, and a sum of 90 expects 0, because of the outer mod 10.
        return (10 - suma % 10) % 10 == clabe[17] - '0';
    }

    private static readonly Dictionary<string, string> BancosClabe = new Dictionary<string, string>
    {
        ["002"] = "Banamex", ["006"] = "Bancomext", ["009"] = "Banobras", ["012"] = "BBVA", ["014"] = "Santander",
        ["019"] = "Banjército", ["021"] = "HSBC", ["030"] = "Bajío", ["032"] = "IXE", ["036"] = "Inbursa",
        ["037"] = "Interacciones", ["042"] = "Mifel", ["044"] = "Scotiabank", ["058"] = "Banregio", ["059"] = "Invex",
        ["060"] = "Bansi", ["062"] = "Afirme", ["072"] = "Banorte", ["102"] = "ABC Capital", ["103"] = "América Monex",
        ["106"] = "Bank of America", ["108"] = "Tesorería de la Federación (Banxico)", ["110"] = "JPMorgan", ["112"] = "Banco Base",
    };

    /// <summary>Banco (de catálogo Banxico del SAT) a partir de los 3 dígitos iniciales de la CLABE.</summary>
    public static string Banco(string? clabe)
    {
        // Shorter or null input gives an empty code. The first three characters are not checked
        // for being digits.
        var codigo = (clabe ?? "").Length >= 3 ? clabe!.Substring(0, 3) : "";
        // A known prefix returns its mapped name. Any other three characters return "Banco " plus
        // the code, and an empty code returns the generic label.
        return BancosClabe.TryGetValue(codigo, out var n) ? n : codigo.Length == 3 ? $"Banco {codigo}" : "Institución bancaria";
    }

    /// <summary>Últimos 4 dígitos de la cuenta/CLABE (para mostrarla sin exponerla completa).</summary>
    public static string Ultimos4(string? s) => (s ?? "").Length <= 4 ? (s ?? "") : s![^4..];

    // ---- Normalización ----

    /// <summary>Deja un solo espacio entre palabras y recorta al máximo indicado.</summary>
    private static string NormalizarTexto(string? s, int max)
    {
        // The \s+ pass already turns newlines and runs of spaces into a single space, producing
        // one line of text.
        s = Regex.Replace((s ?? "").Normalize(NormalizationForm.FormC), "\\s+", " ");
        s = Regex.Replace(s, "[ \\t]+\\n|\\n[ \\t]+", " ").Trim();
        // The cut counts UTF-16 chars after trimming, so the result is at most max long.
        return s.Length <= max ? s : s[..max];
    }

    /// <summary>Para COMPARAR dos textos: sin acentos ni puntuación, en mayúsculas, solo letras y
    /// dígitos. Así una coma o un acento no hacen distinto el mismo dato.</summary>
    private static string NormalizarParaComparar(string? s)
    {
        // FormD splits accented letters into base letter plus combining mark, so the next loop can
        // drop the mark. For example "Juárez" becomes "JUAREZ" and "Ñ" becomes "N".
        var limpiar = (s ?? "").Trim().ToUpperInvariant().Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder();
        foreach (var c in limpiar)
        {
            // Spaces are removed too, so "Calle 5" and "Calle5" compare equal. "Av. Juárez #12"
            // reduces to "AVJUAREZ12".
            if (CharUnicodeInfo.GetUnicodeCategory(c) == UnicodeCategory.NonSpacingMark) continue; // acentos
            if (char.IsLetterOrDigit(c)) sb.Append(c);                                             // puntuación, comas, /, # fuera
        }
        return sb.ToString();
    }

    /// <summary>
    /// A missing key gives null, and every caller then treats null as empty input.
    /// </summary>
    private static string? V(IDictionary<string, string> d, string k)
        => d.TryGetValue(k, out var v) ? v : null;

    /// <summary>
    /// Devuelve el diccionario NORMALIZADO con los campos del dato, o el motivo por el que no
    /// aplica.
    /// </summary>
    public static (Dictionary<string, string>? Bueno, string? Error) Validar(string? campo, IDictionary<string, string> e)
    {
        // Exactly one element of the returned tuple is non-null. The error strings are shown to
        // the employee as they are.
        switch (Campo(campo)?.Clave)
        {
            case CampoTelefono:
            {
                var tel = Diez(V(e, "TELEFONO"));
                return tel != null
                    ? (new Dictionary<string, string> { ["TELEFONO"] = tel }, null)
                    : (null, "Indica un teléfono válido de 10 dígitos.");
            }
            case CampoCorreo:
            {
                var correo = NormalizarTexto(V(e, "CORREO"), 200).ToLowerInvariant().Replace(" ", "");
                // The pattern requires one "@" and a dot in the domain followed by at least two
                // characters that are neither whitespace nor "@".
                return Regex.IsMatch(correo, "^[^\\s@]+@[^\\s@]+\\.[^\\s@]{2,}$")
                    ? (new Dictionary<string, string> { ["CORREO"] = correo }, null)
                    : (null, "El correo no se lee válido.");
            }
            case CampoDireccion:
            {
                var calle = NormalizarTexto(V(e, "CALLE"), 180);
                var colonia = NormalizarTexto(V(e, "COLONIA"), 180);
                var municipio = NormalizarTexto(V(e, "MUNICIPIO"), 180);
                // The state is matched ignoring accents, case and punctuation, but the stored
                // value is always the canonical spelling from Estados. For example "ciudad de
                // mexico" stores "Ciudad de México", and no match stores "".
                var estado = Estados.FirstOrDefault(x => NormalizarParaComparar(x) == NormalizarParaComparar(V(e, "ESTADO"))) ?? "";
                // Only the digits count, so "C.P. 06600" gives "06600".
                var cp = new string((V(e, "CODIGO_POSTAL") ?? "").Where(char.IsDigit).ToArray());
                // All values are computed before validation; the checks then run in this order and
                // report only the first failure.
                if (calle.Length < 3) return (null, "Falta el nombre de la calle.");
                if (colonia.Length < 2) return (null, "Falta la colonia.");
                if (municipio.Length < 2) return (null, "Falta la alcaldía o municipio.");
                if (estado.Length == 0) return (null, "El estado no coincide con ninguno de la lista.");
                if (cp.Length != 5) return (null, "El código postal no se reconoció.");
                return (new Dictionary<string, string>
                {
                    ["CALLE"] = calle, ["COLONIA"] = colonia, ["MUNICIPIO"] = municipio, ["ESTADO"] = estado, ["CODIGO_POSTAL"] = cp,
                }, null);
            }
            case CampoBancario:
            {
                // Spaces or dashes in the input are accepted because only digits are kept. The
                // length message therefore comes before the checksum message.
                var clabe = new string((V(e, "CLABE") ?? "").Where(char.IsDigit).ToArray());
                if (clabe.Length != 18) return (null, "La CLABE debe tener 18 dígitos.");
                if (!ClabeValida(clabe)) return (null, "La CLABE no es válida: revisa los dígitos.");
                // CLABE4 is saved beside the full CLABE so that Texto can show the last four
                // digits without recomputing them.
                return (new Dictionary<string, string> { ["CLABE"] = clabe, ["CLABE4"] = Ultimos4(clabe) }, null);
            }
            case CampoEmergencia:
            {
                var nombre = NormalizarTexto(V(e, "CONTACTO_EMERGENCIA"), 120);
                var parentesco = NormalizarTexto(V(e, "CONTACTO_EMERGENCIA_RELACION"), 60);
                var tel = Diez(V(e, "TELEFONO"));
                // The name must contain at least three letters; digits and punctuation do not
                // count toward the three.
                if (nombre.Count(char.IsLetter) < 3) return (null, "Escribe el nombre de la persona.");
                if (tel == null) return (null, "El teléfono del contacto debe tener 10 dígitos.");
                var o = new Dictionary<string, string>
                {
                    ["CONTACTO_EMERGENCIA"] = nombre,
                    ["TELEFONO"] = tel,
                };

                // The relationship is optional. When it is empty, its key is left out entirely
                // rather than stored as "".
                if (parentesco.Length > 0)
                {
                    o["CONTACTO_EMERGENCIA_RELACION"] = parentesco;
                }

                return (o, null);
            }
            // A null, unknown or face-photo key ends here.
            default: return (null, "¿Qué dato quieres cambiar?");
        }
    }

    /// <summary>
    /// ¿El valor nuevo es el mismo que ya está guardado? Compara solo los campos que identifican
    /// el dato, normalizados.
    /// </summary>
    public static bool Igual(string campo, IReadOnlyDictionary<string, string> nuevo, IReadOnlyDictionary<string, string> actual)
    {
        // With no stored value, nothing counts as a repeat, so a first-time value is always
        // treated as a change.
        if (actual == null || actual.Count == 0) return false;
        switch (Campo(campo)?.Clave)
        {
            // Both sides go through Diez, so "+52 55…" equals "55…". Two invalid numbers both give
            // null and therefore compare equal.
            case CampoTelefono: return Diez(nuevo.GetValueOrDefault("TELEFONO")) == Diez(actual.GetValueOrDefault("TELEFONO"));
            case CampoCorreo: return ValorParaComparar(nuevo, "CORREO") == ValorParaComparar(actual, "CORREO");
            case CampoBancario: return ValorParaComparar(nuevo, "CLABE") == ValorParaComparar(actual, "CLABE");
            // Only the street, postal code and neighborhood are compared. A change in municipality
            // or state alone still reports equal. The address dictionary built by Actuales has no
            // COLONIA key, so that side reads as "".
            case CampoDireccion: return ValorParaComparar(nuevo, "CALLE") == ValorParaComparar(actual, "CALLE") && ValorParaComparar(nuevo, "CODIGO_POSTAL") == ValorParaComparar(actual, "CODIGO_POSTAL") && ValorParaComparar(nuevo, "COLONIA") == ValorParaComparar(actual, "COLONIA");
            // Compares the name and the phone only; the relationship does not affect the result.
            case CampoEmergencia: return ValorParaComparar(nuevo, "CONTACTO_EMERGENCIA") == ValorParaComparar(actual, "CONTACTO_EMERGENCIA") && Diez(nuevo.GetValueOrDefault("TELEFONO")) == Diez(actual.GetValueOrDefault("TELEFONO"));
            default: return false;
        }
    }

    /// <summary>Teléfono guardado, en grupos: 5512345678 → 551 234 5678.</summary>
    private static string TelFmt(string? t)
    {
        var d = Diez(t);
        // A number Diez rejects is returned as it was given, or as "" for null.
        return d == null ? t ?? "" : $"{d[..3]} {d[3..6]} {d[6..]}";
    }

    /// <summary>
    /// Texto legible de un dato guardado; con <paramref name="completo"/> la CLABE se muestra entera.
    /// </summary>
    public static string Texto(string campo, IReadOnlyDictionary<string, string> v, bool completo)
    {
        if (v == null || v.Count == 0) return "";
        string T(string k) => v.TryGetValue(k, out var x) ? x : "";
        switch (Campo(campo)?.Clave)
        {
            case CampoTelefono: return TelFmt(T("TELEFONO"));
            case CampoCorreo: return T("CORREO");
            case CampoDireccion:
            {
                var cp = T("CODIGO_POSTAL");
                // Empty parts are skipped so no doubled commas appear. For example a street
                // "Reforma 10" with only the state filled gives "Reforma 10, Jalisco", and a
                // postal code appends ", C.P. 44100".
                return string.Join(", ", new[] { T("CALLE"), T("COLONIA"), T("MUNICIPIO"), T("ESTADO") }.Where(x => x.Length > 0)) + (cp.Length > 0 ? ", C.P. " + cp : "");
            }
            case CampoBancario:
            {
                // Si no hay últimos 4 guardados, se toman de la CLABE.
                var clabe = T("CLABE");
                if (clabe.Length == 0) return "";
                // A missing or empty CLABE4 falls back to the last four digits of the stored
                // CLABE.
                var u4 = v.TryGetValue("CLABE4", out var c4) && c4.Length > 0 ? c4 : Ultimos4(clabe);
                return u4 + " · " + (completo ? clabe : "CLABE de " + Banco(clabe));
            }
            case CampoEmergencia:
                return T("CONTACTO_EMERGENCIA") + (T("CONTACTO_EMERGENCIA_RELACION").Length > 0 ? " (" + T("CONTACTO_EMERGENCIA_RELACION") + ")" : "") + (T("TELEFONO").Length > 0 ? ", Tel. " + TelFmt(T("TELEFONO")) : "");
            // For the face photo, the stored TEXTO entry is shown as it is; any other unknown key
            // renders empty.
            default: return string.Equals(campo, Rostro, StringComparison.OrdinalIgnoreCase) ? T("TEXTO") : "";
        }
    }

    /// <summary>
    /// Valores actuales de cada dato, agrupados por campo. Solo se incluyen los campos con algún
    /// valor; la cuenta bancaria solo si la CLABE tiene 18 dígitos.
    /// </summary>
    public static Dictionary<string, Dictionary<string, string>> Actuales(string? telefono, string? correo, DatosCpq? cpq, ContactoEmergencia? emergencia)
    {
        var r = new Dictionary<string, Dictionary<string, string>>();

        // This builds each field's dictionary from key/value pairs and adds the field only when at
        // least one value is non-blank. The values are trimmed.
        void Agregar(string campo, params (string Clave, string? Valor)[] kv)
        {
            // Blank values are dropped before ToDictionary. The keys passed in each call are
            // distinct, so the dictionary is built without duplicates.
            var d = kv.Where(x => !string.IsNullOrWhiteSpace(x.Valor)).ToDictionary(x => x.Clave, x => x.Valor!.Trim());
            if (d.Count > 0) r[campo] = d;
        }

        // A stored phone that Diez rejects is kept in its raw form rather than dropped.
        Agregar(CampoTelefono, ("TELEFONO", Diez(telefono) ?? telefono));
        Agregar(CampoCorreo, ("CORREO", correo));
        if (cpq != null)
        {
            // The address is built from the BriteVex record: Poblacion fills MUNICIPIO, and no
            // COLONIA value is added.
            Agregar(CampoDireccion, ("CALLE", cpq.Direccion), ("MUNICIPIO", cpq.Poblacion), ("ESTADO", cpq.Estado), ("CODIGO_POSTAL", cpq.CodigoPostal));
            var clabe = new string((cpq.Clabe ?? "").Where(char.IsDigit).ToArray());
            // Only the length is checked here, not the check digit, so any 18-digit stored account
            // appears.
            if (clabe.Length == 18)
            {
                Agregar(CampoBancario, ("CLABE", clabe), ("CLABE4", Ultimos4(clabe)));
            }
        }

        if (emergencia != null)
        {
            Agregar(CampoEmergencia, ("CONTACTO_EMERGENCIA", emergencia.Nombre), ("CONTACTO_EMERGENCIA_RELACION", emergencia.Parentesco), ("TELEFONO", emergencia.Telefono));
        }

        return r;
    }

    /// <summary>
    /// ¿El dato nuevo ya está en BriteVex? Cuenta bancaria: la misma CLABE de 18 dígitos.
    /// Dirección: el mismo código postal y una dirección que empieza con la calle nueva.
    /// </summary>
    public static bool YaEnBritevex(string campo, IReadOnlyDictionary<string, string> nuevo, DatosCpq? cpq)
    {
        if (cpq == null) return false;
        switch (Campo(campo)?.Clave)
        {
            case CampoBancario:
                // Normalization keeps letters and digits. The length test then makes sure only an
                // 18-character stored CLABE can count as present, even when both sides are empty.
                return TextoParaComparar(cpq.Clabe) == TextoParaComparar(nuevo.GetValueOrDefault("CLABE")) && TextoParaComparar(cpq.Clabe).Length == 18;
            case CampoDireccion:
            {
                var calle = TextoParaComparar(nuevo.GetValueOrDefault("CALLE"));
                var direccion = TextoParaComparar(cpq.Direccion);
                return TextoParaComparar(cpq.CodigoPostal) == TextoParaComparar(nuevo.GetValueOrDefault("CODIGO_POSTAL"))
                    && direccion.Length > 0
                    && direccion.StartsWith(calle.Length > 12 ? calle.Substring(0, 12) : calle);
            }
            default: return false;
        }
    }

    /// <summary>Valor de la clave, normalizado para comparar ("" si no está).</summary>
    internal static string ValorParaComparar(IReadOnlyDictionary<string, string> d, string k)
        => NormalizarParaComparar(d.TryGetValue(k, out var v) ? v : "");

    /// <summary>Texto normalizado para comparar.</summary>
    internal static string TextoParaComparar(string? s) => NormalizarParaComparar(s);
}
