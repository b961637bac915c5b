/*
 * Decides who may see the security watchdog, bounds how many lines and events are requested, and
 * turns raw log lines into EventoWatchdog records. UltimosEventos walks the lines from last to
 * first, keeps only those that EsEventoWatchdog accepts, and hands each one to ParsearLinea, which
 * pulls every field out with its own regular expression. UltimosEventos does not clamp max itself,
 * so a caller that wants the bounds applies MaxEventos first.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Un evento del watchdog, ya parseado del log.</summary>
public sealed record EventoWatchdog(string FechaUtc, string Senal, string Modo, string Ip,
    string Usuario, string Score, string Confianza, bool DryRun, string Path);

/// <summary>
/// Reglas puras del monitoreo de seguridad: quién puede verlo, cuántas líneas traer, y cómo se lee un
/// evento. Sin IO ni BD.
/// </summary>
public static class ReglasMonitoreoSeguridad
{
    /// <summary>Roles que supervisan el monitoreo.</summary>
    public static readonly string[] RolesSupervision = ["admin", "director", "supervisor"];

    public const string MsgSoloSupervision = "Solo supervisión puede ver el watchdog.";

    /// <summary>Señales cuyo evento se considera confirmado.</summary>
    private static readonly HashSet<string> SenalesConfirmadas = new(StringComparer.OrdinalIgnoreCase)
    {
        "signature", "honeypot", "fingerprint",
    };

    /// <summary>¿Ese rol supervisa el monitoreo?</summary>
    public static bool EsSupervision(Func<string, bool> esRol)
    {
        // esRol is asked once per role, in array order, and the loop stops at the first true.
        foreach (var rol in RolesSupervision)
            if (esRol(rol)) return true;
        return false;
    }

    /// <summary>
    /// Top(0) gives 1 and Top(900) gives 500; MaxEventos caps the same way at 10,000.
    /// </summary>
    public static int Top(int n) => Math.Clamp(n, 1, 500);
    public static int MaxEventos(int max) => Math.Clamp(max, 1, 10_000);

    /// <summary>Umbral desde la config; cae a 5 si no trae un número.</summary>
    public static int Umbral(string? config) => int.TryParse(config, out var u) ? u : 5;

    /// <summary>Modo desde la config; si no viene, se muestra "no reportado".</summary>
    public static string Modo(string? config) => config ?? "no reportado";

    /// <summary>Confianza del evento: CONFIRMADO si la señal es de las que confirman; si no, "—".</summary>
    public static string Confianza(string? senal)
        => senal != null && SenalesConfirmadas.Contains(senal) ? "CONFIRMADO" : "—";

    public static bool EsEventoWatchdog(string linea) => linea.Contains("score_watchdog:", StringComparison.Ordinal);

    /// <summary>
    /// Each field is searched for anywhere in the line, so field order does not matter, and a
    /// missing field becomes an empty string. Usuario keeps its surrounding quotes or is a bare
    /// "-". DryRun is true if "dry-run" appears anywhere. Path is the token after the first one
    /// inside the first quotes, so "GET /x HTTP" yields /x.
    /// </summary>
    public static EventoWatchdog ParsearLinea(string ln) => new(
        Extraer(@"^(\S+)", ln),
        Extraer(@"signal=(\S+)", ln),
        Extraer(@"mode=(\S+)", ln),
        Extraer(@"\bip=(\S+)", ln),
        Extraer(@"auth_user=(""[^""]*""|-)", ln),
        Extraer(@"score=(\d+)", ln),
        Extraer(@"confidence=(\S+)", ln),
        ln.IndexOf("dry-run", StringComparison.Ordinal) >= 0,
        Extraer(@"""\S+ (\S+)", ln));   // primer campo entre comillas = petición (método + ruta)

    private static string Extraer(string pat, string ln)
    {
        var m = Regex.Match(ln, pat);
        // Group 1 is the parenthesised capture of each pattern.
        return m.Success ? m.Groups[1].Value : "";
    }

    /// <summary>Los últimos eventos de un log, del más reciente atrás.</summary>
    public static List<EventoWatchdog> UltimosEventos(IReadOnlyList<string> lineas, int max)
    {
        var res = new List<EventoWatchdog>();
        // Stops as soon as max events are collected; a max of zero or less returns an empty list.
        for (int i = lineas.Count - 1; i >= 0 && res.Count < max; i--)
        {
            if (!EsEventoWatchdog(lineas[i])) continue;
            res.Add(ParsearLinea(lineas[i]));
        }
        return res;
    }
}
