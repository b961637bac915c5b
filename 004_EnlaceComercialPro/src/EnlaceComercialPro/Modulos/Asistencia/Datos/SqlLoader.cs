using System.Collections.Concurrent;
using System.Reflection;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Named SQL texts ("Asistencia.RostrosGuardar") kept as embedded resources "*.{name}.sql" of this assembly,
/// written from its callers. The repository ships none of these resources: a call names the one it misses.
/// </summary>
public static class SqlLoader
{
    private static readonly ConcurrentDictionary<string, string> Cache = new();

    public static string Cargar(string nombre) => Cache.GetOrAdd(nombre, n =>
    {
        var asm = typeof(SqlLoader).Assembly;
        var recurso = asm.GetManifestResourceNames().FirstOrDefault(r => r.EndsWith("." + n + ".sql", StringComparison.OrdinalIgnoreCase))
            ?? throw new InvalidOperationException("Falta el recurso SQL " + n + ".sql");
        using var lector = new StreamReader(asm.GetManifestResourceStream(recurso)!);
        return lector.ReadToEnd();
    });
}
