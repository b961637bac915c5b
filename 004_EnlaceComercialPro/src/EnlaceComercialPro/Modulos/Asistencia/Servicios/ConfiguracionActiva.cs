/*
 * The active settings section that AsistenciaController.ReglasYPermutas.cs reads out of the module's settings
 * JSON (NominaConfig.RegionalAutoJson), written from that caller: the section's JSON, "{}" when the
 * settings lack it.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

internal static class ConfiguracionActiva
{
    public static string Interpretar(string? ra, string seccion) => Interpretar(ra, seccion, out _);

    public static string Interpretar(string? ra, string seccion, out bool hallada)
    {
        hallada = false;
        if (string.IsNullOrWhiteSpace(ra)) return "{}";
        try
        {
            using var doc = JsonDocument.Parse(ra);
            if (doc.RootElement.ValueKind == JsonValueKind.Object && doc.RootElement.TryGetProperty(seccion, out var s))
            {
                hallada = true;
                return s.GetRawText();
            }
        }
        catch (JsonException) { }
        return "{}";
    }
}
