/*
 * Checks users and roles in the administrative database, joining active users to their position
 * assignments. One method lists every active user holding any given role, and the other confirms a
 * single user, comparing logins case-insensitively and returning the login as stored.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Usuarios/roles CRM desde la base administrativa "enlace".</summary>
public static class UsuariosCrmDatos
{
    /// <summary>
    /// Role list passed to the lookups below when only these four positions qualify.
    /// </summary>
    public static readonly string[] RolesGerenciaLeads = { "rgralauto", "rgralreff", "rgralvrio", "rgrald1sign" };
    /// <summary>
    /// Same four roles plus rgcomnal.
    /// </summary>
    public static readonly string[] RolesGerencia = { "rgralauto", "rgralreff", "rgralvrio", "rgrald1sign", "rgcomnal" };

    /// <summary>Usuarios activos con alguno de los roles dados (aprobación N-B).</summary>
    public static async Task<IEnumerable<string>> ActivosConRolAsync(IDbConnection ecp, IEnumerable<string> roles) =>
        (await ecp.QueryAsync<string>(@"
SELECT DISTINCT u.usuario FROM dbo.usuarios_asignaciones ua
JOIN dbo.usuarios u ON ua.idusuario = u.id
WHERE ua.nombreposicion IN @roles AND u.Estado = 1;",
            new { roles = roles.ToArray() })).Distinct();

    /// <summary>¿El usuario está activo y tiene la posición? Devuelve el login normalizado.</summary>
    public static Task<string?> ActivoConRolAsync(IDbConnection ecp, string usuario, IEnumerable<string> roles) =>
        ecp.QueryFirstOrDefaultAsync<string>(@"
SELECT u.usuario FROM dbo.usuarios u
JOIN dbo.usuarios_asignaciones ua ON ua.idusuario = u.id
WHERE LOWER(u.usuario) = LOWER(@u) AND u.Estado = 1 AND ua.nombreposicion IN @roles;",
            new { u = usuario, roles = roles.ToArray() });

    public static Task<string?> ObtenerRolPorSidSiGerenciaAsync(IDbConnection ecp, string sid, IEnumerable<string> roles) => ActivoConRolAsync(ecp, sid, roles);
}
