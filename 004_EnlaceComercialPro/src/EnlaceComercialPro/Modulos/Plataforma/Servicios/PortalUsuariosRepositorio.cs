/*
 * Role names, list helpers and the data calls of GestionUsuariosServicio, written from its callers.
 * The calls on a connection join the existing data classes: GestionUsuariosDatos (accounts and
 * their assignments), PerfilesDatos (profile catalogue) and ContabAcceso (accounting assignments).
 * The role, superuser and base-profile names are chosen (the source names none); the name of the
 * plan without a user limit is not in the source, so it is held as "" and the seat limit applies to
 * every named plan.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Stateless. The top half holds pure string and dictionary helpers with no I/O. Below them are
/// extension methods on IConfiguration and on SqlConnection, and most of them forward one call to
/// GestionUsuariosDatos, PerfilesDatos or ContabAcceso. ContarUsuariosPorRolAsync is the only
/// method that runs SQL written here. Apart from InvalidarTokensUsuarioAsync, no method here
/// creates or disposes a connection; callers pass theirs in and keep its lifetime.
/// </summary>
public static class PortalUsuariosRepositorio
{
    public const string RolCliente = "Cliente";
    public const string RolClienteAdministrador = "Cliente Administrador";
    public const string RolClienteConsulta = "Cliente Consulta";
    public const string RolTrabajador = "Trabajador";
    public const string RolAdministrador = "Administrador";
    public const string UsuarioSuperadmin = "admin";
    public const string PerfilPersonalizado = "Personalizado";
    public const string PlanSinLimiteUsuarios = "";

    /// <summary>
    /// Cap used by Resumir. With 13 items it keeps the first 10 and appends " (+3 más)"; with 10 or
    /// fewer it only rejoins the list.
    /// </summary>
    private const int MaxElementosResumen = 10;

    /// <summary>
    /// Only the first argument is trimmed and null-coalesced; the second is compared exactly as
    /// given, ordinal and ignoring case. So Igual(" cliente ", "Cliente") is true, but a constant
    /// with padding would never match.
    /// </summary>
    private static bool Igual(string? a, string b) => (a ?? "").Trim().Equals(b, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// True for any of the three client roles under Igual's rules, so "CLIENTE CONSULTA " counts,
    /// while null never does.
    /// </summary>
    public static bool EsRolCliente(string? rol) =>
        Igual(rol, RolCliente) || Igual(rol, RolClienteAdministrador) || Igual(rol, RolClienteConsulta);

    /// <summary>Roles ligados a un cliente o a un empleado.</summary>
    public static bool RolRequiereEntidad(string? rol) => EsRolCliente(rol) || Igual(rol, RolTrabajador);

    /// <summary>
    /// Also accepts whatever RolController.RolAdmin holds, so an account is an administrator under
    /// either constant.
    /// </summary>
    public static bool EsRolAdministrador(string? rol) => Igual(rol, RolAdministrador) || Igual(rol, RolController.RolAdmin);

    /// <summary>
    /// Superuser status comes from the login name alone, not the role: " Admin" matches after
    /// trimming, null does not.
    /// </summary>
    public static bool EsSuperusuario(string? usuario) => Igual(usuario, UsuarioSuperadmin);

    /// <summary>El login no cambia tras crear la cuenta (salvo mayúsculas).</summary>
    public static string? ValidarCambioDeUsuario(string? anterior, string? nuevo) =>
        Igual(nuevo, (anterior ?? "").Trim()) ? null : "El usuario de una cuenta no se puede cambiar.";

    /// <summary>Lista separada por comas: sin blancos ni repetidos, en orden alfabético.</summary>
    public static string NormalizarLista(string? lista) =>
        PermisosAsignables.Ordenada(PermisosAsignables.Normalizar(lista ?? ""));

    /// <summary>Acorta una lista larga para la bitácora: los primeros elementos y cuántos faltan.</summary>
    public static string Resumir(string? lista)
    {
        // Blank entries are dropped, but unlike NormalizarLista, duplicates and the original order
        // are kept. Null yields an empty list and so an empty result.
        var items = (lista ?? "").Split(',').Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
        // Rejoined with bare commas, so "a, b" comes back as "a,b"; 12 items give the first 10
        // followed by " (+2 más)".
        return items.Count <= MaxElementosResumen
            ? string.Join(",", items)
            : string.Join(",", items.Take(MaxElementosResumen)) + $" (+{items.Count - MaxElementosResumen} más)";
    }

    /// <summary>Un cliente queda en su empresa: la default o, sin ella, la primera autorizada.</summary>
    public static string EmpresasDeCliente(string? empresaDefault, string? empresasAutorizadas) =>
        !string.IsNullOrWhiteSpace(empresaDefault)
            ? empresaDefault.Trim()
            : (empresasAutorizadas ?? "").Split(',').Select(x => x.Trim()).FirstOrDefault(x => x.Length > 0) ?? "";

    /// <summary>Módulos del catálogo de permisos: clave de sección → título.</summary>
    public static Dictionary<string, string> ModulosBase() =>
        PermisosCatalogo.Secciones
            .GroupBy(s => s.Clave, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First().Titulo, StringComparer.OrdinalIgnoreCase);

    /// <summary>El nombre configurado reemplaza la etiqueta; un módulo desconocido se añade.</summary>
    public static void AplicarModulosConfig(Dictionary<string, string> modulos, List<ModuloConfigFila> configurados)
    {
        // Rows apply in order, so a later row with a name overwrites an earlier label for the same
        // key. Keys match case-insensitively only if the dictionary was built that way, as
        // ModulosBase does.
        foreach (var m in configurados)
        {
            // A row without a key has nothing to attach to, so blank keys never enter the
            // dictionary.
            if (string.IsNullOrWhiteSpace(m.Clave)) continue;
            // A named row always sets the label, while a row without a name only adds a key that
            // is not there yet, labelled with the key itself. E.g. {ventas, ""} leaves an existing
            // catalogue title untouched, while {extra, ""} adds extra → "extra".
            if (!string.IsNullOrWhiteSpace(m.Nombre) || !modulos.ContainsKey(m.Clave))
                modulos[m.Clave] = string.IsNullOrWhiteSpace(m.Nombre) ? m.Clave : m.Nombre;
        }
    }

    /// <summary>Los tokens apagados que nombran un módulo de la lista.</summary>
    public static HashSet<string> TokensApagados(Dictionary<string, string> modulos, List<string> apagados) =>
        new(apagados.Where(t => !string.IsNullOrWhiteSpace(t) && modulos.Keys.Contains(t.Trim(), StringComparer.OrdinalIgnoreCase))
            .Select(t => t.Trim()), StringComparer.OrdinalIgnoreCase);

    /// <summary>Rota el sello de la cuenta: sus sesiones guardadas dejan de valer.</summary>
    public static async Task InvalidarTokensUsuarioAsync(string cadena, string usuario)
    {
        // Creates its own connection from the string and disposes it when the method ends.
        // BorrarSesionesPersistidasAsync does the same rotation on a caller's connection.
        await using var db = new SqlConnection(cadena);
        await GestionUsuariosDatos.RotarSelloAsync(db, usuario);
    }

    /// <summary>
    /// Takes the connection string rather than a connection and hands it to the data class as is.
    /// </summary>
    public static Task<List<AsignacionBase>> ListarAsignacionesContabAsync(string cadena) =>
        GestionUsuariosDatos.AsignacionesContabAsync(cadena);

    // ---- configuración ----

    public static string CadenaContabilidad(this IConfiguration cfg) => cfg.ConnectionPrincipal() ?? "";

    /// <summary>
    /// This and the next two extend IConfiguration and pass the configuration itself to
    /// ContabAcceso instead of taking a connection from the caller.
    /// </summary>
    public static Task<List<string>> ObtenerEmpresasContabAsync(this IConfiguration cfg, int idUsuario) =>
        ContabAcceso.AsignadasAsync(cfg, idUsuario);

    public static Task<List<string>> GuardarEmpresasContabAsync(this IConfiguration cfg, int idUsuario,
        IEnumerable<string> dbs, ISet<string> validas) =>
        ContabAcceso.GuardarAsignacionesAsync(cfg, idUsuario, dbs, validas);

    public static Task EliminarCuentaEnSucursalesAsync(this IConfiguration cfg, int idUsuario) =>
        ContabAcceso.BorrarUsuarioAsync(cfg, idUsuario);

    // ---- cuentas ----

    public static Task LogActividadPortalAsync(this SqlConnection db, string usuario, string accion, string detalle, string ip) =>
        GestionUsuariosDatos.AuditarAsync(db, usuario, accion, detalle, ip);

    /// <summary>
    /// Two lookups of the same account by id that return different shapes, UsuarioObjetivo here and
    /// UsuarioPrevio below.
    /// </summary>
    public static Task<UsuarioObjetivo?> ObtenerUsuarioPorIdAsync(this SqlConnection db, int idUsuario) =>
        GestionUsuariosDatos.ObjetivoAsync(db, idUsuario);

    public static Task<UsuarioPrevio?> ObtenerUsuarioPrevioAsync(this SqlConnection db, int idUsuario) =>
        GestionUsuariosDatos.PrevioAsync(db, idUsuario);

    public static Task<int> ContarAdministradoresActivosAsync(this SqlConnection db, int exceptoId) =>
        GestionUsuariosDatos.AdminsActivosAsync(db, exceptoId);

    public static Task<int> ContarUsuariosPorRolAsync(this SqlConnection db, string rol, int? exceptoId) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dbo.Enlace_Users WHERE LTRIM(RTRIM(Rol)) = @rol AND (@excepto IS NULL OR IdUsuario <> @excepto);",
            new { rol, excepto = exceptoId });

    public static Task<bool> ExisteUsuarioAsync(this SqlConnection db, string usuario, int exceptoId) =>
        GestionUsuariosDatos.NombreOcupadoAsync(db, usuario, exceptoId);

    /// <summary>
    /// Receives a hash that has already been computed, so no plain password reaches this method.
    /// </summary>
    public static Task<int> CrearUsuarioAsync(this SqlConnection db, UsuarioDatosGuardar datos, string hash) =>
        GestionUsuariosDatos.InsertarAsync(db, datos, hash);

    /// <summary>
    /// Of the two update paths, this one passes no hash, while ActualizarUsuarioConPasswordAsync
    /// also sends a new one; both forward esOtro unchanged.
    /// </summary>
    public static Task ActualizarUsuarioAsync(this SqlConnection db, UsuarioDatosGuardar datos, bool esOtro) =>
        GestionUsuariosDatos.ActualizarAsync(db, datos, esOtro);

    public static Task ActualizarUsuarioConPasswordAsync(this SqlConnection db, UsuarioDatosGuardar datos, string hash, bool esOtro) =>
        GestionUsuariosDatos.ActualizarConClaveAsync(db, datos, hash, esOtro);

    public static Task CambiarActivoAsync(this SqlConnection db, int idUsuario, bool activo) =>
        GestionUsuariosDatos.CambiarActivoAsync(db, idUsuario, activo);

    public static Task RestablecerTotpAsync(this SqlConnection db, int idUsuario) =>
        GestionUsuariosDatos.Restablecer2FAAsync(db, idUsuario);

    public static Task<int> EliminarUsuarioAsync(this SqlConnection db, int idUsuario) =>
        GestionUsuariosDatos.EliminarAsync(db, idUsuario);

    /// <summary>
    /// Company assignments are removed before branch assignments, as two awaited calls on one
    /// connection; if the first throws, the second never runs.
    /// </summary>
    public static async Task EliminarAccesosUsuarioAsync(this SqlConnection db, int idUsuario)
    {
        await GestionUsuariosDatos.BorrarEmpresasAsync(db, idUsuario);
        await GestionUsuariosDatos.BorrarSucursalesAsync(db, idUsuario);
    }

    /// <summary>
    /// Sessions are rotated by name, so the id is first turned into a name. When the lookup gives
    /// null or an empty string, nothing is rotated and the call simply returns.
    /// </summary>
    public static async Task EliminarSesionesUsuarioAsync(this SqlConnection db, int idUsuario)
    {
        var usuario = await GestionUsuariosDatos.NombrePorIdAsync(db, idUsuario);
        if (!string.IsNullOrEmpty(usuario))
            await GestionUsuariosDatos.RotarSelloAsync(db, usuario);
    }

    /// <summary>
    /// The same rotation as InvalidarTokensUsuarioAsync, but on the caller's connection and by name
    /// without a lookup.
    /// </summary>
    public static Task BorrarSesionesPersistidasAsync(this SqlConnection db, string usuario) =>
        GestionUsuariosDatos.RotarSelloAsync(db, usuario);

    public static Task<string?> ResolverUsuarioAsync(this SqlConnection db, string usuario) =>
        GestionUsuariosDatos.NombreCanonicoAsync(db, usuario);

    public static async Task<string?> ObtenerRolAsync(this SqlConnection db, string usuario) =>
        await GestionUsuariosDatos.RolPorNombreAsync(db, usuario);

    /// <summary>
    /// When an id is given it wins and the name is ignored. Without one, the lookup is by name, and
    /// a null name becomes an empty string.
    /// </summary>
    public static async Task<string?> ObtenerRolCuentaAsync(this SqlConnection db, int? idUsuario, string? usuario) =>
        idUsuario.HasValue
            ? await GestionUsuariosDatos.RolAsync(db, idUsuario.Value)
            : await GestionUsuariosDatos.RolPorNombreAsync(db, usuario ?? "");

    public static Task GuardarTableroInicioAsync(this SqlConnection db, int idUsuario, string? clave) =>
        GestionUsuariosDatos.GuardarTableroAsync(db, idUsuario, clave);

    public static Task GuardarSucursalesAsync(this SqlConnection db, int idUsuario, List<int> sucursales) =>
        GestionUsuariosDatos.ReemplazarSucursalesAsync(db, idUsuario, sucursales);

    public static Task GuardarEmpresasAsync(this SqlConnection db, int idUsuario, List<string> empresas) =>
        GestionUsuariosDatos.ReemplazarEmpresasAsync(db, idUsuario, empresas);

    public static Task<List<string>> ObtenerEmpresasNominaAsync(this SqlConnection db, int idUsuario) =>
        GestionUsuariosDatos.NominaAsignadaAsync(db, idUsuario);

    public static Task GuardarEmpresasNominaAsync(this SqlConnection db, int idUsuario, List<string> dbs) =>
        GestionUsuariosDatos.ReemplazarNominaAsync(db, idUsuario, dbs);

    // ---- pantalla ----

    public static Task<List<UsuarioFila>> ListarUsuariosAsync(this SqlConnection db, string? rolTrabajador) =>
        GestionUsuariosDatos.ListarAsync(db, rolTrabajador);

    /// <summary>
    /// The receiver is named tenantDb here and in the next three methods, and db elsewhere.
    /// ListarSucursalesAsync takes both, tenantDb as receiver and db as argument, and returns
    /// options and assignments together as one tuple.
    /// </summary>
    public static Task<List<ClienteOpcion>> ListarClientesAsync(this SqlConnection tenantDb) =>
        GestionUsuariosDatos.ClientesAsync(tenantDb);

    /// <summary>
    /// Can return null. AplicarModulosConfig loops over its list without a null check, so a null
    /// result has to be replaced before it is passed there.
    /// </summary>
    public static Task<List<ModuloConfigFila>?> ListarModulosConfigAsync(this SqlConnection tenantDb) =>
        GestionUsuariosDatos.ModulosConfigAsync(tenantDb);

    public static Task<List<string>> ListarTokensApagadosAsync(this SqlConnection tenantDb) =>
        GestionUsuariosDatos.ModulosApagadosAsync(tenantDb);

    public static Task<(List<SucursalOpcion> Opciones, List<AsignacionSucursal> Asigs)> ListarSucursalesAsync(
        this SqlConnection tenantDb, SqlConnection db) =>
        GestionUsuariosDatos.SucursalesAsync(tenantDb, db);

    public static Task<List<AsignacionEmpresa>> ListarAsignacionesEmpresasAsync(this SqlConnection db) =>
        GestionUsuariosDatos.AsignacionesEmpresasAsync(db);

    public static Task<List<AsignacionBase>> ListarAsignacionesNominaAsync(this SqlConnection db) =>
        GestionUsuariosDatos.AsignacionesNominaAsync(db);

    // ---- perfiles ----

    public static Task AsegurarCatalogoPerfilesAsync(this SqlConnection db, string cadena) =>
        PerfilesDatos.EnsurePerfilesTable(db, cadena);

    public static Task<List<PerfilFila>> ListarPerfilesAsync(this SqlConnection db) => PerfilesDatos.ListarAsync(db);

    public static Task<Dictionary<string, string>> ListarPerfilesPorNombreAsync(this SqlConnection db) =>
        PerfilesDatos.DiccionarioAsync(db);

    public static Task<bool> ExistePerfilAsync(this SqlConnection db, string nombre) => PerfilesDatos.ExisteAsync(db, nombre);

    public static Task<string?> ObtenerPermisosPerfilAsync(this SqlConnection db, string rol) => PerfilesDatos.PermisosAsync(db, rol);

    public static Task<int?> ObtenerPerfilEsInternoAsync(this SqlConnection db, string nombre) => PerfilesDatos.EsInternoAsync(db, nombre);

    /// <summary>
    /// Reads protection through PerfilesDatos.EsSistemaAsync and returns the nullable int
    /// unchanged.
    /// </summary>
    public static Task<int?> ObtenerPerfilProtegidoAsync(this SqlConnection db, string nombre) => PerfilesDatos.EsSistemaAsync(db, nombre);

    public static Task GuardarPerfilAsync(this SqlConnection db, string nombre, string permisos, string descripcion,
        string? moduloInicio, int? esInterno) =>
        PerfilesDatos.GuardarAsync(db, nombre, permisos, descripcion, moduloInicio, esInterno);

    public static Task<List<string>> PropagarPermisosPerfilAsync(this SqlConnection db, string nombre, string permisos, string yo) =>
        PerfilesDatos.PropagarAsync(db, nombre, permisos, yo);

    /// <summary>Tras cambiar el tipo del perfil, las sesiones de sus usuarios se invalidan.</summary>
    public static Task<List<string>> AplicarTipoPerfilAsync(this SqlConnection db, string nombre, string yo) =>
        PerfilesDatos.RotarSelloAsync(db, nombre, yo);

    /// <summary>
    /// Counts through PerfilesDatos.UsuariosConRolAsync, with the profile name passed where a role
    /// is expected.
    /// </summary>
    public static Task<int> ContarUsuariosConPerfilAsync(this SqlConnection db, string nombre) =>
        PerfilesDatos.UsuariosConRolAsync(db, nombre);

    public static Task BorrarPerfilAsync(this SqlConnection db, string nombre) => PerfilesDatos.EliminarAsync(db, nombre);
}
