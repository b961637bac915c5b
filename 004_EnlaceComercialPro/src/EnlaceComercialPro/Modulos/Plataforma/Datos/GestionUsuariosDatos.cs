/*
 * Runs user-administration reads and writes against SQL Server through Dapper, mostly as one
 * stored procedure or statement per method, with rows materialized into lists. Callers pass the
 * connections: user rows and assignments go through db, while clients, branches and module
 * settings come from tenantDb. Accounting assignments use a connection built here from a master
 * connection string. An edit typically reads the before state with PrevioAsync, writes with an
 * update method, replaces assignment sets by deleting and then re-adding, and records the action
 * with AuditarAsync, which never lets a logging failure propagate.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Lecturas y escrituras de usuarios y sus asignaciones (Suite + tablas Enlace*).
/// </summary>
public static class GestionUsuariosDatos
{
    /// <summary>
    /// A null rolTrabajador is still sent as the rolTrab parameter, with a null value.
    /// </summary>
    public static async Task<List<UsuarioFila>> ListarAsync(SqlConnection db, string? rolTrabajador)
        => (await db.QueryAsync<UsuarioFila>("sp_Auth_UsuariosListar",
            new { rolTrab = rolTrabajador })).ToList();

    public static async Task<List<ClienteOpcion>> ClientesAsync(SqlConnection tenantDb)
        => (await tenantDb.QueryAsync<ClienteOpcion>("sp_Auth_ClientesListar"))
           .ToList();

    /// <summary>
    /// Branch options and branch assignments live on different connections, so the two queries run
    /// one after the other and are returned together for the caller to match up.
    /// </summary>
    public static async Task<(List<SucursalOpcion> Opciones, List<AsignacionSucursal> Asigs)> SucursalesAsync(
        SqlConnection tenantDb, SqlConnection db)
    {
        var opciones = (await tenantDb.QueryAsync<SucursalOpcion>("sp_Auth_SucursalesOpciones"))
                       .ToList();
        var asigs = (await db.QueryAsync<AsignacionSucursal>("sp_Auth_AsignacionSucursalListar"))
                    .ToList();
        return (opciones, asigs);
    }

    public static async Task<List<AsignacionEmpresa>> AsignacionesEmpresasAsync(SqlConnection db)
        => (await db.QueryAsync<AsignacionEmpresa>("sp_Auth_AsignacionEmpresaListar")).ToList();

    public static async Task<List<AsignacionBase>> AsignacionesNominaAsync(SqlConnection db)
        => (await db.QueryAsync<AsignacionBase>("sp_Auth_AsignacionNominaListar")).ToList();

    /// <summary>
    /// Unlike its siblings, this method takes a connection string rather than a connection. It owns
    /// and disposes its own connection, which Dapper opens and closes around the query.
    /// </summary>
    public static async Task<List<AsignacionBase>> AsignacionesContabAsync(string cadenaMaestra)
    {
        using var db = new SqlConnection(cadenaMaestra);
        return (await db.QueryAsync<AsignacionBase>("sp_Auth_AsignacionContabListar")).ToList();
    }

    /// <summary>
    /// Lee la configuración de módulos del tenant. Devuelve null en el caso neutro
    /// (sin tabla de configuración → todo encendido).
    /// </summary>
    public static async Task<List<ModuloConfigFila>?> ModulosConfigAsync(SqlConnection tenantDb)
    {
        // The existence probe runs first, so a tenant without the configuration table never
        // reaches the data query.
        var existe = await tenantDb.ExecuteScalarAsync<int>("sp_Auth_ComponentesModulosConfigExiste");
        if (existe == 0) return null; // no hay tabla de configuración (caso neutro)
        // If the table exists but has no rows, the result is an empty list, not null, and callers
        // can tell it apart from the neutral case.
        var filas = (await tenantDb.QueryAsync<ModuloConfigFila>("sp_Auth_ComponentesModulosConfigDatosLeer")).ToList();
        return filas;
    }

    /// <summary>Módulos apagados del tenant.</summary>
    public static async Task<List<string>> ModulosApagadosAsync(SqlConnection tenantDb)
        => (await tenantDb.QueryAsync<string>("sp_Auth_ComponentesModulosConfigApagadosLeer")).ToList();

    public static Task<UsuarioObjetivo?> ObjetivoAsync(SqlConnection db, int idUsuario)
        => db.QueryFirstOrDefaultAsync<UsuarioObjetivo>("sp_Auth_UsuarioObjetivoLeer", new { id = idUsuario });

    public static Task<string?> RolAsync(SqlConnection db, int idUsuario)
        => db.QueryFirstOrDefaultAsync<string>("sp_Auth_UsuarioRolLeer", new { id = idUsuario });

    /// <summary>
    /// A missing user yields an empty string instead of null, so callers can compare the role
    /// directly.
    /// </summary>
    public static async Task<string> RolPorNombreAsync(SqlConnection db, string usuario)
        => await db.QueryFirstOrDefaultAsync<string>("sp_Auth_UsuarioRolPorNombreLeer", new { u = usuario }) ?? "";

    public static Task<string?> NombrePorIdAsync(SqlConnection db, int idUsuario)
        => db.QueryFirstOrDefaultAsync<string>("sp_Auth_UsuarioNombreLeer", new { id = idUsuario });

    public static Task<string?> NombreCanonicoAsync(SqlConnection db, string usuario)
        => db.QueryFirstOrDefaultAsync<string>("sp_Auth_UsuarioNombreCanonicoLeer", new { u = usuario });

    /// <summary>Cuántos Administradores activos hay.</summary>
    public static Task<int> AdminsActivosAsync(SqlConnection db, int exceptoId = 0)
        => db.ExecuteScalarAsync<int>("sp_Auth_AdministradoresActivosContar", new { id = exceptoId });

    /// <summary>
    /// Any count greater than zero means the name is taken. exceptoId is passed as IdUsuario.
    /// </summary>
    public static async Task<bool> NombreOcupadoAsync(SqlConnection db, string usuario, int exceptoId)
        => (await db.ExecuteScalarAsync<int>("sp_Auth_UsuarioNombreOcupadoContar",
            new { Usuario = usuario, IdUsuario = exceptoId })) > 0;

    /// <summary>Datos previos al editar (para comparar y auditar el "antes").</summary>
    public static async Task<UsuarioPrevio?> PrevioAsync(SqlConnection db, int idUsuario)
    {
        // A null result means no user matched, and the company list is then never queried.
        var p = await db.QueryFirstOrDefaultAsync<UsuarioPrevio>("sp_Auth_UsuarioPrevioLeer", new { id = idUsuario });
        if (p is null) return null;
        // If listing the companies throws, the exception is swallowed and Empresas keeps whatever
        // value the read left in it. The "before" snapshot is still returned. Names are joined as
        // "A, B", and an empty result gives an empty string.
        try { p.Empresas = string.Join(", ", await db.QueryAsync<string>("sp_Auth_AsignacionEmpresaPorUsuarioListar", new { id = idUsuario })); } catch { }
        return p;
    }

    public static async Task<int> InsertarAsync(SqlConnection db, UsuarioDatosGuardar u, string hash)
    {
        // Password receives the already-computed hash; this method never hashes anything itself.
        await db.ExecuteAsync("sp_Auth_UsuarioInsertar", new
        {
            u.Usuario, Password = hash, u.NombreCompleto, u.Rol, u.Permisos,
            u.BusinessEntityID, u.Telefono, u.Email, u.EmpresaDefault, PP = u.PermisosPersonalizados
        });
        // The new id is read back by looking up the username just inserted. If no row matches,
        // ExecuteScalarAsync<int> returns 0.
        return await db.ExecuteScalarAsync<int>("sp_Auth_UsuarioIdPorUsuarioLeer", new { Usuario = u.Usuario });
    }

    /// <summary>
    /// Actualiza SIN tocar First/Second (resetear 2FA es acción aparte).
    /// </summary>
    public static Task ActualizarAsync(SqlConnection db, UsuarioDatosGuardar u, bool esOtro)
        => db.ExecuteAsync(@"
UPDATE dbo.Enlace_Users SET Usuario=@Usuario, NombreCompleto=@NombreCompleto, Rol=@Rol,
       Permisos=@Permisos, BusinessEntityID=@BusinessEntityID, Telefono=@Telefono, Email=@Email,
       EmpresaDefault=@EmpresaDefault, PermisosPersonalizados=@PP,
       PermisosVersion = CASE WHEN @esOtro = 1 THEN PermisosVersion ELSE CONVERT(char(36), NEWID()) END
WHERE IdUsuario=@IdUsuario;",
            new
            {
                u.Usuario, u.NombreCompleto, u.Rol, u.Permisos, u.BusinessEntityID, u.Telefono, u.Email,
                u.EmpresaDefault, PP = u.PermisosPersonalizados, u.IdUsuario, esOtro = esOtro ? 1 : 0
            });

    /// <summary>
    /// This write also replaces PasswordHash and, like ActualizarAsync, leaves the 2FA token
    /// columns alone. When esOtro is true the existing PermisosVersion is kept. Otherwise it
    /// becomes a fresh NEWID() text of 36 characters, so any stamp compared against the old value
    /// no longer matches.
    /// </summary>
    public static Task ActualizarConClaveAsync(SqlConnection db, UsuarioDatosGuardar u, string hash, bool esOtro)
        => db.ExecuteAsync(@"
UPDATE dbo.Enlace_Users SET Usuario=@Usuario, PasswordHash=@Password, NombreCompleto=@NombreCompleto, Rol=@Rol,
       Permisos=@Permisos, BusinessEntityID=@BusinessEntityID, Telefono=@Telefono, Email=@Email,
       EmpresaDefault=@EmpresaDefault, PermisosPersonalizados=@PP,
       PermisosVersion = CASE WHEN @esOtro = 1 THEN PermisosVersion ELSE CONVERT(char(36), NEWID()) END
WHERE IdUsuario=@IdUsuario;",
            new
            {
                esOtro = esOtro ? 1 : 0,
                u.Usuario, Password = hash, u.NombreCompleto, u.Rol, u.Permisos, u.BusinessEntityID,
                u.Telefono, u.Email, u.EmpresaDefault, PP = u.PermisosPersonalizados, u.IdUsuario
            });

    /// <summary>Persiste la clave del tablero personalizado.</summary>
    public static Task GuardarTableroAsync(SqlConnection db, int idUsuario, string? clave)
        => db.ExecuteAsync("UPDATE dbo.Enlace_Users SET Tablero=@t WHERE IdUsuario=@id;",
            new { t = clave, id = idUsuario });

    /// <summary>
    /// The delete and the adds are separate calls with no transaction. If an add throws partway,
    /// the earlier delete and any adds already done stay in place.
    /// </summary>
    public static async Task ReemplazarSucursalesAsync(SqlConnection db, int idUsuario, IEnumerable<int> sucursales)
    {
        await db.ExecuteAsync("sp_Auth_AsignacionSucursalBorrar", new { IdUsuario = idUsuario });
        // Duplicates in sucursales are sent as they are, one add call each.
        foreach (var s in sucursales)
            await db.ExecuteAsync("sp_Auth_AsignacionSucursalAgregar", new { IdUsuario = idUsuario, SucursalId = s });
    }

    /// <summary>
    /// Same delete-then-add shape as the branch replacement, also without a transaction.
    /// </summary>
    public static async Task ReemplazarEmpresasAsync(SqlConnection db, int idUsuario, IEnumerable<string> empresas)
    {
        await db.ExecuteAsync("sp_Auth_AsignacionEmpresaBorrar", new { IdUsuario = idUsuario });
        foreach (var e in empresas)
            await db.ExecuteAsync("sp_Auth_AsignacionEmpresaAgregar", new { IdUsuario = idUsuario, EmpresaId = e });
    }

    public static async Task<List<string>> NominaAsignadaAsync(SqlConnection db, int idUsuario)
        => (await db.QueryAsync<string>("sp_Auth_AsignacionNominaPorUsuarioListar", new { id = idUsuario })).ToList();

    public static async Task ReemplazarNominaAsync(SqlConnection db, int idUsuario, IEnumerable<string> dbs)
    {
        // BeginTransaction needs an open connection. When this method opens it, the connection is
        // left open for the caller.
        if (db.State != ConnectionState.Open) await db.OpenAsync();
        // Every delete and add passes tx, so an exception before Commit disposes the transaction
        // uncommitted. The old payroll set then stays intact.
        using var tx = db.BeginTransaction();
        await db.ExecuteAsync("sp_Auth_AsignacionNominaBorrar", new { id = idUsuario }, tx);
        foreach (var n in dbs)
            await db.ExecuteAsync("sp_Auth_AsignacionNominaAgregar", new { id = idUsuario, d = n }, tx);
        tx.Commit();
    }

    /// <summary>
    /// The bool is converted to 1 or 0 before it is written to Activo.
    /// </summary>
    public static Task CambiarActivoAsync(SqlConnection db, int idUsuario, bool activo)
        => db.ExecuteAsync("UPDATE dbo.Enlace_Users SET Activo=@Activo WHERE IdUsuario=@IdUsuario;",
            new { Activo = activo ? 1 : 0, IdUsuario = idUsuario });

    /// <summary>Borra First/Second para forzar enrolamiento de 2FA en el próximo ingreso.</summary>
    public static Task Restablecer2FAAsync(SqlConnection db, int idUsuario)
        => db.ExecuteAsync("UPDATE dbo.Enlace_Users SET AuthToken=NULL, SecondAuthToken=NULL WHERE IdUsuario=@id;",
            new { id = idUsuario });

    /// <summary>
    /// The company assignments are always deleted first. The payroll deletion afterwards may throw
    /// without stopping the method.
    /// </summary>
    public static async Task BorrarEmpresasAsync(SqlConnection db, int idUsuario)
    {
        await db.ExecuteAsync("sp_Auth_AsignacionEmpresaBorrar", new { IdUsuario = idUsuario });
        try { await db.ExecuteAsync("sp_Auth_AsignacionNominaBorrar", new { id = idUsuario }); } catch { }
    }

    public static Task BorrarSucursalesAsync(SqlConnection db, int idUsuario)
        => db.ExecuteAsync("sp_Auth_AsignacionSucursalBorrar", new { IdUsuario = idUsuario });

    /// <summary>
    /// The returned count is whatever ExecuteAsync reports for the procedure, which is not
    /// necessarily the number of user rows deleted.
    /// </summary>
    public static Task<int> EliminarAsync(SqlConnection db, int idUsuario)
        => db.ExecuteAsync("sp_Auth_UsuarioBorrar", new { IdUsuario = idUsuario });

    /// <summary>Rota el sello de permisos: la sesión del usuario vuelve a 2FA en su próxima petición.</summary>
    public static Task RotarSelloAsync(SqlConnection db, string usuario)
        => db.ExecuteAsync("sp_Auth_UsuarioSelloRotar", new { u = usuario });

    public static async Task AuditarAsync(SqlConnection db, string usuario, string accion, string detalle, string ip)
    {
        try
        {
            // Detail text is cut to its first 500 characters: an 800-character detail is stored as
            // characters 0 to 499, and a 120-character one is stored whole.
            if (detalle.Length > 500) detalle = detalle[..500];
            // Any exception, including a null detalle failing on Length, is caught below, so
            // callers always see this method finish.
            await db.ExecuteAsync(@"INSERT INTO dbo.Enlace_Auditoria (Usuario, Accion, Detalle, Ip) VALUES (@Usuario, @Accion, @Detalle, @IP);",
                new { Usuario = usuario, Accion = accion, Detalle = detalle, IP = ip });
        }
        catch { /* la bitácora no debe tumbar la operación */ }
    }
}
