/*
 * Recognises privileged roles and the fixed master account by case-insensitive exact comparison.
 * It also checks a master account's rename and returns the portal's Spanish message when the
 * rename is refused.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Nombres de rol privilegiados y reglas derivadas de ellos.
/// </summary>
public static class RolesUsuarios
{
    /// <summary>
    /// Roles con acceso completo, los que EsAdmin reconoce como privilegiados.
    /// </summary>
    public static readonly string[] Admin = [
        RolController.RolAdmin, RolController.RolMaestro, RolController.RolPortal];

    /// <summary>
    /// ¿El rol indicado es EXACTAMENTE alguno de Admin (sin distinguir
    /// mayúsculas ni espacios en los extremos)?
    /// </summary>
    public static bool EsAdmin(string? rol)
    {
        // Only the argument is trimmed and null is treated as "", so " admin " matches an entry of
        // the same letters.
        return Admin.Any(r => r.Equals((rol ?? "").Trim(),
            StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// ¿El usuario es la cuenta maestra fija (sin distinguir mayúsculas)?
    /// </summary>
    public static bool EsMaestra(string? usuario)
    {
        return (usuario ?? "").Trim().Equals("cuenta-maestra@portal.example",
            StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// ¿El rol indicado es el del portal? Comparación EXACTA (mismo
    /// patrón que EsAdmin), sin StartsWith: un rol que sólo empiece con
    /// el nombre del portal (p.ej. RolPortalX) NO se toma por el portal.
    /// </summary>
    public static bool EsPortal(string? rol)
    {
        // Unlike EsAdmin, the argument is not trimmed, so surrounding spaces prevent a match.
        // RolVisualizador counts as a portal role as well.
        return string.Equals(rol, RolController.RolPortal, StringComparison.OrdinalIgnoreCase)
            || string.Equals(rol, RolController.RolVisualizador, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Valida el cambio de nombre de la cuenta maestra. Devuelve el mensaje
    /// en español que muestra el portal, o null si el cambio es válido.
    /// </summary>
    public static string? ValidarNombreMaestra(string? nombrePrevio, string? usuarioNuevo)
    {
        var previo = (nombrePrevio ?? "").Trim();
        var nuevo = (usuarioNuevo ?? "").Trim();
        bool previoVacio = previo.Length == 0;
        bool nuevoVacio = nuevo.Length == 0;
        // Only a change between blank and non-blank yields a message: "" → "x" gives the add
        // message, "x" → "" gives the delete message, while "x" → "y" gives null.
        if (previoVacio == nuevoVacio) return null;
        return previoVacio
            ? "No se puede agregar un nombre a una cuenta de maestro."
            : "No se puede borrar el nombre de una cuenta de maestro.";
    }
}
