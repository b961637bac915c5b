/*
 * Turns browser Content-Security-Policy reports into script violations for logging.
 * ViolacionesDeScript sends the parsed JSON through Reportes, which unwraps the classic csp-report
 * object, the newer body object or an array of either. It then reads each field with Campo, which
 * tries camelCase and hyphenated names in turn, and keeps only script-src directives. Recortar
 * caps a raw body and ParaLog shapes a violation for the log; both work on their own and need no
 * other call first.
 */
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// =============================================================================
// REGLAS PURAS de la telemetría de la CSP (Content-Security-Policy) del Portal.
//
// Esta clase es el contrato de la pieza de identidad: la clave que identifica
// una violación, la extracción de las violaciones de script de un reporte, el
// recorte del cuerpo y la proyección del reporte que se guarda en el log.
//
// Son funciones puras a propósito, sin estado ni dependencias, para poder
// probarlas y razonar sobre ellas por separado.
// =============================================================================

/// <summary>
/// Violación CSP de script extraída de un reporte del navegador. `Clave` identifica
/// la violación, de modo que un mismo reporte repetido se cuenta una sola vez.
/// </summary>
public sealed record ViolacionCsp(
    string Directiva, string Bloqueado, string Archivo, string Linea, string Columna, string Muestra)
{
    /// <summary>
    /// The key leaves out Muestra, so reports that differ only in their sample share one key; for
    /// example ("script-src","eval","app.js","10","5",…) gives "script-src|eval|app.js|10|5", and
    /// empty fields leave adjacent pipes.
    /// </summary>
    public string Clave => $"{Directiva}|{Bloqueado}|{Archivo}|{Linea}|{Columna}";
}

public static class ReglasReporteCsp
{
    /// <summary>Tope de violaciones distintas que se recuerdan.</summary>
    public const int MaxDistintas = 4000;

    /// <summary>Tope del cuerpo crudo que se acepta de un reporte; lo que sobre se corta.</summary>
    public const int MaxBytesCuerpo = 32768;

    /// <summary>Corta el cuerpo crudo al tope; devuelve el original si cabe.</summary>
    public static string Recortar(string cuerpo) =>
        cuerpo.Length > MaxBytesCuerpo ? cuerpo[..MaxBytesCuerpo] : cuerpo;

    /// <summary>
    /// Extrae las violaciones de script de un reporte ya separado de su envoltorio:
    /// sirve tanto a la forma antigua (`csp-violation-report`) como a la nueva
    /// (`csp-violation`), cuyos campos llegan en `body`.
    /// </summary>
    public static List<ViolacionCsp> ViolacionesDeScript(JsonElement root)
    {
        var resultado = new List<ViolacionCsp>();
        // A single body can hold several reports, for example an array, so each one is filtered
        // separately.
        foreach (var r in Reportes(root))
        {
            // Inline o eval: el bloqueado viene como token (no hay URI a la que
            // agarrarse), así que se registra igual.
            var directiva = Campo(r, "effectiveDirective", "effective-directive",
                                  "violatedDirective", "violated-directive");
            // The prefix test keeps script-src, script-src-elem and script-src-attr, and drops a
            // missing directive or any other kind such as style-src.
            if (string.IsNullOrEmpty(directiva) ||
                !directiva.StartsWith("script-src", StringComparison.OrdinalIgnoreCase)) continue;
            // Any field that is missing becomes an empty string, and ParaLog later shows an empty
            // Bloqueado as "inline".
            resultado.Add(new ViolacionCsp(
                directiva,
                Campo(r, "blockedURL", "blocked-uri", "blockedURI", "blocked-url"),
                Campo(r, "sourceFile", "source-file"),
                Campo(r, "lineNumber", "line-number"),
                Campo(r, "columnNumber", "column-number"),
                Campo(r, "sample", "script-sample")));
        }
        // The list is empty when nothing matched or when the root is neither an object nor an
        // array.
        return resultado;
    }

    /// <summary>Proyección de una violación al registro: `Bloqueado` vacío se anota como inline y la muestra se corta a tamaño.</summary>
    public static (string Bloqueo, string Muestra) ParaLog(ViolacionCsp v) =>
        (string.IsNullOrEmpty(v.Bloqueado) ? "inline" : v.Bloqueado,
         v.Muestra.Length > 200 ? v.Muestra[..200] : v.Muestra);

    /// <summary>Primer nombre de campo presente en el reporte; si no hay ninguno, vacío.</summary>
    public static string Campo(JsonElement e, params string[] nombres)
    {
        // A non-object element, such as a number inside an array, gives "" for every field, so it
        // never passes the directive filter.
        if (e.ValueKind != JsonValueKind.Object) return "";
        // Names are tried in the order given, and the first one present wins even if its value is
        // empty; non-string values are turned into text, so a lineNumber of 42 becomes "42".
        foreach (var n in nombres)
            if (e.TryGetProperty(n, out var v))
                return v.ValueKind == JsonValueKind.String ? (v.GetString() ?? "")
                                                          : v.ToString();
        return "";
    }

    /// <summary>
    /// Aplana el cuerpo JSON en una secuencia de reportes, tanto si vino envuelto
    /// en un array (forma `report-to`) como si es un único objeto. Cualquier otro
    /// tipo de valor no produce reportes.
    /// </summary>
    public static IEnumerable<JsonElement> Reportes(JsonElement root)
    {
        // A csp-report wrapper takes precedence, so any body or other keys beside it are ignored.
        if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("csp-report", out var cr))
        {
            yield return cr;                  // forma clásica report-uri
            yield break;
        }
        // In the newer single-report form, only the body object is passed on and its envelope is
        // dropped.
        if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("body", out var body))
            yield return body;                // forma nueva: body con los campos
        else if (root.ValueKind == JsonValueKind.Array)
            foreach (var x in root.EnumerateArray())
            {
                // Array elements without a body are yielded as they are, including non-objects,
                // which Campo then reads as empty.
                if (x.ValueKind == JsonValueKind.Object && x.TryGetProperty("body", out var b)) yield return b;
                else yield return x;          // report-to envía array
            }
        else if (root.ValueKind == JsonValueKind.Object)
            yield return root;
    }
}
