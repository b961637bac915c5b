/*
 * Administers portal accounts and permission profiles in the Portal database, whose connection
 * string is read from configuration under the name "Portal". Each public operation opens its own
 * SqlConnection and runs a chain of guard checks, any of which returns a ResultadoUsuarios or
 * ResultadoPerfil error early. Once the guards pass, it writes through extension methods on that
 * connection. It then invalidates PermisosUsuarioCache, cuts live sessions through
 * ActiveSessionService and records the change with LogActividadPortalAsync. Saving an account
 * applies role rules, license seat checks and the client-profile filter, and only then does
 * GuardarAccesosAsync store dashboard, branch, company, payroll and accounting access.
 * PantallaAsync gathers everything the management screen needs and falls back to empty or null
 * lists when an optional source fails.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using TablerosInicio = EnlaceComercialPro.Services.TablerosCatalogo;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Gestión de usuarios y perfiles del Portal: altas y ediciones de cuentas, activación, eliminación,
/// restablecimiento del 2FA, cierre de sesiones, catálogo de perfiles y carga de la pantalla.
/// Toda la información vive en la base del Portal (<see cref="Cadena"/>); cada cambio queda auditado.
/// </summary>
public sealed class GestionUsuariosServicio
{
    /// <summary>Perfiles que requieren confirmación al crearse, con el motivo que se muestra.</summary>
    private static readonly Dictionary<string, string> PerfilesConConfirmacion = new(StringComparer.OrdinalIgnoreCase)
    {
        ["Admin"] = "se parece al perfil Administrador",
        ["Superadmin"] = "se parece al superusuario",
        ["Root"] = "se parece al superusuario",
        ["Sistema"] = "está reservado para procesos internos",
        ["Soporte"] = "se parece al perfil de soporte interno",
        ["Auditor"] = "se parece al perfil de auditoría",
    };

    /// <summary>Perfiles que nunca pueden ser internos.</summary>
    private static readonly string[] PerfilesNoInternos =
    {
        PortalUsuariosRepositorio.RolCliente,
        PortalUsuariosRepositorio.RolClienteAdministrador,
        PortalUsuariosRepositorio.RolClienteConsulta,
        PortalUsuariosRepositorio.RolTrabajador,
    };

    /// <summary>Rol de los empleados de nómina.</summary>
    public static bool EsRolTrabajador(string? rol)
        => (rol ?? "").Trim()
            .Equals(PortalUsuariosRepositorio.RolTrabajador, StringComparison.OrdinalIgnoreCase);

    private readonly IConfiguration _config;
    private readonly ILicenseService _licencia;
    /// <summary>
    /// In-memory session registry; KickUser, KickTokenByHash and ResolverUsuarioPorHash are the
    /// only calls made on it here.
    /// </summary>
    private readonly ActiveSessionService _sesiones;
    private readonly IEmpresaDiscoveryService _discovery;
    /// <summary>
    /// Payroll company catalogue, used both to filter chosen payroll companies in
    /// GuardarAccesosAsync and to list the payroll options in PantallaAsync.
    /// </summary>
    private readonly INominaEmpresaCatalog _nomina;
    /// <summary>
    /// Used only to resolve IContabilidadEmpresaService on demand; when no implementation is
    /// registered, GetService yields null and the accounting lists end up empty or null.
    /// </summary>
    private readonly IServiceProvider _sp;
    private readonly ILogger<GestionUsuariosServicio> _log;

    public GestionUsuariosServicio(IConfiguration config,
        ILicenseService licencia,
        ActiveSessionService sesiones,
        IEmpresaDiscoveryService discovery,
        INominaEmpresaCatalog nomina,
        IServiceProvider sp,
        ILogger<GestionUsuariosServicio> log)
    {
        _config = config;
        _licencia = licencia;
        _sesiones = sesiones;
        _discovery = discovery;
        _nomina = nomina;
        _sp = sp;
        _log = log;
    }

    /// <summary>Cadena de la base del Portal, donde viven las cuentas y el catálogo de perfiles.</summary>
    public string Cadena => _config.GetConnectionString("Portal") ?? string.Empty;

    /// <summary>Cierra la sesión en memoria de un usuario para que el cambio surta efecto de inmediato.</summary>
    private void CerrarSesionViva(string? usuario)
    {
        // Exceptions from KickUser are swallowed so that a failed in-memory cut never aborts an
        // operation whose database write has already happened; every caller invokes this after
        // writing.
        try
        {
            // A blank login skips the call, which matters in EliminarAsync, where the target may
            // be null.
            if (!string.IsNullOrWhiteSpace(usuario)) _sesiones.KickUser(usuario);
        }
        catch { /* corte extra; no debe impedir la operación */ }
    }

    /// <summary>
    /// A blank actor name is recorded as "?" so every audit row names some actor; the actor's IP is
    /// passed through unchanged.
    /// </summary>
    private static Task AuditarAsync(SqlConnection db, ActorUsuarios actor, string accion, string detalle)
        => db.LogActividadPortalAsync(string.IsNullOrWhiteSpace(actor.Nombre) ? "?" : actor.Nombre,
            accion, detalle, actor.Ip);

    /// <summary>
    /// Exposes PortalUsuariosRepositorio.Resumir to other types in the assembly; it is the same
    /// shortening applied to long lists in the create-user audit text.
    /// </summary>
    internal static string ResumenParaAuditoria(string? x) => PortalUsuariosRepositorio.Resumir(x);

    // ===================================================================
    // USUARIOS
    // ===================================================================

    /// <summary>
    /// Altas y ediciones de usuario. El rol Administrador solo puede otorgarlo quien tenga
    /// <see cref="ActorUsuarios.PuedeOtorgarAdmin"/>.
    /// </summary>
    public async Task<ResultadoUsuarios> GuardarAsync(GuardarUsuarioSolicitud s, ActorUsuarios actor)
    {
        // An idUsuario of 0 selects the create path throughout the method; any other id is an edit
        // and must match an existing row.
        await using var db = new SqlConnection(Cadena);
        var idUsuario = s.IdUsuario;
        var usuario = s.Usuario;
        var permisos = s.Permisos;
        var empresaDefault = s.EmpresaDefault;
        var empresasAutorizadas = s.EmpresasAutorizadas;
        // A null role becomes empty and the value is trimmed; on edit an empty role is later
        // replaced by the stored one, so callers may omit it to keep the current role.
        var rol = (s.Rol ?? "").Trim();

        // Roles ligados a un empleado o a un cliente: exigen la entidad y la empresa.
        if (PortalUsuariosRepositorio.RolRequiereEntidad(rol))
        {
            // esTrabajador decides which entity the missing-entity message names and which
            // permission set is applied below.
            var esTrabajador = rol.Equals(PortalUsuariosRepositorio.RolTrabajador, StringComparison.OrdinalIgnoreCase);
            // A missing id or any value of 0 or less is rejected, so an entity-bound account
            // always stores a positive BusinessEntityId.
            if (!s.BusinessEntityId.HasValue || s.BusinessEntityId.Value <= 0)
                return ResultadoUsuarios.Error(esTrabajador
                    ? "Elija el empleado al que pertenece la cuenta."
                    : "Elija el cliente al que pertenece la cuenta.", StatusCodes.Status200OK);
            if (string.IsNullOrEmpty(empresaDefault))
                return ResultadoUsuarios.Error("Elija la empresa a la que pertenece el empleado.", StatusCodes.Status200OK);
            // For the worker role the submitted permissions are discarded in favour of the fixed
            // PermisosTrabajador set. Other entity-bound roles keep their submission minus the
            // internal-only permissions.
            permisos = esTrabajador
                ? PermisosCatalogo.PermisosTrabajador
                : PermisosCatalogo.QuitarSoloInternos(permisos);
        }

        // Stays null on create; later checks use it to tell edits apart and to compare against the
        // stored role and login.
        UsuarioObjetivo? previo = null;
        if (idUsuario != 0)
        {
            // A non-zero id that matches no row ends the request rather than falling through to a
            // create.
            previo = await db.ObtenerUsuarioPorIdAsync(idUsuario);
            if (previo == null)
                return ResultadoUsuarios.Error("El usuario no existe.", StatusCodes.Status200OK);
            if (string.IsNullOrEmpty(rol))
                rol = previo.Rol;

            // El login asignado es inmutable tras crear la cuenta.
            var coincidencia = PortalUsuariosRepositorio.ValidarCambioDeUsuario(previo.Usuario, usuario);
            // Any non-null message from ValidarCambioDeUsuario aborts the edit before the role and
            // license checks run.
            if (coincidencia != null)
                return ResultadoUsuarios.Error(coincidencia, StatusCodes.Status200OK);

            // Un trabajador que pasa a otro rol ocupa un lugar de la licencia.
            if (EsRolTrabajador(previo.Rol) && !EsRolTrabajador(rol))
            {
                // Only the move from worker to another role consumes a seat, so moves between
                // non-worker roles, or into the worker role, skip this check.
                // ValidarCupoUsuarioAsync yields null when a seat is free.
                var errorLicencia = await _licencia.ValidarCupoUsuarioAsync();
                if (errorLicencia != null)
                    return ResultadoUsuarios.Error(errorLicencia, StatusCodes.Status200OK);
            }
        }

        // Evaluated on the final role, after a blank role has been replaced by the stored one.
        var esAdmin = PortalUsuariosRepositorio.EsRolAdministrador(rol);
        // On create previo is null, so the grant check below always applies. On edit, an account
        // that already holds the Administrador role can be saved by an actor without
        // PuedeOtorgarAdmin; the role comparison ignores case, so 'administrador' stored and
        // 'Administrador' submitted count as the same.
        var mismoRol = previo != null && rol.Equals(previo.Rol, StringComparison.OrdinalIgnoreCase);
        if (esAdmin && !actor.PuedeOtorgarAdmin && !mismoRol)
            return ResultadoUsuarios.Error("Solo un Administrador puede asignar el rol Administrador.", StatusCodes.Status200OK);

        if (previo != null)
        {
            // A superuser account can be edited only by the superuser, whatever other rights the
            // actor has.
            if (PortalUsuariosRepositorio.EsSuperusuario(previo.Usuario)
                && !PortalUsuariosRepositorio.EsSuperusuario(actor.Nombre))
                return ResultadoUsuarios.Error("Solo el superusuario puede editar su propia cuenta.", StatusCodes.Status200OK);

            var eraAdmin = PortalUsuariosRepositorio.EsRolAdministrador(previo.Rol);
            // An administrator without PuedeOtorgarAdmin may still edit their own account, because
            // actor.Es matches the stored login.
            if (eraAdmin && !actor.PuedeOtorgarAdmin && !actor.Es(previo.Usuario))
                return ResultadoUsuarios.Error("Solo un Administrador puede editar a otro Administrador.", StatusCodes.Status200OK);

            // No se puede quitar el rol al último Administrador.
            if (eraAdmin && !esAdmin && await db.ContarAdministradoresActivosAsync(idUsuario) == 0)
                return ResultadoUsuarios.Error("El rol Administrador no se puede cambiar desde esta pantalla.", StatusCodes.Status200OK);
        }

        // Client-profile validation may rewrite both company values, so its results replace the
        // submitted ones before anything else reads them.
        var (errorPerfil, empresasPerfil, empresaDefaultPerfil) =
            await ValidarPerfilClienteAsync(db, rol, permisos, empresaDefault, empresasAutorizadas);
        if (errorPerfil != null)
            return ResultadoUsuarios.Error(errorPerfil, StatusCodes.Status200OK);
        empresasAutorizadas = empresasPerfil;
        empresaDefault = empresaDefaultPerfil;

        // An empty or blank permission string is stored as PermisosCatalogo.SinPermisos instead of
        // an empty value.
        var permisosFinales = string.IsNullOrWhiteSpace(permisos) ? PermisosCatalogo.SinPermisos : permisos;

        // Permisos personalizados = distintos de los del perfil asignado.
        var permisosPersonalizados = false;
        // The flag compares the submitted permissions, not permisosFinales, ordinally against the
        // profile's stored set, so differences in order or case count as customised. A profile
        // with no stored set marks the account customised, and a failing query leaves the flag
        // false.
        try
        {
            await db.AsegurarCatalogoPerfilesAsync(Cadena);
            var permisosPerfil = await db.ObtenerPermisosPerfilAsync(rol);
            permisosPersonalizados = permisosPerfil == null || !string.Equals(permisos ?? "", permisosPerfil);
        }
        catch { }

        // An empty default company becomes null; any other value is trimmed.
        string? empDefaultFinal = string.IsNullOrEmpty(empresaDefault) ? null : empresaDefault.Trim();

        // Un Administrador tiene acceso a todas las empresas registradas.
        if (esAdmin)
        {
            try
            {
                // Administrators receive every company that discovery lists, deduplicated ignoring
                // case, and this replaces whatever companies were submitted. If the list is empty
                // or discovery throws, the submitted companies stay in force.
                var todas = (await _discovery.ListarEmpresasAsync(false, default))
                    .Select(e => e.DbName)
                    .Where(n => !string.IsNullOrEmpty(n))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
                if (todas.Count > 0)
                {
                    empresasAutorizadas = string.Join(",", todas);
                    // With no default chosen, the first discovered company becomes the default;
                    // for example, companies [A, B] with no default give default A.
                    if (string.IsNullOrEmpty(empDefaultFinal))
                        empDefaultFinal = todas[0];
                }
            }
            catch (Exception) { }
        }

        // The phone is trimmed and has its inner spaces removed, so ' 55 1234 5678 ' is stored as
        // '5512345678'. The email is only trimmed, and a BusinessEntityId of 0 is stored as null.
        var datos = new UsuarioDatosGuardar(
            idUsuario,
            usuario ?? "",
            s.NombreCompleto,
            rol,
            permisosFinales,
            s.BusinessEntityId is null or 0 ? null : s.BusinessEntityId,
            string.IsNullOrWhiteSpace(s.Telefono) ? "" : s.Telefono.Trim().Replace(" ", ""),
            string.IsNullOrWhiteSpace(s.Email) ? "" : s.Email.Trim(),
            empDefaultFinal,
            permisosPersonalizados);

        var idGuardado = idUsuario;
        UsuarioPrevio? anterior = null;
        if (idUsuario == 0)
        {
            // The create path passes id 0 here, while the edit path passes the account's own id
            // and reports the clash as another account.
            if (await db.ExisteUsuarioAsync(usuario, 0))
                return ResultadoUsuarios.Error("Ya existe una cuenta con ese usuario.", StatusCodes.Status200OK);

            // The seat limit applies only when a cached license exists, is valid, has a positive
            // MaxUsers and is not on the unlimited plan; with no cached license, creation skips
            // the seat check.
            var licencia = _licencia.GetCachedLicense();
            if (licencia != null && licencia.IsValid && licencia.MaxUsers > 0
                && licencia.Plan != PortalUsuariosRepositorio.PlanSinLimiteUsuarios)
            {
                int actuales;
                try
                {
                    // If the current users cannot be counted, the creation is refused.
                    actuales = await _licencia.GetCurrentUserCountAsync();
                }
                catch (Exception)
                {
                    return ResultadoUsuarios.Error("No se pudo verificar el límite de usuarios de la licencia.", StatusCodes.Status200OK);
                }
                // The check is inclusive: with MaxUsers 10 and 10 counted users, the new account
                // is refused and the message reads "(10 de 10)".
                if (actuales >= licencia.MaxUsers)
                    return ResultadoUsuarios.Error(
                        $"Se alcanzó el límite de usuarios de la licencia ({actuales} de {licencia.MaxUsers}).",
                        StatusCodes.Status200OK);
            }

            // Password policy is the last create check before the insert, so any other error is
            // reported first.
            if (!PoliticaContrasena.Validar(s.Password, out var errorPassword))
                return ResultadoUsuarios.Error(errorPassword, StatusCodes.Status200OK);

            // The returned id replaces 0; GuardarAccesosAsync and the audit both use it.
            idGuardado = await db.CrearUsuarioAsync(datos, SeguridadPassProServicio.HashCargaMasiva(s.Password));
        }
        else
        {
            if (await db.ExisteUsuarioAsync(usuario, idUsuario))
                return ResultadoUsuarios.Error("Otra cuenta ya usa ese usuario.", StatusCodes.Status200OK);

            try
            {
                // The snapshot feeds the audit diff. If loading it fails, anterior stays null and
                // the audit lists only a password change, or "sin cambios".
                anterior = await db.ObtenerUsuarioPrevioAsync(idUsuario);
            }
            catch { }

            // Editar la cuenta propia no cierra la sesión con la que se está trabajando.
            var cerrarSesion = !actor.Es(usuario);
            // A blank password keeps the current one. Otherwise the new password must pass
            // PoliticaContrasena before it is stored through HashCargaMasiva, and cerrarSesion is
            // passed to the repository on both branches.
            if (string.IsNullOrWhiteSpace(s.Password))
            {
                await db.ActualizarUsuarioAsync(datos, cerrarSesion);
            }
            else
            {
                if (!PoliticaContrasena.Validar(s.Password, out var errorPassword))
                    return ResultadoUsuarios.Error(errorPassword, StatusCodes.Status200OK);
                await db.ActualizarUsuarioConPasswordAsync(datos,
                    SeguridadPassProServicio.HashCargaMasiva(s.Password), cerrarSesion);
            }

            // The cache entry is dropped on every edit, including self-edits where no session is
            // closed.
            PermisosUsuarioCache.Invalidar(idUsuario);
            if (cerrarSesion)
                CerrarSesionViva(usuario);
        }

        // Access rows are written only after the account row exists, using idGuardado so that a
        // new account gets its freshly assigned id.
        await GuardarAccesosAsync(db, s, actor, idGuardado, usuario, empresasAutorizadas, empDefaultFinal);

        if (idUsuario == 0)
        {
            await AuditarAsync(db, actor, "Crear usuario",
                $"Usuario '{usuario}' (id {idGuardado}), rol '{rol}', empresa default '{empDefaultFinal}', " +
                $"empresas: {PortalUsuariosRepositorio.Resumir(empresasAutorizadas)}, " +
                $"permisos: {PortalUsuariosRepositorio.Resumir(permisosFinales)}.");
        }
        else
        {
            // The audit action is a role change when the stored role differs ignoring case; for
            // example, role 'A' becoming 'B' is logged as "Cambiar rol de usuario" with "rol: 'A'
            // → 'B'".
            var cambios = Diferencias(anterior, usuario, rol, permisosFinales, empDefaultFinal, empresasAutorizadas);
            // A new password appears in the audit only as a note, without its value.
            if (!string.IsNullOrWhiteSpace(s.Password))
                cambios.Add("contraseña restablecida");
            var accion = anterior != null && !string.Equals(anterior.Rol, rol, StringComparison.OrdinalIgnoreCase)
                ? "Cambiar rol de usuario"
                : "Editar usuario";
            await AuditarAsync(db, actor, accion,
                $"Usuario '{usuario}' (id {idUsuario}): "
                + (cambios.Count > 0 ? string.Join("; ", cambios) : "sin cambios") + ".");
        }

        // Create and edit differ only in the message; both return 200 with the last flag false.
        return new ResultadoUsuarios(true, idUsuario == 0 ? "Usuario creado." : "Usuario guardado",
            StatusCodes.Status200OK, false);
    }

    /// <summary>Lista legible de lo que cambia entre la cuenta guardada y la nueva, para la auditoría.</summary>
    private static List<string> Diferencias(UsuarioPrevio? p, string usuario, string rol,
        string permisosFinales, string? empDefaultFinal, string? empresasAutorizadas)
    {
        var cambios = new List<string>();
        // With no previous snapshot no difference can be computed, and an empty list is returned.
        if (p == null)
            return cambios;

        // The login is compared ordinally, so a case-only change is recorded; the role and
        // default-company comparisons ignore case.
        if (!string.Equals(p.Usuario, usuario, StringComparison.Ordinal))
            cambios.Add($"usuario: '{p.Usuario}' → '{usuario}'");
        if (!string.Equals(p.Rol, rol, StringComparison.OrdinalIgnoreCase))
            cambios.Add($"rol: '{p.Rol}' → '{rol}'");
        // Both sides go through NormalizarLista before comparing, and the audit shows the
        // normalised forms.
        if (PortalUsuariosRepositorio.NormalizarLista(p.Permisos) != PortalUsuariosRepositorio.NormalizarLista(permisosFinales))
            cambios.Add($"permisos: [{PortalUsuariosRepositorio.NormalizarLista(p.Permisos)}] → " +
                        $"[{PortalUsuariosRepositorio.NormalizarLista(permisosFinales)}]");
        if (!string.Equals(p.EmpresaDefault, empDefaultFinal ?? "", StringComparison.OrdinalIgnoreCase))
            cambios.Add($"empresa default: '{p.EmpresaDefault}' → '{empDefaultFinal}'");
        // Companies are compared only when the snapshot carries a list. With no authorized
        // companies, the new side falls back to the default company, which is the same fallback
        // GuardarAccesosAsync uses when writing.
        if (p.Empresas != null)
        {
            var nuevas = !string.IsNullOrWhiteSpace(empresasAutorizadas)
                ? PortalUsuariosRepositorio.NormalizarLista(empresasAutorizadas)
                : PortalUsuariosRepositorio.NormalizarLista(empDefaultFinal);
            if (PortalUsuariosRepositorio.NormalizarLista(p.Empresas) != nuevas)
                cambios.Add($"empresas: [{PortalUsuariosRepositorio.NormalizarLista(p.Empresas)}] → [{nuevas}]");
        }
        return cambios;
    }

    /// <summary>
    /// Guarda tablero de inicio, sucursales, empresas autorizadas y, si la solicitud las trae, las empresas
    /// de nómina y de contabilidad. Los fallos de cada bloque no detienen los demás.
    /// </summary>
    private async Task GuardarAccesosAsync(SqlConnection db, GuardarUsuarioSolicitud s, ActorUsuarios actor,
        int realId, string usuario, string? empresasAutorizadas, string? empDefaultFinal)
    {
        // Each block has its own try, so a failure in one does not stop the blocks after it;
        // failures are swallowed without logging.
        try
        {
            // When TablerosInicio.Buscar returns null, null is stored as the start dashboard.
            await db.GuardarTableroInicioAsync(realId, TablerosInicio.Buscar(s.TableroInicio)?.Clave);
        }
        catch (Exception) { }

        try
        {
            // Branch ids are parsed from a comma list, and entries that are unparsable (mapped to
            // -1), zero or negative are dropped. For example, '3, x,0,7' saves [3, 7]; duplicates
            // are not removed here.
            var sucursales = string.IsNullOrWhiteSpace(s.Sucursales)
                ? Enumerable.Empty<int>()
                : s.Sucursales.Split(',')
                    .Select(x => int.TryParse(x.Trim(), out var n) ? n : -1)
                    .Where(v => v > 0);
            // An empty Sucursales value still calls the save, with an empty list.
            await db.GuardarSucursalesAsync(realId, sucursales.ToList());
        }
        catch (Exception) { }

        try
        {
            List<string> empresas;
            // With no authorized companies, only the default company is saved; with neither, an
            // empty list is saved. Entries are trimmed and blanks dropped, but duplicates are
            // kept.
            if (string.IsNullOrWhiteSpace(empresasAutorizadas))
                empresas = string.IsNullOrWhiteSpace(empDefaultFinal)
                    ? new List<string>()
                    : new List<string> { empDefaultFinal };
            else
                empresas = empresasAutorizadas.Split(',')
                    .Select(x => x.Trim())
                    .Where(x => !string.IsNullOrWhiteSpace(x))
                    .ToList();
            await db.GuardarEmpresasAsync(realId, empresas);
        }
        catch (Exception) { }

        // Payroll access is touched only when the request carries the field. Null leaves stored
        // assignments alone, while an empty string reaches the save as an empty list.
        if (s.EmpresasNomina != null)
        {
            string? antes = null;
            string? despues = null;
            try
            {
                // The current list is read first so the change can be audited.
                var previas = await db.ObtenerEmpresasNominaAsync(realId);
                antes = string.Join(",", previas);

                // Solo se aceptan empresas que existen en el catálogo de nómina.
                var validas = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                // If the payroll catalogue cannot be read, validas stays empty and every chosen
                // company is filtered out.
                try
                {
                    foreach (var empresa in await _nomina.ListAsync(false))
                        validas.Add(empresa.Db);
                }
                catch { }

                // For example, 'A, a,B,X' with catalogue {A, B} saves [A, B]; the case-insensitive
                // Distinct keeps the first spelling.
                var elegidas = s.EmpresasNomina.Split(',')
                    .Select(x => x.Trim())
                    .Where(x => x.Length > 0 && validas.Contains(x))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
                await db.GuardarEmpresasNominaAsync(realId, elegidas);
                despues = string.Join(",", elegidas.OrderBy(x => x, StringComparer.OrdinalIgnoreCase));
            }
            catch (Exception) { }

            // despues stays null if any step above throws, which suppresses the audit. Otherwise
            // an entry is written only when the before and after texts differ ignoring case.
            if (despues != null && !string.Equals(antes ?? "", despues, StringComparison.OrdinalIgnoreCase))
                await AuditarAsync(db, actor, "Empresas de nómina",
                    $"Usuario '{usuario}' (id {realId}), nómina: [{antes}] → [{despues}].");
        }

        if (s.EmpresasContab != null)
        {
            try
            {
                // The accounting service is optional; when none is registered the valid set is
                // empty.
                var servicio = _sp.GetService<IContabilidadEmpresaService>();
                IEnumerable<string> catalogo = servicio == null
                    ? Array.Empty<string>()
                    : (await servicio.CatalogoAsync()).Select(e => e.Db);
                var validas = new HashSet<string>(catalogo, StringComparer.OrdinalIgnoreCase);

                // Accounting assignments are read and written through IConfiguration extensions,
                // not the Portal connection. GuardarEmpresasContabAsync receives the raw split
                // list and the valid set, and returns what it kept.
                var antes = string.Join(",", await _config.ObtenerEmpresasContabAsync(realId));
                var guardadas = await _config.GuardarEmpresasContabAsync(realId, s.EmpresasContab.Split(','), validas);
                var despues = string.Join(",", guardadas.OrderBy(x => x, StringComparer.OrdinalIgnoreCase));

                if (!string.Equals(antes, despues, StringComparison.OrdinalIgnoreCase))
                    await AuditarAsync(db, actor, "Empresas de contabilidad",
                        $"Usuario '{usuario}' (id {realId}), contabilidad: [{antes}] → [{despues}].");
            }
            catch (Exception) { }
        }
    }

    /// <summary>
    /// Un perfil de cliente no puede llevar permisos internos y limita las empresas a las del cliente.
    /// Devuelve el error (o null), las empresas autorizadas y la empresa default resultantes.
    /// </summary>
    private static async Task<(string? Error, string EmpresasAutorizadas, string EmpresaDefault)> ValidarPerfilClienteAsync(
        SqlConnection db, string rol, string? permisos, string? empresaDefault, string? empresasAutorizadas)
    {
        // A role counts as a client profile if it is one of the built-in client roles, or if its
        // catalogue row is marked non-internal (0); a failed lookup leaves it non-client.
        var esCliente = PortalUsuariosRepositorio.EsRolCliente(rol);
        if (!esCliente)
        {
            try
            {
                esCliente = await db.ObtenerPerfilEsInternoAsync(rol) == 0;
            }
            catch { }
        }

        // Non-client roles pass through unchanged, with null company values turned into empty
        // strings.
        if (!esCliente)
            return (null, empresasAutorizadas ?? "", empresaDefault ?? "");

        // Any internal-only permission in a client profile yields an error that lists them, such
        // as "...no puede llevar permisos internos: p1, p2.".
        var internos = PermisosCatalogo.SoloInternosDe(permisos);
        if (internos.Count > 0)
            return ($"El perfil '{rol}' es de cliente y no puede llevar permisos internos: {string.Join(", ", internos)}.",
                empresasAutorizadas ?? "", empresaDefault ?? "");

        // Companies are narrowed by EmpresasDeCliente; when no default was given, the resulting
        // companies string is also returned as the default.
        var empresas = PortalUsuariosRepositorio.EmpresasDeCliente(empresaDefault, empresasAutorizadas);
        return (null, empresas, string.IsNullOrEmpty(empresaDefault) ? empresas : empresaDefault);
    }

    /// <summary>Cuántas cuentas del portal tienen el rol de trabajador de nómina.</summary>
    public async Task<int> CuentasTrabajadorAsync()
    {
        await using var db = new SqlConnection(Cadena);
        // Counts the accounts holding RolTrabajador, with null as the second argument.
        return await db.ContarUsuariosPorRolAsync(PortalUsuariosRepositorio.RolTrabajador, null);
    }

    /// <summary>Si la cuenta es de un trabajador de nómina; <c>false</c> si el id es 0 (alta).</summary>
    public async Task<bool> EsCuentaTrabajadorAsync(int idUsuario)
    {
        // Ids of 0 or less return false without opening a connection.
        if (idUsuario <= 0) return false;
        await using var db = new SqlConnection(Cadena);
        // The role is looked up by id, with null for the login argument, then trimmed and compared
        // ignoring case.
        return EsRolTrabajador(await db.ObtenerRolCuentaAsync(idUsuario, null));
    }

    /// <summary>Activa o desactiva una cuenta.</summary>
    public async Task<ResultadoUsuarios> CambiarEstadoAsync(int idUsuario, bool activo, ActorUsuarios actor)
    {
        await using var db = new SqlConnection(Cadena);
        // A missing account returns 404, whereas GuardarAsync reports its errors with 200.
        var objetivo = await db.ObtenerUsuarioPorIdAsync(idUsuario);
        if (objetivo == null)
            return ResultadoUsuarios.Error("El usuario no existe.", StatusCodes.Status404NotFound);
        // Worker accounts are never activated or deactivated here; they get the TrabajadorNomina
        // result.
        if (EsRolTrabajador(objetivo.Rol))
            return ResultadoUsuarios.TrabajadorNomina();

        var estabaActivo = objetivo.Activo;
        var esAdmin = PortalUsuariosRepositorio.EsRolAdministrador(objetivo.Rol);

        // These checks run only on an inactive-to-active transition: a license seat must be free,
        // and only an actor with PuedeOtorgarAdmin may activate an administrator. Re-activating an
        // already active account skips them.
        if (activo && !estabaActivo)
        {
            var errorLicencia = await _licencia.ValidarCupoUsuarioAsync();
            if (errorLicencia != null)
                return ResultadoUsuarios.Error(errorLicencia, StatusCodes.Status403Forbidden);
            if (esAdmin && !actor.PuedeOtorgarAdmin)
                return ResultadoUsuarios.Error("Solo un Administrador puede activar a otro Administrador.", StatusCodes.Status403Forbidden);
        }

        if (!activo)
        {
            // Deactivation guards run in order (superuser, sole active administrator, then
            // admin-over-admin rights), and the first failing one is reported.
            if (PortalUsuariosRepositorio.EsSuperusuario(objetivo.Usuario))
                return ResultadoUsuarios.Error("La cuenta del superusuario no se puede desactivar.", StatusCodes.Status403Forbidden);
            // With 0 passed, a count of 1 blocks deactivating any administrator and a count of 2
            // allows it.
            if (esAdmin && await db.ContarAdministradoresActivosAsync(0) <= 1)
                return ResultadoUsuarios.Error("La única cuenta Administradora está activa; no se puede desactivar.", StatusCodes.Status403Forbidden);
            // An administrator without PuedeOtorgarAdmin may deactivate their own account, as long
            // as another active administrator remains.
            if (esAdmin && !actor.PuedeOtorgarAdmin && !actor.Es(objetivo.Usuario))
                return ResultadoUsuarios.Error("Solo un Administrador puede desactivar a otro Administrador.", StatusCodes.Status403Forbidden);
        }

        // The flag is written and audited even when it already holds the requested value.
        await db.CambiarActivoAsync(idUsuario, activo);
        PermisosUsuarioCache.Invalidar(idUsuario);
        // Only deactivation cuts the live session.
        if (!activo)
            CerrarSesionViva(objetivo.Usuario);

        await AuditarAsync(db, actor, activo ? "Activar usuario" : "Desactivar usuario",
            $"Usuario '{objetivo.Usuario}' (id {idUsuario}), rol '{objetivo.Rol}': {(activo ? "activado" : "desactivado")}.");
        return new ResultadoUsuarios(true, "", StatusCodes.Status200OK, false);
    }

    /// <summary>Restablece el 2FA de una cuenta para que vuelva a configurarse por QR. No cambia la contraseña.</summary>
    public async Task<ResultadoUsuarios> Restablecer2FAAsync(int idUsuario, ActorUsuarios actor)
    {
        await using var db = new SqlConnection(Cadena);
        var objetivo = await db.ObtenerUsuarioPorIdAsync(idUsuario);
        // A row with a blank login is treated as missing, because the token and session steps
        // below are keyed by login.
        if (objetivo == null || string.IsNullOrWhiteSpace(objetivo.Usuario))
            return ResultadoUsuarios.Error("El usuario no existe.", StatusCodes.Status404NotFound);
        if (EsRolTrabajador(objetivo.Rol))
            return ResultadoUsuarios.TrabajadorNomina();
        // Self-reset is refused before any other check, even for administrators.
        if (actor.Es(objetivo.Usuario))
            return ResultadoUsuarios.Error("No puedes reiniciar el 2FA de tu propia cuenta.", StatusCodes.Status403Forbidden);
        if (PortalUsuariosRepositorio.EsSuperusuario(objetivo.Usuario))
            return ResultadoUsuarios.Error("El 2FA del superusuario no se puede restablecer desde aquí.", StatusCodes.Status403Forbidden);
        if (PortalUsuariosRepositorio.EsRolAdministrador(objetivo.Rol) && !actor.PuedeOtorgarAdmin)
            return ResultadoUsuarios.Error("Solo un Administrador puede restablecer el 2FA de otro Administrador.", StatusCodes.Status403Forbidden);
        // An account without active 2FA is refused, so no empty reset is ever audited.
        if (!objetivo.Totp)
            return ResultadoUsuarios.Error("El usuario no tiene 2FA activo.", StatusCodes.Status403Forbidden);

        // After the TOTP is cleared, the cache entry, the stored tokens and the live session are
        // all dropped, so the account's current logins end.
        await db.RestablecerTotpAsync(idUsuario);
        PermisosUsuarioCache.Invalidar(idUsuario);
        await PortalUsuariosRepositorio.InvalidarTokensUsuarioAsync(Cadena, objetivo.Usuario);
        CerrarSesionViva(objetivo.Usuario);

        await AuditarAsync(db, actor, "Restablecer 2FA",
            $"2FA de '{objetivo.Usuario}' (id {idUsuario}), rol '{objetivo.Rol}' restablecido.");
        return new ResultadoUsuarios(true,
            $"2FA de '{objetivo.Usuario}' restablecido; deberá configurarlo de nuevo al entrar.",
            StatusCodes.Status200OK, false);
    }

    /// <summary>Elimina una cuenta con sus accesos y sesiones.</summary>
    public async Task<ResultadoUsuarios> EliminarAsync(int idUsuario, ActorUsuarios actor)
    {
        await using var db = new SqlConnection(Cadena);
        var objetivo = await db.ObtenerUsuarioPorIdAsync(idUsuario);
        // When the id has no row, all guards are skipped and deletion is still attempted; the
        // outcome then rests on the count that EliminarUsuarioAsync returns.
        if (objetivo != null)
        {
            if (EsRolTrabajador(objetivo.Rol))
                return ResultadoUsuarios.TrabajadorNomina();

            var esAdmin = PortalUsuariosRepositorio.EsRolAdministrador(objetivo.Rol);
            // The sole-admin check precedes the superuser check, so a superuser who is also the
            // only active administrator gets the admin message.
            if (esAdmin && await db.ContarAdministradoresActivosAsync(0) <= 1)
                return ResultadoUsuarios.Error("No se puede eliminar la única cuenta Administradora.", StatusCodes.Status200OK);
            if (PortalUsuariosRepositorio.EsSuperusuario(objetivo.Usuario))
                return ResultadoUsuarios.Error("La cuenta del superusuario no se puede eliminar.", StatusCodes.Status200OK);
            if (esAdmin && !actor.PuedeOtorgarAdmin)
                return ResultadoUsuarios.Error("Solo un Administrador puede eliminar a otro Administrador.", StatusCodes.Status200OK);
            // Self-deletion is checked last.
            if (actor.Es(objetivo.Usuario))
                return ResultadoUsuarios.Error("No puedes eliminar la cuenta con la que estás entrando.", StatusCodes.Status200OK);
        }

        // Access rows are removed first, and branch accounts only if that succeeded; errors in
        // either are ignored so that the main delete still runs.
        try
        {
            await db.EliminarAccesosUsuarioAsync(idUsuario);
            try
            {
                await _config.EliminarCuentaEnSucursalesAsync(idUsuario);
            }
            catch { }
        }
        catch (Exception) { }

        try
        {
            // Stored sessions are deleted before the account row, and a failure here is ignored.
            await db.EliminarSesionesUsuarioAsync(idUsuario);
        }
        catch (Exception) { }

        // The cache is invalidated whatever the count; zero deleted rows returns 404 with no
        // session cut and no audit.
        var eliminados = await db.EliminarUsuarioAsync(idUsuario);
        PermisosUsuarioCache.Invalidar(idUsuario);
        if (eliminados <= 0)
            return ResultadoUsuarios.Error("No se pudo eliminar el usuario.", StatusCodes.Status404NotFound);

        // When objetivo is null, CerrarSesionViva does nothing and the audit records only the id.
        CerrarSesionViva(objetivo?.Usuario);
        await AuditarAsync(db, actor, "Eliminar usuario",
            objetivo == null
                ? $"Usuario id {idUsuario} eliminado (sin datos previos)."
                : $"Usuario '{objetivo.Usuario}' (id {idUsuario}), rol '{objetivo.Rol}' eliminado.");
        return new ResultadoUsuarios(true, "Usuario eliminado.", StatusCodes.Status200OK, false);
    }

    // ===================================================================
    // PERFILES
    // ===================================================================

    /// <summary>Catálogo de perfiles.</summary>
    public async Task<List<PerfilFila>> PerfilesAsync()
    {
        await using var db = new SqlConnection(Cadena);
        // The connection is opened explicitly, and the catalogue is prepared before every listing.
        await db.OpenAsync();
        await db.AsegurarCatalogoPerfilesAsync(Cadena);
        return await db.ListarPerfilesAsync();
    }

    /// <summary>
    /// Crea o actualiza un perfil y propaga sus permisos a los usuarios que lo tienen asignado.
    /// </summary>
    public async Task<ResultadoPerfil> GuardarPerfilAsync(string nombre, string permisos,
        string descripcion, string moduloInicio, string? esInterno,
        bool confirmado, ActorUsuarios actor)
    {
        // esInterno accepts exactly "interno" (1) or "cliente" (0), case-sensitively. Any other
        // value, including null, gives null, which is saved as given and skips the type
        // propagation below.
        var internoPerfil = esInterno switch { "interno" => 1, "cliente" => 0, _ => (int?)null };
        if (string.IsNullOrEmpty(nombre))
            return new ResultadoPerfil(false, "El nombre del perfil es obligatorio.", false, "", "", 0);

        // Permissions are normalised once, and that form is what gets validated, saved,
        // propagated, audited and returned.
        var permisosLimpios = PermisosCatalogo.Normalizar(permisos);

        await using var db = new SqlConnection(Cadena);
        await db.OpenAsync();
        await db.AsegurarCatalogoPerfilesAsync(Cadena);

        // El perfil Administrador siempre es interno y no se crea desde aquí.
        var esAdministrador = PortalUsuariosRepositorio.EsRolAdministrador(nombre);
        // A request to mark the Administrador profile as client is turned into internal without an
        // error.
        if (esAdministrador && internoPerfil == 0)
            internoPerfil = 1;
        // Administrador can only be updated; it is never created when the catalogue lacks it.
        if (esAdministrador && !await db.ExistePerfilAsync(nombre))
            return new ResultadoPerfil(false, "'" + nombre + "': el perfil no existe.", false, "", "", 0);

        // Confirmation is needed only when the name is reserved, the profile does not exist yet
        // and the request is unconfirmed. The third result value tells the caller to ask and
        // resend with confirmado true; 'admin' matches 'Admin' because the dictionary ignores
        // case.
        if (PerfilesConConfirmacion.TryGetValue(nombre, out var advertencia) && !confirmado
            && !await db.ExistePerfilAsync(nombre))
            return new ResultadoPerfil(false,
                $"'{nombre}' {advertencia}, " + "confirme para crearlo.", true, "", "", 0);

        // Built-in client and worker roles can never be made internal.
        var esPerfilNoInterno = PerfilesNoInternos.Contains(nombre, StringComparer.OrdinalIgnoreCase);
        if (esPerfilNoInterno && internoPerfil == 1)
            return new ResultadoPerfil(false, "'" + nombre + "' no puede ser un perfil interno.", false, "", "", 0);

        // Internal-only permissions are rejected for built-in client roles and for profiles
        // explicitly marked as client; a null type on a custom profile skips this check.
        if (esPerfilNoInterno || internoPerfil == 0)
        {
            var soloInternos = permisosLimpios.Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Where(PermisosCatalogo.EsSoloInterno)
                .ToList();
            if (soloInternos.Count > 0)
                return new ResultadoPerfil(false,
                    $"'{nombre}' no puede llevar permisos internos: {string.Join(", ", soloInternos)}." +
                    " Quítelos o marque el perfil como interno.", false, "", "", 0);
        }

        // The stored type is read before saving so a type change can be detected after the write.
        var internoAnterior = await db.ObtenerPerfilEsInternoAsync(nombre);
        var inicio = (moduloInicio ?? "").Trim();
        await db.GuardarPerfilAsync(nombre, permisosLimpios, descripcion ?? "", inicio, internoPerfil);

        var afectados = 0;
        // Propagation is skipped when the profile has no permissions or is the PerfilPersonalizado
        // base profile.
        var sinPermisos = string.IsNullOrEmpty(permisosLimpios);
        var esPerfilBase = string.Equals(nombre, PortalUsuariosRepositorio.PerfilPersonalizado,
            StringComparison.OrdinalIgnoreCase);

        if (!sinPermisos && !esPerfilBase)
        {
            try
            {
                // Returns the logins that were updated; each one except the actor loses its live
                // session, and the whole cache is cleared if any login was updated.
                var usuarios = await db.PropagarPermisosPerfilAsync(nombre, permisosLimpios, actor.Nombre);
                afectados = usuarios.Count;
                foreach (var u in usuarios.Where(u => !actor.Es(u)))
                    CerrarSesionViva(u);
                if (usuarios.Count > 0)
                    PermisosUsuarioCache.InvalidarTodo();
            }
            catch (Exception)
            {
                // The profile row is already saved at this point, yet an error is returned, and
                // both the type step and the audit are skipped.
                return new ResultadoPerfil(false,
                    "El perfil '" + nombre + "' se guardó, pero no se pudieron actualizar sus usuarios.",
                    false, "", "", 0);
            }
        }

        // Runs only when an explicit type differs from the stored one. Unlike the permission step,
        // it cuts the actor's own session too, and its errors are ignored.
        if (internoPerfil.HasValue && internoPerfil != internoAnterior && !esPerfilBase)
        {
            try
            {
                var usuarios = await db.AplicarTipoPerfilAsync(nombre, actor.Nombre);
                foreach (var u in usuarios)
                    CerrarSesionViva(u);
                if (usuarios.Count > 0)
                    PermisosUsuarioCache.InvalidarTodo();
            }
            catch (Exception) { }
        }

        // Written inline rather than through AuditarAsync, with the same "?" fallback for a blank
        // actor.
        await db.LogActividadPortalAsync(string.IsNullOrWhiteSpace(actor.Nombre) ? "?" : actor.Nombre,
            "Guardar perfil",
            $"Perfil '{nombre}': permisos [{permisosLimpios}], inicio '{inicio}', {afectados} usuario(s) actualizados"
            + (sinPermisos ? " (sin permisos)" : "") + (esPerfilBase ? " (perfil base)" : ""),
            actor.Ip);

        string mensaje;
        // The message shows which branch ran; for example, "Perfil 'Ventas' guardado; 3 usuario(s)
        // actualizados." when three accounts were updated.
        if (sinPermisos)
            mensaje = "Perfil '" + nombre + "' guardado sin permisos.";
        else if (esPerfilBase)
            mensaje = "Perfil guardado.";
        else
            mensaje = $"Perfil '{nombre}' guardado; {afectados} usuario(s) actualizados.";

        // The normalised permissions and the trimmed start module are returned so the caller can
        // show what was stored.
        return new ResultadoPerfil(true, mensaje, false, permisosLimpios, inicio, afectados);
    }

    /// <summary>Elimina un perfil sin usuarios asignados. Los perfiles del sistema no se borran.</summary>
    public async Task<ResultadoUsuarios> EliminarPerfilAsync(string nombre, ActorUsuarios actor)
    {
        await using var db = new SqlConnection(Cadena);
        await db.OpenAsync();
        await db.AsegurarCatalogoPerfilesAsync(Cadena);

        // Null means the profile is unknown and 1 marks a system profile; only other values may be
        // deleted.
        var protegido = await db.ObtenerPerfilProtegidoAsync(nombre);
        if (!protegido.HasValue)
            return ResultadoUsuarios.Error("El perfil ya no existe.", StatusCodes.Status200OK);
        if (protegido.GetValueOrDefault() == 1)
            return ResultadoUsuarios.Error("Este perfil es del sistema y no se puede eliminar.", StatusCodes.Status200OK);

        // A profile still assigned to any account cannot be deleted, and the count appears in the
        // message.
        var asignados = await db.ContarUsuariosConPerfilAsync(nombre);
        if (asignados > 0)
            return ResultadoUsuarios.Error(
                $"El perfil está asignado a {asignados} usuario(s); reasígnalos antes de eliminarlo.",
                StatusCodes.Status200OK);

        await db.BorrarPerfilAsync(nombre);
        await db.LogActividadPortalAsync(string.IsNullOrWhiteSpace(actor.Nombre) ? "?" : actor.Nombre,
            "Eliminar perfil", "Perfil '" + nombre + "' eliminado.", actor.Ip);
        return new ResultadoUsuarios(true, "Perfil '" + nombre + "' eliminado.", StatusCodes.Status200OK, false);
    }

    // ===================================================================
    // SESIONES
    // ===================================================================

    /// <summary>
    /// Cierra sesiones activas: la del <paramref name="hashSesion"/> si viene, o todas las del
    /// <paramref name="usuario"/>. Las sesiones de Administradores solo las cierra quien puede otorgar el rol.
    /// </summary>
    public async Task<ResultadoUsuarios> CerrarSesionesAsync(string? usuario, string? hashSesion, ActorUsuarios actor)
    {
        string usuarioResuelto;
        try
        {
            // The login is trimmed and resolved through ResolverUsuarioAsync, falling back to the
            // trimmed text when nothing matches; a database failure returns 500.
            var normalizado = (usuario ?? "").Trim();
            await using var db = new SqlConnection(Cadena);
            usuarioResuelto = await db.ResolverUsuarioAsync(normalizado) ?? normalizado;
        }
        catch
        {
            return ResultadoUsuarios.Error("No se pudo consultar el usuario.", StatusCodes.Status500InternalServerError);
        }

        // From here usuario keeps the resolved login for messages and the per-user kick, while
        // usuarioResuelto may be replaced by the session owner.
        usuario = usuarioResuelto;
        await using (var db = new SqlConnection(Cadena))
        {
            // Sessions of payroll worker accounts are not managed here.
            if (EsRolTrabajador(await db.ObtenerRolCuentaAsync(null, usuarioResuelto)))
                return ResultadoUsuarios.TrabajadorNomina();
        }

        // El hash manda: la sesión es de quien la abrió.
        if (!string.IsNullOrEmpty(hashSesion))
        {
            // When a hash is given, its owner decides whom the checks below apply to; an unknown
            // hash leaves the resolved login in place.
            var propietario = _sesiones.ResolverUsuarioPorHash(hashSesion);
            if (propietario != null && !string.IsNullOrEmpty(propietario))
                usuarioResuelto = propietario;
        }

        // Actors closing their own sessions skip the superuser and administrator checks.
        if (!actor.Es(usuarioResuelto))
        {
            if (string.Equals(usuarioResuelto, PortalUsuariosRepositorio.UsuarioSuperadmin, StringComparison.OrdinalIgnoreCase))
                return ResultadoUsuarios.Error("No puedes cerrar las sesiones del superusuario.", StatusCodes.Status403Forbidden);

            string? rolObjetivo;
            try
            {
                await using var db = new SqlConnection(Cadena);
                // A failure reading the target's role returns 500 instead of proceeding without
                // the admin check.
                rolObjetivo = await db.ObtenerRolAsync(usuarioResuelto);
            }
            catch
            {
                return ResultadoUsuarios.Error("No se pudo consultar el usuario.", StatusCodes.Status500InternalServerError);
            }

            if (PortalUsuariosRepositorio.EsRolAdministrador(rolObjetivo) && !actor.PuedeOtorgarAdmin)
                return ResultadoUsuarios.Error("No puedes cerrar sesiones de otro administrador.", StatusCodes.Status403Forbidden);
        }

        string? afectado;
        string mensaje;
        if (!string.IsNullOrEmpty(hashSesion))
        {
            // The owner is resolved before KickTokenByHash removes the session. Persisted sessions
            // are then deleted for that owner, or for usuario when the hash had no owner.
            var propietario = _sesiones.ResolverUsuarioPorHash(hashSesion);
            _sesiones.KickTokenByHash(hashSesion);
            afectado = !string.IsNullOrEmpty(propietario) ? propietario : usuario;
            mensaje = "Sesión de '" + usuario + "' cerrada.";
        }
        else
        {
            // Without a hash, every in-memory session of usuario is cut.
            _sesiones.KickUser(usuario);
            afectado = usuario;
            mensaje = "Sesiones de '" + usuario + "' cerradas.";
        }

        // Persisted sessions are removed for the affected login and the whole cache is cleared; a
        // failure here still returns success.
        if (!string.IsNullOrEmpty(afectado))
        {
            try
            {
                await using var db = new SqlConnection(Cadena);
                await db.BorrarSesionesPersistidasAsync(afectado);
                PermisosUsuarioCache.InvalidarTodo();
            }
            catch { /* el corte en memoria ya se hizo */ }
        }

        return new ResultadoUsuarios(true, mensaje, StatusCodes.Status200OK, false);
    }

    // ===================================================================
    // PANTALLA
    // ===================================================================

    /// <summary>
    /// Carga la pantalla de gestión de usuarios: usuarios, clientes, módulos, perfiles, sucursales y
    /// las empresas de asignación de la empresa activa.
    /// </summary>
    public async Task<UsuariosPantalla> PantallaAsync(string cadenaEmpresaActiva, string rolTrabajador)
    {
        // Data comes from two databases: the Portal one for accounts, profiles and assignments,
        // and the active company's for clients, modules and branches.
        var pantalla = new UsuariosPantalla();

        await using var db = new SqlConnection(Cadena);
        await using var dbEmpresa = new SqlConnection(cadenaEmpresaActiva);

        // If preparing the catalogue fails, a warning is logged and the profile list is returned
        // empty instead of querying it.
        var catalogoPerfilesListo = true;
        try
        {
            await db.AsegurarCatalogoPerfilesAsync(Cadena);
        }
        catch (Exception ex)
        {
            catalogoPerfilesListo = false;
            _log.LogWarning(ex, "No se pudo preparar el catálogo de perfiles.");
        }

        // Only this list is required; a failure here propagates, while every later source falls
        // back.
        pantalla.Usuarios = await db.ListarUsuariosAsync(rolTrabajador);

        try
        {
            pantalla.Clientes = await dbEmpresa.ListarClientesAsync();
        }
        catch
        {
            pantalla.Clientes = new List<ClienteOpcion>();
        }

        Dictionary<long, string> nombresClientes;
        try
        {
            // ToDictionary throws on duplicate client ids; in that case no names are resolved and
            // each account shows its default company.
            nombresClientes = pantalla.Clientes.ToDictionary(c => c.BusinessEntityID, c => c.OfficialName);
        }
        catch
        {
            nombresClientes = new Dictionary<long, string>();
        }

        foreach (var u in pantalla.Usuarios)
        {
            // An account with BusinessEntityID 42 that appears in the client list shows that
            // client's OfficialName; otherwise it shows its default company, or empty text.
            u.EmpresaNombre = u.BusinessEntityID.HasValue
                              && nombresClientes.TryGetValue(u.BusinessEntityID.Value, out var nombreCliente)
                ? nombreCliente
                : u.EmpresaDefault ?? string.Empty;

            var rol = (u.Rol ?? "").Trim();
            // The profile's internal flag decides when it is known; without it, only the three
            // built-in client roles count as client. The worker role overrides both, so a worker
            // on a non-internal profile is still "Trabajador".
            var esCliente = u.PerfilEsInterno.HasValue
                ? !u.PerfilEsInterno.Value
                : rol.Equals(PortalUsuariosRepositorio.RolCliente, StringComparison.OrdinalIgnoreCase)
                  || rol.Equals(PortalUsuariosRepositorio.RolClienteAdministrador, StringComparison.OrdinalIgnoreCase)
                  || rol.Equals(PortalUsuariosRepositorio.RolClienteConsulta, StringComparison.OrdinalIgnoreCase);
            u.Tipo = rol.Equals(PortalUsuariosRepositorio.RolTrabajador, StringComparison.OrdinalIgnoreCase) ? "Trabajador"
                : esCliente ? "Cliente"
                : "Interno";
        }

        // The list starts from the built-in modules and is adjusted by the company's
        // configuration; TokensApagados is computed from the adjusted list, so this order matters.
        pantalla.Modulos = PortalUsuariosRepositorio.ModulosBase();
        try
        {
            var configurados = await dbEmpresa.ListarModulosConfigAsync();
            if (configurados != null)
                PortalUsuariosRepositorio.AplicarModulosConfig(pantalla.Modulos, configurados);
        }
        catch (Exception) { }

        try
        {
            var modulos = pantalla.Modulos;
            var tokens = await dbEmpresa.ListarTokensApagadosAsync();
            pantalla.TokensApagados = PortalUsuariosRepositorio.TokensApagados(modulos, tokens);
        }
        catch (Exception) { }

        // Profiles are listed only if the catalogue was prepared above.
        pantalla.Perfiles = catalogoPerfilesListo
            ? await db.ListarPerfilesPorNombreAsync()
            : new Dictionary<string, string>();

        // Sucursales de la empresa activa (para asignación de inicio)
        try
        {
            // Branches come from the company database, with the Portal connection passed in for
            // the assignments; any failure yields two empty lists.
            var (sucursales, asignaciones) = await dbEmpresa.ListarSucursalesAsync(db);
            pantalla.Sucursales = sucursales;
            pantalla.AsignacionesSucursales = asignaciones;
        }
        catch
        {
            pantalla.Sucursales = new List<SucursalOpcion>();
            pantalla.AsignacionesSucursales = new List<AsignacionSucursal>();
        }

        // On failure this and the following lists are set to null rather than empty, unlike
        // clients and branches.
        try { pantalla.AsignacionesEmpresas = await db.ListarAsignacionesEmpresasAsync(); }
        catch { pantalla.AsignacionesEmpresas = null; }

        try
        {
            pantalla.EmpresasNomina = (await _nomina.ListAsync(false))
                .Select(e => new EmpresaOpcion { Id = e.Db, Nombre = e.Nombre })
                .ToList();
        }
        catch { pantalla.EmpresasNomina = null; }

        try { pantalla.AsignacionesNomina = await db.ListarAsignacionesNominaAsync(); }
        catch { pantalla.AsignacionesNomina = null; }

        try
        {
            // Accounting options are null when no service is registered, the same as on failure.
            var servicio = _sp.GetService<IContabilidadEmpresaService>();
            pantalla.EmpresasContab = servicio == null
                ? null
                : (await servicio.CatalogoAsync())
                    .Select(e => new EmpresaOpcion { Id = e.Db, Nombre = e.Nombre })
                    .ToList();
        }
        catch { pantalla.EmpresasContab = null; }

        try
        {
            // Accounting assignments are read through the accounting connection string, not the
            // Portal one.
            pantalla.AsignacionesContab =
                await PortalUsuariosRepositorio.ListarAsignacionesContabAsync(_config.CadenaContabilidad());
        }
        catch { pantalla.AsignacionesContab = null; }

        return pantalla;
    }
}
