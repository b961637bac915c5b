/*
 * Turns an incoming list of tabs into at most Max entries, each with a valid address, a cleaned
 * name and an allowed icon, and reads or writes that configuration as JSON. Leer parses a document
 * leniently into raw Pestana values and passes them through Normalizar, so parsed lists and
 * caller-supplied lists go through the same checks. Unusable input falls back to an active start
 * tab with no fixed tabs.
 */
using System.Text.Json;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Pestañas fijas declaradas para el encuadre (hasta 5): validación, limpieza de
/// nombre e icono y lectura/escritura en JSON.
/// </summary>
public static class PestanasFijas
{
    public const int Max = 5;

    private static readonly Regex SchemeRegex = new(@"^[a-z][a-z0-9+.-]*://", RegexOptions.IgnoreCase);
    private static readonly Regex IconoRegex = new(@"^[A-Za-z0-9_-]+$", RegexOptions.IgnoreCase);

    /// <summary>Valida una URL: no vacía, con esquema y sin el fragmento no permitido.</summary>
    public static bool UrlValida(string u)
    {
        if (string.IsNullOrWhiteSpace(u) || !SchemeRegex.IsMatch(u)) return false;
        return u.IndexOf("javascript:", StringComparison.OrdinalIgnoreCase) < 0;
    }

    /// <summary>Nombre operativo legible: retira markup y caracteres de control y limita longitud.</summary>
    public static string NombreLimpio(string? t)
    {
        var sinTags = new System.Text.StringBuilder();
        foreach (var ch in (t ?? "").Trim())
        {
            // Control characters and angle brackets are dropped, not replaced, so "<b>Ventas</b>"
            // becomes "bVentas/b".
            if (!char.IsControl(ch) && ch != '<' && ch != '>') sinTags.Append(ch);
        }
        var limpio = Regex.Replace(sinTags.ToString(), @"[\u0000-\u001F\u007F]", " ").Trim();
        if (limpio.Length > 128) limpio = limpio[..128].TrimEnd();
        return limpio.Length == 0 ? "Pestaña" : limpio;
    }

    /// <summary>Icono limpio: nulo/vacío o con caracteres no permitidos → icono por defecto.</summary>
    public static string IconoLimpio(string? i)
    {
        if (string.IsNullOrWhiteSpace(i)) return "$BI:17575";
        // The trimmed value is both tested and returned; any character other than a letter, digit,
        // underscore or hyphen, as in "mi icono", gives the default.
        return IconoRegex.IsMatch(i.Trim()) ? i.Trim() : "$BI:17575";
    }

    /// <summary>Normaliza una lista entrante: dedupe por URL, limpia nombre/icono y limita a <see cref="Max"/>.</summary>
    public static Config Normalizar(bool inicio, IEnumerable<Pestana>? entrada)
    {
        var urls = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var lista = new List<Pestana>();
        foreach (var p in entrada ?? Enumerable.Empty<Pestana>())
        {
            if (p is null || !UrlValida(p.U) || !urls.Add(p.U)) continue;
            lista.Add(new Pestana(p.U, NombreLimpio(p.T), IconoLimpio(p.I)));
            if (lista.Count == Max) break;
        }
        return new Config(inicio, lista);
    }

    public static string Serializar(Config c) => JsonSerializer.Serialize(
        new { Inicio = c.Inicio, Lista = c.Lista.Select(x => new { U = x.U, T = x.T, I = x.I }) });

    /// <summary>Lee el JSON de configuración. Tolerante: JSON vacío o inválido → inicio activo y sin pestañas fijas.</summary>
    public static Config Leer(string? json)
    {
        if (string.IsNullOrWhiteSpace(json)) return new Config(true, []);
        try
        {
            using var doc = JsonDocument.Parse(json);
            var raiz = doc.RootElement;
            if (raiz.ValueKind != JsonValueKind.Object) return new Config(true, []);

            // The start tab stays active unless Inicio is present and is literally JSON false; a
            // missing key, true or the string "false" all give true.
            var inicio = !raiz.TryGetProperty("Inicio", out var vi) || vi.ValueKind != JsonValueKind.False;
            var lista = new List<Pestana>();
            if (raiz.TryGetProperty("Lista", out var vl) && vl.ValueKind == JsonValueKind.Array)
            {
                foreach (var e in vl.EnumerateArray())
                {
                    // Non-object elements and missing or non-string values become empty strings,
                    // and an empty address then fails UrlValida inside Normalizar, so those
                    // entries are dropped.
                    lista.Add(new Pestana(Prop(e, "U"), Prop(e, "T"), Prop(e, "I")));
                }
            }
            return Normalizar(inicio, lista);
        }
        catch (JsonException)
        {
            return new Config(true, []);
        }
    }

    private static string Prop(JsonElement e, string k)
        => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String
            ? v.GetString() ?? ""
            : "";

    /// <summary>Una pestaña declarada: dirección (única identidad), nombre y icono limpios.</summary>
    public sealed record Pestana(string U, string T, string I);

    /// <summary>Configuración declarada de encuadre: pestaña inicial y hasta cinco pestañas.</summary>
    public sealed record Config(bool Inicio, List<Pestana> Lista);
}
