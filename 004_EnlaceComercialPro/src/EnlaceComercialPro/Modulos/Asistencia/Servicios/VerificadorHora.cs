/*
 * Grades a tablet's time report against the portal's zone. Checks run in a fixed order and the
 * first failure wins: missing report, report older than Vigencia, zone mismatch, offset mismatch
 * when no zone was sent, and finally clock drift beyond ToleranciaRelojSeg. Only a mismatch on a
 * named zone fills Sugerida and SugeridaNombre. NotaCelular applies the same zone comparison to a
 * phone's reported zone.
 */
using System;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class VerificadorHora
{
    public sealed record Reporte(
        string Tableta,
        string ZonaIana,
        int? OffsetMin,
        int? DesfaseSeg,
        DateTime? Revisado);

    public sealed record Veredicto(
        string Estado,
        string Texto,
        string Sugerida,
        string SugeridaNombre);

    /// <summary>
    /// A drift of exactly 120 s still passes, because only a larger absolute drift is flagged.
    /// </summary>
    public const int ToleranciaRelojSeg = 120;
    public static readonly TimeSpan Vigencia = TimeSpan.FromHours(3);

    public static Veredicto Evaluar(string zonaCentro, Reporte r, bool? servidorCorrecto, DateTime utc, DateTime ahoraServidor)
    {
        if (r is null || r.Revisado is null)
            return new Veredicto("ninguna", "La tableta de este centro no ha revisado su hora todavía.", null, null);

        var tableta = string.IsNullOrWhiteSpace(r.Tableta) ? "La tableta" : $"«{r.Tableta}»";
        // This is measured on the server clock. A check dated in the future gives a negative span,
        // which passes and prints as "menos de un minuto".
        var hace = ahoraServidor - r.Revisado.Value;
        if (hace > Vigencia)
            return new Veredicto("obsoleta", $"{Cap(tableta)} revisó su hora por última vez hace {Hace(hace)}: el reporte está caducado.", null, null);

        var centro = !string.IsNullOrWhiteSpace(zonaCentro) ? zonaCentro.Trim() : AppTime.Zona.Id;
        var iana = Canon(r.ZonaIana);
        // The comparison is ordinal after trimming, so zone ids that differ only in case count as
        // different.
        if (iana != null && !string.Equals(iana, centro, StringComparison.Ordinal))
            return new Veredicto("distinta",
                $"{Cap(tableta)} está en la zona '{Raiz(iana)}' ({r.ZonaIana}) y este portal en '{Nombre(centro)}'. Es la causa de la hora incorrecta.",
                iana, Raiz(iana));

        // The offset is consulted only when no zone name was reported, and it is compared with the
        // portal zone's offset at the given utc instant.
        if (iana == null && r.OffsetMin is { } mins && mins != (int)AppTime.Zona.GetUtcOffset(AppTime.EnUtc(utc)).TotalMinutes)
            return new Veredicto("distinta",
                $"{Cap(tableta)} trae el UTC{Formato(mins)}, pero este portal ({Nombre(centro)}) marca UTC{Formato((int)AppTime.Zona.GetUtcOffset(AppTime.EnUtc(utc)).TotalMinutes)}.",
                null, null);

        if (r.DesfaseSeg is { } seg && Math.Abs(seg) > ToleranciaRelojSeg)
        {
            // Integer division truncates, so seg = -190 gives "3 min atrasado", while a positive
            // seg reads as ahead.
            var en = $"{Math.Abs(seg) / 60} min {(seg > 0 ? "adelantado" : "atrasado")}";
            // Only a confirmed correct server yields "reloj". Null or false yields "relojes", and
            // only false adds the remark about the portal.
            return servidorCorrecto == true
                ? new Veredicto("reloj", $"Zona correcta: {tableta} tiene bien su zona horaria, pero su reloj está {en}. Actualícelo a la hora de red.", null, null)
                : new Veredicto("relojes", $"Revise la hora: {tableta} tiene su reloj desfasado {Math.Abs(seg) / 60} min{(servidorCorrecto == false ? " y el de este portal también anda mal" : "")}.", null, null);
        }

        return new Veredicto("ok", $"Sin problemas. {tableta} está en la hora correcta; revisada hace {Hace(hace)}{(string.IsNullOrWhiteSpace(r.ZonaIana) ? "" : $" ({r.ZonaIana})")}.", null, null);
    }

    public static string NotaCelular(string zonaCentro, string ianaCelular)
    {
        var iana = Canon(ianaCelular);
        // A missing phone zone gives no note, and a matching zone also returns null.
        if (iana == null) return null;
        var centro = !string.IsNullOrWhiteSpace(zonaCentro) ? zonaCentro.Trim() : AppTime.Zona.Id;
        return string.Equals(iana, centro, StringComparison.Ordinal)
            ? null
            : $"Su celular informó la zona '{ianaCelular.Trim()}'; usted esta en '{centro}', aquí prevalece este portal.";
    }

    // ── helpers ──
    private static string Canon(string zona) => string.IsNullOrWhiteSpace(zona) ? null : zona.Trim();
    private static string Cap(string s) => s.Length > 0 ? s[0].ToString().ToUpperInvariant() + s[1..] : s;
    /// <summary>
    /// Keeps the text after the last slash, with underscores as spaces, so "America/Mexico_City"
    /// gives "Mexico City".
    /// </summary>
    private static string Raiz(string zona) => zona[(zona.LastIndexOf('/') + 1)..].Replace("_", " ");

    private static string Nombre(string zona)
    {
        var nombre = Raiz(zona);
        // A zone ending in a slash leaves an empty root, so the full id is shown instead.
        return string.IsNullOrEmpty(nombre) ? zona : nombre;
    }

    /// <summary>
    /// Minutes appear only when nonzero: -330 gives "−5:30", 60 gives "+1" and 0 gives "+0".
    /// </summary>
    private static string Formato(int min) =>
        $"{(min < 0 ? "−" : "+")}{Math.Abs(min) / 60}{(Math.Abs(min) % 60 == 0 ? "" : $":{Math.Abs(min) % 60:00}")}";

    /// <summary>
    /// Values are truncated, so 59.9 min shows "59 min" and 150 min shows "2 h".
    /// </summary>
    private static string Hace(TimeSpan t) =>
        t.TotalMinutes < 1 ? "menos de un minuto"
        : t.TotalMinutes < 60 ? $"{(int)t.TotalMinutes} min"
        : $"{(int)t.TotalHours} h";
}
