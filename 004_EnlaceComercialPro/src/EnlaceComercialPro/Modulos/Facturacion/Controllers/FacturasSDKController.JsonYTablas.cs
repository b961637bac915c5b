/*
 * Supplies the invoicing controller's JSON request-field readers and the static lookup tables it
 * shares across requests. _jsonStr and _jsonBool read one named property from a request body and
 * return "" or false rather than throwing, so callers need no null or type checks. The tables are
 * static and therefore process-wide: the two concurrent dictionaries tolerate parallel writers,
 * while the dictionary and sets are filled once at type initialization.
 */
using System.Collections.Concurrent;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    // ─────────────────────────────────────────────────────────────────────────
    // Helpers _json*
    // ─────────────────────────────────────────────────────────────────────────

    private static string _jsonStr(string n, ref JsonElement b)
    {
        // TryGetProperty throws on non-object elements, so the ValueKind check must come first. A
        // missing key, number, null or non-object body all give "", so an empty result can't tell
        // absence from an empty string.
        JsonElement v;
        if (b.ValueKind == JsonValueKind.Object && b.TryGetProperty(n, out v) && v.ValueKind == JsonValueKind.String)
            return v.GetString() ?? "";
        return "";
    }

    private static bool _jsonBool(string n, ref JsonElement b)
    {
        JsonElement v;
        // Only the JSON literal true counts; the string "true", the number 1, null or a missing
        // key all return false.
        if (b.ValueKind != JsonValueKind.Object || !b.TryGetProperty(n, out v)) return false;
        return v.ValueKind == JsonValueKind.True;
    }

    /// <summary>
    /// Three candidate locations for the PDF tool, held in this array order.
    /// </summary>
    private static readonly string[] _wkhtmltopdfCandidatos = new[] { nsj.dltz(9309), nsj.dltz(9310), nsj.dltz(9311) };

    /// <summary>
    /// Shared by all requests, so the concurrent type lets parallel stampings add and remove keys
    /// without an explicit lock.
    /// </summary>
    private static readonly ConcurrentDictionary<string, DateTime> _timbradoEnCurso = new();

    /// <summary>
    /// Both the regime keys and each inner set compare with OrdinalIgnoreCase, so lookups ignore
    /// the casing of regime or use codes. A regime not listed has no entry at all.
    /// </summary>
    private static readonly Dictionary<string, HashSet<string>> _usoCfdiPorRegimen =
        new Dictionary<string, HashSet<string>>(StringComparer.OrdinalIgnoreCase)
        {
            [nsj.dltz(11626)] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { nsj.dltz(11637) },
            [nsj.dltz(12950)] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
                nsj.dltz(22206),nsj.dltz(26369),nsj.dltz(26370),nsj.dltz(26371),nsj.dltz(26372),
                nsj.dltz(26373),nsj.dltz(26374),nsj.dltz(26375),nsj.dltz(26376),nsj.dltz(26377),
                nsj.dltz(26378),nsj.dltz(11637),nsj.dltz(26379)
            },
            [nsj.dltz(26380)] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { nsj.dltz(22206),nsj.dltz(11637) },
            [nsj.dltz(26381)] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { nsj.dltz(22206),nsj.dltz(26372),nsj.dltz(11637) },
            [nsj.dltz(26382)] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { nsj.dltz(22206),nsj.dltz(11637) },
        };

    /// <summary>
    /// Also case-insensitive, and it overlaps with several per-regime codes above.
    /// </summary>
    private static readonly HashSet<string> _usoCfdiGenericosOK =
        new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            nsj.dltz(26383),nsj.dltz(26384),nsj.dltz(11827),nsj.dltz(26385),nsj.dltz(26386),
            nsj.dltz(26387),nsj.dltz(26388),nsj.dltz(26389),nsj.dltz(26390),nsj.dltz(26391),
            nsj.dltz(26392),nsj.dltz(26369),nsj.dltz(26370),nsj.dltz(26371),nsj.dltz(26372),
            nsj.dltz(26373),nsj.dltz(26374),nsj.dltz(26375),nsj.dltz(26376),nsj.dltz(26377),
            nsj.dltz(26378),nsj.dltz(11637)
        };

    /// <summary>
    /// Concurrent, since several requests may fill or read cached catalog text at once.
    /// </summary>
    private static readonly ConcurrentDictionary<string, string> _catalogoSatCache = new();
    /// <summary>
    /// Catalog names are matched ignoring case.
    /// </summary>
    private static readonly HashSet<string> _catalogosValidos =
        new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            nsj.dltz(26393),nsj.dltz(26394),nsj.dltz(26395),nsj.dltz(26396),nsj.dltz(12066),nsj.dltz(26397),nsj.dltz(26398)
        };
}
