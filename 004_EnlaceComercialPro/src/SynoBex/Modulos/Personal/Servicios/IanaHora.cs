/*
 * Time zones of the work centres by IANA name (written from CentrosTrabajoController): a blank zone is
 * allowed (the centre keeps none) and any other must be a zone the system knows; the local time of a
 * zone, or the server's when it has none.
 */
namespace SynoBex.Modulos.Personal;

public static class IanaHora
{
    public static bool PerteneceAlCatalogo(string? zona) =>
        string.IsNullOrWhiteSpace(zona) || TimeZoneInfo.TryFindSystemTimeZoneById(zona.Trim(), out _);

    public static DateTime AhoraEn(string? zona) =>
        !string.IsNullOrWhiteSpace(zona) && TimeZoneInfo.TryFindSystemTimeZoneById(zona.Trim(), out var tz)
            ? TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, tz)
            : DateTime.Now;
}
