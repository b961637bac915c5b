/*
 * Reads one user row and several optional lookups from SQL Server into a MovilUsuarioInfo. It then
 * narrows the companies the user may work in to those present in the BridgePoolRegistry. Claims
 * only reads the object CargarAsync returns, turning it into a session claim list tied to one
 * enrolled device, with the allowed companies comma-joined. Each secondary lookup
 * (internal-profile flag, branch, payroll companies, driver or employee link) swallows its own
 * errors, so a failing query leaves that field at its default. Only the base query and the
 * UsuarioEmpresa query can throw to the caller.
 */
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Movil;
using ClaimTypes = System.Security.Claims.ClaimTypes;

/// <summary>
/// Carga la identidad de un usuario para la Sesión Móvil:
/// datos base + chofer/empleado según su rol
/// + multi-empresa (UsuarioEmpresa o su empresa de chofer/empleado).
/// </summary>
public static class MovilUsuarios
{
    /// <summary>
    /// Carga toda la identidad del usuario y la cruza con las empresas
    /// del pool de bridges. Devuelve null si el usuario no existe.
    /// </summary>
    public static async Task<MovilUsuarioInfo?> CargarAsync(
        SqlConnection db, int idUsuario, BridgePoolRegistry registry, IConfiguration cfg)
    {
        // The SQL substitutes defaults for null columns: a blank Nombre falls back to Usuario, a
        // null Rol becomes "usuario" and a null Permisos becomes "*". Habilitado defaults to
        // enabled and Bloqueado to not blocked, and SecurityStamp is cast to text so it can travel
        // as a claim.
        var qBase = await db.QueryFirstOrDefaultAsync(@"
            SELECT  u.Id, u.Usuario,
                    CASE WHEN u.Nombre IS NULL OR LTRIM(RTRIM(u.Nombre)) = ''
                         THEN u.Usuario ELSE u.Nombre END AS Nombre,
                    ISNULL(u.Rol, 'usuario')              AS Rol,
                    ISNULL(u.Permisos, '*')               AS Permisos,
                    ISNULL(u.Bloqueado, 0)                AS Bloqueado,
                    ISNULL(u.Habilitado, 1)               AS Habilitado,
                    CAST(u.SecurityStamp AS NVARCHAR(64)) AS SecStamp,
                    ISNULL(u.ClienteId,'')                AS ClienteId,
                    ISNULL(u.EmpresaDefault,'')           AS EmpresaDefault
            FROM dbo.Usuario u
            WHERE u.Id = @id", new { id = idUsuario });

        // A missing user is the only case that yields null; every later step assumes info exists.
        if (qBase is null) return null;

        // These fallbacks repeat the SQL defaults, and Permisos is also reset to "*" when it is
        // whitespace-only, which ISNULL does not catch. EmpresaNombre comes from configuration,
        // not the database.
        var info = new MovilUsuarioInfo
        {
            IdUsuario      = Convert.ToInt32(qBase.Id),
            Usuario        = qBase.Usuario  ?? "",
            Nombre         = qBase.Nombre   ?? qBase.Usuario ?? "",
            Rol            = qBase.Rol      ?? "usuario",
            Permisos       = string.IsNullOrWhiteSpace((string)qBase.Permisos) ? "*" : (string)qBase.Permisos,
            Activo         = Convert.ToBoolean(qBase.Activo),
            Bloqueado      = Convert.ToInt32(qBase.Bloqueado) == 1,
            Habilitado     = Convert.ToBoolean(qBase.Habilitado),
            SecStamp       = qBase.SecStamp ?? "",
            ClienteId      = qBase.ClienteId == null ? "false" : (Convert.ToString(qBase.ClienteId) ?? "false"),
            EmpresaDefault = qBase.EmpresaDefault ?? "",
            EmpresaNombre  = cfg["EmpresaNombreDefault"] ?? "Empresa",
        };

        try
        {
            // The flag comes from the first user row that shares this role; when no row or only a
            // null value is found, EsInternoPerfil keeps its initial value.
            var ip = await db.ExecuteScalarAsync<bool?>(
                "SELECT TOP 1 EsInternoPerfil FROM dbo.Usuario WHERE Rol = @rol",
                new { rol = info.Rol });
            if (ip.HasValue)
                info.EsInternoPerfil = ip.Value ? "true" : "false";
        }
        catch { }

        try
        {
            // A SucursalId of zero or below counts as no branch and leaves the property unset.
            var sid = await db.QueryFirstOrDefaultAsync<int?>(
                "SELECT TOP 1 SucursalId FROM dbo.Usuario WHERE Id = @id",
                new { id = idUsuario });
            if (sid.HasValue && sid.Value > 0) info.SucursalId = sid.Value.ToString();
        }
        catch { }

        try
        {
            // This is the union of companies from active employee files linked by IdUsuario and
            // from active employees whose Usuario column equals the id. UNION removes duplicates,
            // so rows A, B, A give "A,B".
            var nominaEmpresas = await db.QueryAsync<string>(@"
                SELECT DISTINCT ee.EmpresaId
                FROM EnlaceAdmon.EmpleadoExpediente ee
                INNER JOIN EnlaceAdmon.Empleado e ON e.IdEmpleado = ee.IdEmpleado
                WHERE ee.IdUsuario = @id AND e.Activo = 1 AND ISNULL(e.EmpresaId,'') <> ''
                UNION SELECT DISTINCT e2.EmpresaId
                FROM EnlaceAdmon.Empleado e2
                WHERE e2.Usuario = @id AND e2.Activo = 1 AND ISNULL(e2.EmpresaId,'') <> ''",
                new { id = idUsuario });
            info.EmpresasNomina = string.Join(",", nominaEmpresas);
        }
        catch { }

        // ── Multi-empresa: empresas reales con conexión (el pool de bridges),
        // cruzadas con el permiso del usuario (UsuarioEmpresa o su empresa de
        // chofer/empleado). El admin ve todas las del pool; el resto sólo las que tiene.
        var pool = registry.GetAll().Select(e => e.EmpresaId)
            .Where(x => !string.IsNullOrWhiteSpace(x)).ToList();

        // Drivers and employees get at most one company: the one linked to their record, and only
        // if the pool holds it.
        if (string.Equals(info.Rol, "chofer", StringComparison.OrdinalIgnoreCase))
        {
            try
            {
                // The ORDER BY puts the row flagged EmpresaActual = 1 first, so the current
                // company wins over other assignments.
                var cho = await db.QueryFirstOrDefaultAsync(@"
                    SELECT TOP 1 co.IdChoferOperador, co.EmpresaId
                    FROM EnlaceAdmon.ChoferOperador co
                    INNER JOIN dbo.Usuario u ON u.Id = co.IdUsuario
                    WHERE u.Id = @id AND ISNULL(co.EmpresaId,'') <> ''
                    ORDER BY (CASE WHEN co.EmpresaActual = 1 THEN 0 ELSE 1 END)",
                    new { id = idUsuario });
                if (cho != null)
                {
                    info.ChoferOperadorId = Convert.ToInt32(cho.IdChoferOperador);
                    info.ChoferEmpresa = cho.EmpresaId ?? "";
                }
            }
            catch { }

            // The pool holds no blank ids. If no driver row was found and ChoferEmpresa stays
            // blank, nothing matches, so Empresas is empty and EmpresaDefault becomes "".
            info.Empresas  = pool.Where(e => string.Equals(e, info.ChoferEmpresa, StringComparison.OrdinalIgnoreCase)).ToList();
            info.EmpresaDefault = info.Empresas.FirstOrDefault() ?? "";
        }
        else if (string.Equals(info.Rol, "empleado", StringComparison.OrdinalIgnoreCase))
        {
            try
            {
                // The rule is the same as for drivers: the employee file flagged EmpresaActual is
                // taken first.
                var emp = await db.QueryFirstOrDefaultAsync(@"
                    SELECT TOP 1 ee.IdEmpleadoExpediente, ee.EmpresaId
                    FROM EnlaceAdmon.EmpleadoExpediente ee
                    WHERE ee.IdUsuario = @id AND ISNULL(ee.EmpresaId,'') <> ''
                    ORDER BY (CASE WHEN ee.EmpresaActual = 1 THEN 0 ELSE 1 END)",
                    new { id = idUsuario });
                if (emp != null)
                {
                    info.EmpleadoExpedienteId = Convert.ToInt32(emp.IdEmpleadoExpediente);
                    info.EmpleadoEmpresa = emp.EmpresaId ?? "";
                }
            }
            catch { }

            // The match ignores case and keeps the pool's spelling, so an expediente company "abc"
            // yields "ABC" when the pool lists "ABC".
            info.Empresas  = pool.Where(e => string.Equals(e, info.EmpleadoEmpresa, StringComparison.OrdinalIgnoreCase)).ToList();
            info.EmpresaDefault = info.Empresas.FirstOrDefault() ?? "";
        }
        else if (info.EsAdmin)
        {
            // Admins receive the pool list itself, with no UsuarioEmpresa check.
            info.Empresas = pool;
        }
        else
        {
            // This query has no try/catch, so a database failure here propagates out of
            // CargarAsync.
            var own = (await db.QueryAsync<string>(
                "SELECT EmpresaId FROM dbo.UsuarioEmpresa WHERE IdUsuario = @id",
                new { id = idUsuario })).ToList();

            // Sin filas en UsuarioEmpresa: se usa EmpresaDefault como empresa elegible.
            if (own.Count == 0 && !string.IsNullOrWhiteSpace(info.EmpresaDefault))
                own.Add(info.EmpresaDefault);

            // Ids missing from the pool are dropped and case-insensitive duplicates are collapsed,
            // keeping the first spelling. For example, own = [a, A, X] with pool [A] gives [a].
            info.Empresas = own.Where(e => pool.Contains(e, StringComparer.OrdinalIgnoreCase))
                               .Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        // This final guard applies to every branch: EmpresaDefault must be one of Empresas.
        // Otherwise it becomes the first allowed company, or "" when none is allowed.
        if (string.IsNullOrWhiteSpace(info.EmpresaDefault) ||
            !info.Empresas.Contains(info.EmpresaDefault, StringComparer.OrdinalIgnoreCase))
            info.EmpresaDefault = info.Empresas.FirstOrDefault() ?? "";

        // The result may carry an empty Empresas list; Claims then emits an empty EmpresaActual
        // claim.
        return info;
    }

    /// <summary>Claims de la sesión móvil.</summary>
    public static List<Claim> Claims(MovilUsuarioInfo u, int dispositivoId) => new List<Claim>
    {
        new(ClaimTypes.Name, u.Usuario),
        new("NombreUsuario", u.Nombre),
        new(ClaimTypes.Role, u.Rol),
        new("Permisos", u.Permisos),
        new("EsInternoPerfil", u.EsInternoPerfil),
        new("EmpresaNombre", u.EmpresaNombre),
        new("ClienteId", u.ClienteId),
        new(ClaimTypes.NameIdentifier, u.IdUsuario.ToString()),
        new("EmpresaActual", string.Join(",", u.Empresas)),
        new("EmpresasNombre", u.EmpresasNomina),        // CSV planilla
        new("EmpresaDefault", u.EmpresaDefault),
        new("EstaEnSesion", "dispositivo:" + dispositivoId.ToString()),
        new("SucursalId", u.SucursalId),
        new("SecStamp", u.SecStamp),
        new("EnrolledDeviceId", dispositivoId.ToString()),
    }.Concat(u.EsChofer    ? new[] { new Claim("ChoferOperadorId",    u.ChoferOperadorId.ToString()) } : Array.Empty<Claim>())
     .Concat(u.EsEmpleado  ? new[] { new Claim("EmpleadoExpedienteId", u.EmpleadoExpedienteId.ToString()) } : Array.Empty<Claim>())
     .Concat(u.EsEmpleado  ? new[] { new Claim("EmpresaEmpleado",      u.EmpleadoEmpresa) } : Array.Empty<Claim>())
     .ToList();
}
