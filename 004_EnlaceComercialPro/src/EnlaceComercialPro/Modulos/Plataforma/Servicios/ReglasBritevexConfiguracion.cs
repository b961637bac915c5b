/*
 * Pure helpers for the BriteVex editor: they flag internal parameter keys, decide whether a search
 * is specific enough, parse ID lists from CSV or JSON, validate the SDK module list and build
 * capped audit and error texts. No member keeps mutable state. The module parser falls back to
 * ModulosSdkPorOmision, and DetalleParametro passes its text through Recortar so every audit line
 * stays within 250 characters.
 */
using System.Text.Json;
using EnlaceSuite.Shared;
using SharedPrefijos = EnlaceSuite.Shared.ConfiguracionPrefijos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del editor BriteVex — sin HTTP, sin BD: validación y armado de
/// IDs de módulos SDK.
/// </summary>
public static class ReglasBritevexConfiguracion
{
    /// <summary>
    /// Lookups ignore case, so an internal key is caught whatever casing the caller sends.
    /// </summary>
    public static readonly HashSet<string> LlavesInternasEng = new(StringComparer.OrdinalIgnoreCase)
    {
        SharedPrefijos.CeaEmpSede, SharedPrefijos.CeaEmpUsuario,
        SharedPrefijos.CeaEmpPassword, SharedPrefijos.CeaUsePostgreSQL,
        "LlaveInterna5", "LlaveInterna6", "LlaveInterna7", "LlaveInterna8",
        "LlaveInterna9", "LlaveInterna10", "LlaveInterna11",
    };

    /// <summary>Lo que BriteVex usa sin que nadie lo haya configurado.</summary>
    public static readonly IReadOnlyList<int> ModulosSdkPorOmision = new[]
        { 158, 21, 967, 155 };

    public const int TopParametros = 5000;

    /// <summary>
    /// Null becomes an empty string so that Contains is never called with null.
    /// </summary>
    public static bool EsLlaveInterna(string llave) => LlavesInternasEng.Contains(llave ?? "");

    /// <summary>
    /// Any one of three inputs is enough: a positive module id, a non-blank ID list, or a search of
    /// at least 3 characters after trimming; " ab " trims to 2 characters and does not count.
    /// </summary>
    public static bool BusquedaSuficiente(string? search, int? moduleId, string? idsCsv)
        => moduleId is > 0 || !string.IsNullOrWhiteSpace(idsCsv) || (search?.Trim().Length ?? 0) >= 3;

    /// <summary>
    /// Same 3-character rule as the search part of BusquedaSuficiente.
    /// </summary>
    public static bool TieneBusqueda(string? search) => (search?.Trim().Length ?? 0) >= 3;

    /// <summary>
    /// Non-numeric and non-positive entries are dropped, each duplicate keeps its first position,
    /// and at most 200 IDs are returned; "5, x,5,0,7" gives [5, 7].
    /// </summary>
    public static long[] ParsearIds(string? idsCsv)
        => (idsCsv ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(s => long.TryParse(s.Trim(), out var n) ? n : -1)
            .Where(n => n > 0).Distinct().Take(200).ToArray();

    /// <summary>Lee la lista de módulos SDK como JSON; si no se puede leer, devuelve los de por omisión.</summary>
    public static List<int> ParsearModulosSdk(string? valor)
    {
        // Blank input becomes an empty array, so it yields an empty list rather than the defaults;
        // a bare "158,21" is wrapped as "[158,21]".
        var v = string.IsNullOrWhiteSpace(valor) ? "[]" : valor.Trim();
        if (!v.StartsWith("[")) v = $"[{v}]";
        // Any deserialize failure, such as "abc", returns a fresh copy of the defaults; the
        // literal null deserializes to null and becomes an empty list.
        try { return JsonSerializer.Deserialize<List<int>>(v) ?? new List<int>(); }
        catch { return ModulosSdkPorOmision.ToList(); }
    }

    /// <summary>Devuelve el mensaje de error o null si el arreglo es válido (dedup en ids).</summary>
    public static string? ValidarListaSdk(List<int>? moduleIds, out List<int> ids)
    {
        // ids is assigned on every path, errors included, so callers can read it after a failure.
        ids = new List<int>();
        if (moduleIds == null) return "ModuleIds es requerido (arreglo de enteros)";
        // Duplicates are removed before the count check, so 250 entries with 150 distinct values
        // pass; any zero or negative value fails.
        ids = moduleIds.Distinct().ToList();
        if (ids.Count > 200 || ids.Any(i => i <= 0)) return "Máx. 200 IDs y solo números positivos";
        return null;
    }

    public static string MensajeDesconocidos(IEnumerable<int> desconocidos)
        => $"IDs que no existen como módulos SDK BriteVex: {string.Join(", ", desconocidos)}";

    public static string MensajeLlaveInterna(string llave)
        => $"La llave interna '{llave}' no se edita aquí (la usa el asistente); se hace en Acceso y Competencias";

    /// <summary>Una descripción corta por llave.</summary>
    public static string DetalleParametro(string llave, long id, string? valorAntes,
        string? valorNuevo, bool? ocultoAntes, bool ocultoNuevo)
    {
        // Null values print as empty quotes, and a null previous hidden flag prints as "no".
        var d = $"{llave} (Param {id}): '{valorAntes ?? ""}' → '{valorNuevo ?? ""}' · oculto {(ocultoAntes == true ? "sí" : "no")} → {(ocultoNuevo ? "sí" : "no")}";
        return Recortar(d);
    }

    /// <summary>
    /// Strings longer than 250 characters become the first 249 characters plus an ellipsis, 250 in
    /// total.
    /// </summary>
    public static string Recortar(string s)
        => s.Length <= 250 ? s : s.Substring(0, 249) + "…";
}
