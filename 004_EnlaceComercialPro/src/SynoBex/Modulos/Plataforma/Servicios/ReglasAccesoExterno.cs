/*
 * Decides whether a signed-in user is internal or external, and normalises comma-separated
 * permission and company lists. The login-type claim takes precedence over roles. The list helpers
 * share Tokens, which trims entries and drops empty ones.
 */
using System.Security.Claims;
using SynoBex.Services;
using PermisosCatalogo = EnlaceComercialPro.Services.PermisosCatalogo;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglasAccesoExterno
{
    /// <summary>
    /// supervisor and gerente appear in both lists. EsRolExterno counts them as external, and the
    /// role fallback in EsUsuarioInterno counts them as internal.
    /// </summary>
    public static readonly string[] RolesExternos = new[] { "cliente", "cotizador", "supervisor", "gerente" };
    public static readonly string[] RolesInternos = new[] { "admin", "programador", "colaborador", "supervisor", "gerente", "vendedor" };

    public static bool EsRolExterno(string? rol) => RolesExternos.Contains((rol ?? "").Trim(), StringComparer.OrdinalIgnoreCase);

    public static bool EsUsuarioInterno(ClaimsPrincipal user)
    {
        var tipoLogin = user?.FindFirst(ClaimTypes.AuthenticationMethod)?.Value;
        if (string.Equals(tipoLogin, "Externo", StringComparison.OrdinalIgnoreCase)) return false;
        if (string.Equals(tipoLogin, "Interno", StringComparison.OrdinalIgnoreCase)) return true;
        // Fallback para cookies sin claim de tipo de login: se decide por rol.
        return user != null && RolesInternos.Any(user.IsInRole);
    }

    private static IEnumerable<string> Tokens(string? csv) => (csv ?? "")
        .Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);

    /// <summary>
    /// Always puts PermisosCatalogo.Acceso first, then the form tokens minus Acceso and
    /// internal-only ones, deduplicated case-insensitively with the first spelling kept. For "x,
    /// X,,y" with neither internal-only, the result is the Acceso value, then x, then y.
    /// </summary>
    public static string PermisosCliente(string? permisosForm) => string.Join(",",
        new[] { PermisosCatalogo.Acceso }.Concat(Tokens(permisosForm).Where(p => !p.Equals(PermisosCatalogo.Acceso, StringComparison.OrdinalIgnoreCase) && !PermisosCatalogo.EsSoloInterno(p))).Distinct(StringComparer.OrdinalIgnoreCase));

    public static List<string> TokensInternos(string? permisos) => Tokens(permisos).Where(PermisosCatalogo.EsSoloInterno).ToList();

    /// <summary>
    /// A non-blank default wins after trimming. Otherwise the first authorised company is used, or
    /// an empty string when there is none. For example, null with " b , c" gives "b".
    /// </summary>
    public static string EmpresaUnica(string? empresaDefault, string? empresasAutorizadas) =>
        string.IsNullOrWhiteSpace(empresaDefault)
            ? (Tokens(empresasAutorizadas).FirstOrDefault() ?? "")
            : empresaDefault.Trim();
}
