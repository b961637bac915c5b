/*
 * Holds the fixed list of time zones a user may pick, maps IANA names to the Windows Ids in that
 * list, and turns a stored Id into an offset or a local time. Every lookup trims its input and
 * goes through Zona, which returns null for an empty, unknown or unavailable Id. OffsetMin and
 * Ahora then fall back to the computer's own zone.
 */
using System;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ZonasHorarias
{
    // Catálogo ordenado (orden de despliegue del selector). El Id vacío = usar la zona de la computadora.
    public static readonly (string Id, string Nombre)[] Lista =
    {
        ("", "Tiempo de la computadora (México)"),
        ("Central Standard Time (Mexico)", "México centro (horario estándar)"),
        ("Mountain Standard Time (Mexico)", "México noreste (horario estándar)"),
        ("US Mountain Standard Time", "México noroeste (horario estándar)"),
        ("Pacific Standard Time (Mexico)", "México pacífico (horario estándar)"),
        ("Romance Standard Time", "Europa central (horario estándar)"),
        ("SA Pacific Standard Time", "Colombia (horario estándar)"),
        ("Pacific SA Standard Time", "Chile (horario estándar)")
    };

    /// <summary>
    /// Lookups ignore case, and several IANA names share one Windows Id, so IanaDe can return more
    /// than one name.
    /// </summary>
    public static readonly System.Collections.Generic.IReadOnlyDictionary<string, string> PorIana =
        new System.Collections.Generic.Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase)
        {
            ["America/Mexico_City"] = "Central Standard Time (Mexico)",
            ["Universal"] = "Central Standard Time (Mexico)",
            ["Mexico/General"] = "Central Standard Time (Mexico)",
            ["America/Monterrey"] = "Mountain Standard Time (Mexico)",
            ["America/Matamoros"] = "Mountain Standard Time (Mexico)",
            ["America/Chihuahua"] = "Mountain Standard Time (Mexico)",
            ["America/Mazatlan"] = "Mountain Standard Time (Mexico)",
            ["America/Ojinaga"] = "Mountain Standard Time (Mexico)",
            ["America/Santa_Isabel"] = "Pacific Standard Time (Mexico)",
            ["America/Tijuana"] = "Pacific Standard Time (Mexico)",
            ["Mexico/BajaNorte"] = "Pacific Standard Time (Mexico)",
            ["America/Hermosillo"] = "US Mountain Standard Time",
            ["America/Bogota"] = "SA Pacific Standard Time",
            ["America/Santiago"] = "Pacific SA Standard Time",
            ["Europe/Madrid"] = "Romance Standard Time",
        };

    // true si el Id guardado pertenece al catálogo (si no, se usa la zona de la computadora).
    public static bool EsValida(string id)
        => Lista.Any(z => z.Id == (id ?? "").Trim());

    /// <summary>
    /// For an unknown Id, FirstOrDefault yields a default tuple whose Nombre is null, so the result
    /// is an empty string. An empty Id matches the first entry.
    /// </summary>
    public static string Nombre(string id)
        => Lista.FirstOrDefault(z => z.Id == (id ?? "").Trim()).Nombre ?? "";

    // Resuelve la zona guardada; null/vacío/inválida devuelve null (zona de la computadora).
    public static TimeZoneInfo? Zona(string id)
    {
        // The empty Id is valid in the list but still returns null here, which callers read as the
        // computer's zone. The try covers Ids that the host system does not have.
        if (string.IsNullOrWhiteSpace(id) || !EsValida(id)) return null;
        try { return TimeZoneInfo.FindSystemTimeZoneById(id.Trim()); }
        catch { return null; }
    }

    // Id de Windows correspondiente a una zona IANA; null si no se reconoce.
    public static string? DesdeIana(string iana)
    {
        return string.IsNullOrWhiteSpace(iana)
            ? null
            : PorIana.TryGetValue(iana.Trim(), out var windowsId) ? windowsId : null;
    }

    // Equivalentes IANA conocidos de una zona de Windows.
    public static string[] IanaDe(string zonaId)
        => PorIana.Where(kv => kv.Value == (zonaId ?? "").Trim()).Select(kv => kv.Key).ToArray();

    /// <summary>
    /// SpecifyKind forces the instant to be read as UTC even when the caller passes an Unspecified
    /// value. For example, a zone six hours behind UTC gives -360.
    /// </summary>
    public static int OffsetMin(string zonaId, DateTime? utc = null)
        => (int)(Zona(zonaId) ?? TimeZoneInfo.Local)
                .GetUtcOffset(DateTime.SpecifyKind(utc ?? DateTime.UtcNow, DateTimeKind.Utc)).TotalMinutes;

    /// <summary>
    /// Without a resolved zone, the current time comes from DateTime.Now, which is already local,
    /// so ToLocalTime leaves it unchanged.
    /// </summary>
    public static DateTime Ahora(string zonaId, DateTime? utc = null)
    {
        var zona = Zona(zonaId);
        var hora = zona != null
            ? TimeZoneInfo.ConvertTimeFromUtc(utc ?? DateTime.UtcNow, zona)
            : (utc ?? DateTime.Now).ToLocalTime();
        // Marking the result Unspecified stops later conversions from treating it as the machine's
        // local time.
        return DateTime.SpecifyKind(hora, DateTimeKind.Unspecified);
    }
}
