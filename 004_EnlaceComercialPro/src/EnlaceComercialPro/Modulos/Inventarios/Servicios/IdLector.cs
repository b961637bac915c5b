/*
 * Reads one numeric field at the root of a JSON body (ProductosAyudasServicio: the bridge's
 * product answer). Written from its caller.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class IdLector
{
    /// <summary>The root field as a double (a number or a numeric string); null when the body or the field can't be read.</summary>
    public static double? LeerDoubleCampoRaiz(string? json, string campo)
    {
        try
        {
            using var doc = JsonDocument.Parse(json ?? "");
            if (doc.RootElement.ValueKind != JsonValueKind.Object) return null;
            foreach (var p in doc.RootElement.EnumerateObject())
            {
                if (!string.Equals(p.Name, campo, StringComparison.OrdinalIgnoreCase)) continue;
                if (p.Value.ValueKind == JsonValueKind.Number) return p.Value.GetDouble();
                if (p.Value.ValueKind == JsonValueKind.String
                    && double.TryParse(p.Value.GetString(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d))
                    return d;
                return null;
            }
        }
        catch (JsonException) { }
        return null;
    }
}
