/*
 * Sections of the versioned parameters kept as JSON (NominaConfig.RegionalAutoJson), written from
 * their caller (AsistenciaController.CfgManualAsync): the request company's scope of a section, the
 * part of the stored JSON that holds a section for that scope (the company's own entry, else the
 * shared one), and whether a stored part is valid for the shape a preset factory makes.
 */
using System.Text.Json;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ParametrosControlService
{
    /// <summary>Alcance de la sección para la empresa de la petición ("" = el compartido).</summary>
    public static string TenantSeccion(HttpContext ctx, string seccion) => ctx.GetEmpresaId() ?? "";

    /// <summary>
    /// El objeto que guarda <paramref name="seccion"/> para el alcance: la entrada de la empresa
    /// (<c>{"&lt;alcance&gt;":{"&lt;seccion&gt;":...}}</c>) si la tiene, si no la raíz si la tiene; null si ninguna.
    /// </summary>
    public static string? GetInScope(string? json, string seccion, string scope)
    {
        if (string.IsNullOrWhiteSpace(json)) return null;
        try
        {
            using var doc = JsonDocument.Parse(json);
            var root = doc.RootElement;
            if (root.ValueKind != JsonValueKind.Object) return null;
            if (!string.IsNullOrEmpty(scope) && root.TryGetProperty(scope, out var s)
                && s.ValueKind == JsonValueKind.Object && s.TryGetProperty(seccion, out _))
                return s.GetRawText();
            return root.TryGetProperty(seccion, out _) ? root.GetRawText() : null;
        }
        catch (JsonException) { return null; }
    }

    /// <summary>
    /// Válido si es un objeto JSON y cada sección objeto que guarda se lee con la forma que da la
    /// fábrica.
    /// </summary>
    public static bool IsValid<T>(string? json, string tipo, Func<T> factory)
    {
        if (string.IsNullOrWhiteSpace(json)) return false;
        var forma = factory()?.GetType() ?? typeof(T);
        var opciones = new JsonSerializerOptions { PropertyNameCaseInsensitive = true };
        try
        {
            using var doc = JsonDocument.Parse(json);
            if (doc.RootElement.ValueKind != JsonValueKind.Object) return false;
            foreach (var p in doc.RootElement.EnumerateObject())
                if (p.Value.ValueKind == JsonValueKind.Object)
                    JsonSerializer.Deserialize(p.Value.GetRawText(), forma, opciones);
            return true;
        }
        catch (JsonException) { return false; }
    }
}
