using System.Security.Claims;

namespace EnlaceComercialPro.Helpers;

/// <summary>
/// Helper de claims de permiso con semantica jerarquica.
///
/// El claim "Permission" en la cookie auth es un CSV con los tokens que el
/// usuario puede usar, en formato "ruta.accion" (ej. "expediente.ver",
/// "expediente.crear", "bancos.ver", "poliza-maestro.ver").
///
/// Regla de match:
///   - Cumple(tokens, "expediente.ver") = true si tokens contiene:
///       (a) "expediente.ver" EXACTO, o
///       (b) "expediente" o cualquier sub-token "expediente.X" que no sea otra accion — por compatibilidad
///           con sesiones existentes que aun tienen tokens legacy atomicos como
///           "expediente.abogado" o "expediente.transito".
///   - Para rutas sin sufijo de accion cuenta el token exacto o cualquier ancestro.
/// </summary>
public static class PermisoClaims
{
    private static readonly string[] SufijosAccion = { ".ver", ".crear", ".editar", ".eliminar", ".exportar" };
    /// <summary>Lee el CSV de permisos del claim "Permission" del usuario.</summary>
    public static IReadOnlyList<string> Tokens(ClaimsPrincipal? user)
    {
        var csv = user?.FindFirst("Permission")?.Value ?? "";
        return csv.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
    }

    /// <summary>
    /// Match jerarquico:
    ///   - Si el usuario tiene el token exacto requerido -> OK
    ///   - Si la ruta es una accion consecuente (ends with .ver/.crear/.editar/.eliminar/.exportar),
    ///     OK si el usuario tiene el token padre o CUALQUIER sub-token "ruta.X" que no sea otra accion consecuente.
    ///     Mantiene compat con grants atomicos legacy (.abogado, .transito, etc.).
    ///   - Si la ruta NO es una accion consecuente, OK si el usuario tiene el token
    ///     de alguno de sus ancestros (ej. "expediente" para "expediente.notas").
    /// </summary>
    public static bool Cumple(IEnumerable<string>? tokensUsuario, string requerido)
    {
        if (string.IsNullOrWhiteSpace(requerido)) return false;
        if (tokensUsuario == null) return false;

        var cmp = StringComparer.OrdinalIgnoreCase;
        requerido = requerido.Trim();

        bool accionConsecuente = requerido.EndsWith(".ver", StringComparison.Ordinal) || requerido.EndsWith(".crear", StringComparison.Ordinal)
                              || requerido.EndsWith(".editar", StringComparison.Ordinal) || requerido.EndsWith(".eliminar", StringComparison.Ordinal)
                              || requerido.EndsWith(".exportar", StringComparison.Ordinal);

        // 1) Match exacto siempre cuenta
        if (tokensUsuario.Any(t => cmp.Equals(t, requerido))) return true;

        if (accionConsecuente)
        {
            // 2) Sub-accion consecuente: el usuario tiene CUALQUIER token de la misma
            // base de ruta que no sea otra accion consecuente. Esto preserva compat con grants
            // atomicos legacy: una cookie antigua con "expediente.archivado" sigue
            // pasando el chequeo de "expediente.ver" hasta que el usuario re-loguee.
            var padre = requerido.Substring(0, requerido.LastIndexOf('.')); // quitar ".ver" / ".crear" / etc
            if (padre.Length == 0) return false;
            return tokensUsuario.Any(t =>
                cmp.Equals(t, padre) // el padre exacto cuenta
                || (t.StartsWith(padre + ".", StringComparison.OrdinalIgnoreCase)
                    && !SufijosAccion.Any(s => t.EndsWith(s, StringComparison.OrdinalIgnoreCase))));
        }

        // 3) Ruta sin sufijo de accion: cualquier ancestro cuenta
        int ultPunto = requerido.LastIndexOf('.');
        while (ultPunto > 0)
        {
            var ancestro = requerido.Substring(0, ultPunto);
            if (tokensUsuario.Any(t => cmp.Equals(t, ancestro))) return true;
            ultPunto = requerido.LastIndexOf('.', ultPunto - 1);
        }
        return false;
    }

    /// <summary>
    /// Helper publico para validar accion con el patron
    /// jerarquico. Reemplaza el chequeo `User.HasClaim("Permission", ...)` exact-match.
    /// Uso desde view models y controllers.
    /// </summary>
    public static bool TienePermiso(ClaimsPrincipal? user, string token)
        => Cumple(Tokens(user), token);
}
