/*
 * Keeps an in-memory map from payroll database name to its open maintenance window. Iniciar opens
 * or replaces a window and Terminar closes it, and both then clear DiaEspecialCache. Estado and
 * Activo are the read side, and they delete a window once its end time has passed, so nothing else
 * has to sweep expired entries.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Ventanas de mantenimiento de nómina por base. Mientras una ventana está abierta, la conexión a esa base
/// se rechaza con <see cref="NominaEnMantenimientoException"/>.
/// </summary>
/// <remarks>
/// Vive en memoria, así que si ECP reinicia a mitad de obra se cierra sola. Una ventana vencida se barre
/// al consultarla.
/// </remarks>
public static class NominaMantenimiento
{
    public const string AppName = "Enlace Comercial Pro"; // solo descripción en SQL Profiler/XEvents

    /// <summary>
    /// Keys ignore case, so "Nomina01" and "NOMINA01" share one window.
    /// </summary>
    private static readonly ConcurrentDictionary<string, Info> diccionario =
        new(StringComparer.OrdinalIgnoreCase);

    public sealed record Info(DateTime Desde, DateTime Hasta, string Usuario);

    /// <summary>Estado de la ventana si vigente; si no, null (y se barre, así el panel no ve caducadas).</summary>
    public static Info? Estado(string db)
    {
        if (string.IsNullOrWhiteSpace(db)) return null;
        if (!diccionario.TryGetValue(db, out var info)) return null;
        // The end moment itself still counts as open. Only a window with Hasta earlier than the
        // current local time is removed.
        if (info.Hasta >= DateTime.Now) return info;
        diccionario.TryRemove(db, out _);
        return null;
    }

    public static bool Activo(string db) => Estado(db) is not null;

    public static Info? Consultar(string db) => Estado(db);

    public static Info Iniciar(string db, int minutos, string usuario)
    {
        // The length is clamped to 5–1440 minutes: asking for 2 gives 5 minutes, and 3000 gives
        // 1440 (24 hours). An existing window for the same base is overwritten, not extended.
        var info = new Info(DateTime.Now, DateTime.Now.AddMinutes(Math.Clamp(minutos, 5, 1440)), usuario);
        diccionario[db] = info;
        DiaEspecialCache.Limpiar();
        return info;
    }

    public static void Terminar(string db)
    {
        diccionario.TryRemove(db, out _);
        DiaEspecialCache.Limpiar();
    }
}
