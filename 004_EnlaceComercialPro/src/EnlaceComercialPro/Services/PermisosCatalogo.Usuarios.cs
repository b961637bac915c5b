/*
 * The permission-string rules GestionUsuariosServicio applies to accounts and profiles, written
 * from its calls over EsSoloInterno. PermisosTrabajador (sign-in only) and SinPermisos are chosen.
 */
namespace EnlaceComercialPro.Services;

public static partial class PermisosCatalogo
{
    /// <summary>Permisos fijos de una cuenta de trabajador de nómina: solo entrar.</summary>
    public const string PermisosTrabajador = Acceso;

    /// <summary>Lo que se guarda cuando una cuenta no lleva permisos (una cadena vacía no es "ninguno").</summary>
    public const string SinPermisos = "Ninguno";

    private static IEnumerable<string> Tokens(string? permisos) =>
        (permisos ?? "").Split(',').Select(t => t.Trim()).Where(t => t.Length > 0);

    /// <summary>Tokens sin blancos ni repetidos, en su orden.</summary>
    public static string Normalizar(string? permisos) => string.Join(",", Tokens(permisos).Distinct(StringComparer.Ordinal));

    public static string QuitarSoloInternos(string? permisos) => string.Join(",", Tokens(permisos).Where(t => !EsSoloInterno(t)));

    public static List<string> SoloInternosDe(string? permisos) => Tokens(permisos).Where(EsSoloInterno).ToList();
}
