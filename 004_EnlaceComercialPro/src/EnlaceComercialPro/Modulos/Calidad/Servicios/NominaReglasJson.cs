/*
 * Readers of the payroll rules' JSON that AsistenciaController's ReglasYPermutas piece calls, written from that
 * caller: the supervisors stored on a rule (EncargadosJson, written by that part as
 * {"encargados":[ids]} or, when added to, as a comma list) and an int setting of a JSON object.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Calidad.Servicios;

internal static class NominaReglasEncargados
{
    public static List<int> LeerEncargadosIds(string? json)
    {
        if (string.IsNullOrWhiteSpace(json)) return new();
        var t = json.Trim();
        if (t.StartsWith('{'))
        {
            try
            {
                using var doc = JsonDocument.Parse(t);
                if (doc.RootElement.TryGetProperty("encargados", out var a) && a.ValueKind == JsonValueKind.Array)
                    return a.EnumerateArray().Where(x => x.ValueKind == JsonValueKind.Number && x.TryGetInt32(out _))
                        .Select(x => x.GetInt32()).Distinct().ToList();
            }
            catch (JsonException) { }
            return new();
        }
        return t.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Select(x => int.TryParse(x, out var n) ? n : (int?)null).Where(x => x != null).Select(x => x!.Value).Distinct().ToList();
    }
}

internal static class NominaConfigLector
{
    /// <summary>Entero de la propiedad (número o texto numérico); si falta o no lo es, el valor por defecto.</summary>
    public static int Int(JsonElement obj, string clave, int porDefecto)
    {
        if (obj.ValueKind != JsonValueKind.Object || !obj.TryGetProperty(clave, out var v)) return porDefecto;
        if (v.ValueKind == JsonValueKind.Number && v.TryGetInt32(out var n)) return n;
        if (v.ValueKind == JsonValueKind.String && int.TryParse(v.GetString(), out n)) return n;
        return porDefecto;
    }
}
