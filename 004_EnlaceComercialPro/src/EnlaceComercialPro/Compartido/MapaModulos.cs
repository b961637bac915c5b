/*
 * Maps a licence module key to the path fragment a disabled module redirects to and reports
 * (RequiresModuleAttribute): "MOD_NOMINA" gives "nomina". Written from its caller.
 */
namespace EnlaceComercialPro.Filters;

public static class MapaModulos
{
    public static string? ModuloPermisoFragment(string? modulo)
    {
        var k = (modulo ?? "").Trim();
        if (k.StartsWith("MOD_", StringComparison.OrdinalIgnoreCase)) k = k[4..];
        k = k.Trim('_', '-').ToLowerInvariant();
        return k.Length == 0 ? null : k;
    }
}
