/*
 * Written from its caller (Despacho.BanderaSistema, selectors 0 and 3): probes for a debugger. Detectar asks the
 * runtime; DetectarAlterno asks the operating system whether a tracer is attached to the process
 * (TracerPid in /proc/self/status on Linux; false where that file does not exist).
 */
internal static class DepuradorSonda
{
    internal static bool Detectar() => System.Diagnostics.Debugger.IsAttached;

    internal static bool DetectarAlterno()
    {
        const string estado = "/proc/self/status";
        if (!System.IO.File.Exists(estado)) return false;
        foreach (var linea in System.IO.File.ReadLines(estado))
            if (linea.StartsWith("TracerPid:", System.StringComparison.Ordinal))
                return int.TryParse(linea.AsSpan(10).Trim(), out var pid) && pid != 0;
        return false;
    }
}
