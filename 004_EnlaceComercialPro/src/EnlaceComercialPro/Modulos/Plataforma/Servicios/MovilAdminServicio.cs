/*
 * Runs the admin actions for mobile-app access. Each public method opens its own connection: the
 * Enlace database from configuration, or ZALSAZO through the accessor. It hands the SQL work to
 * MovilAdminRepositorio and returns rows or a ResultadoMovilAdmin. Every write follows the same
 * order: confirm the target exists, change it, clear the online state in MovilSecreto, then add an
 * audit entry on the same connection. A missing user or device returns a 404 result before
 * anything is written.
 */
using System.Data;
using System.Data.Common;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Backend del modal "Nvo. acceso App móvil — Portal EnlaceSuite": responsables de
/// cartera (SAP) + usuarios con app.
/// </summary>
public sealed class MovilAdminServicio
{
    private readonly IConnectionStringAccessor _cs;
    private readonly IConfiguration _cfg;

    public MovilAdminServicio(IConnectionStringAccessor cs, IConfiguration cfg)
    { _cs = cs; _cfg = cfg; }

    /// <summary>Portfolio managers of the panel: the admin roles of the app.</summary>
    public static bool EsCartera(string rol) => EnlaceComercialPro.Services.Movil.MovilAuthDefaults.EsAdmin(rol);

    /// <summary>
    /// Both factories return new, unopened connections that the caller disposes through await
    /// using. BitacoraEnlaceAsync, AgentesAsync and DispositivosAsync pass them to the repository
    /// without calling OpenAsync.
    /// </summary>
    private SqlConnection ConnEnlace() => new(EnlaceConn.ObtenerCadenaConexion(_cfg));
    private SqlConnection ConnZalsazo() => new(_cs.GetConexionZALSAZO());

    /// <summary>Bitácora-gate: SIEMPRE registra accesos (Yo).</summary>
    public async Task BitacoraEnlaceAsync(ContextoMovilAdmin ctx)
    {
        await using var c = ConnEnlace();
        // This audit entry is written each time it is called and has no target user, only the
        // acting user and IP.
        await MovilAdminRepositorio.InsertarBitacoraAsync(c, ctx.Yo, "Accesos Portal EnlaceSuite", "Panel asignación acceso móvil a responsables", ctx.Ip);
    }

    /// <summary>Usuarios elegibles: internos (esInterno=1) + rol 7 (app).</summary>
    public async Task<List<UsuarioAppFila>> UsuariosAsync(ContextoMovilAdmin ctx)
    {
        await using var c = ConnEnlace();
        await c.OpenAsync();
        var filas = await MovilAdminRepositorio.ListarUsuariosAsync(c, ctx.Empresa);
        // The role filter runs in memory after the whole company list is loaded. For example, Rol
        // 3 with EsInterno 0 is dropped, while Rol 3 with EsInterno 1 is kept.
        return filas.Where(u => u.Rol == "7" || u.EsInterno == true).ToList();
    }

    /// <summary>Agentes de ventas (SAP OSLP).</summary>
    public async Task<(List<AgenteCartera> Agentes, int Default)> AgentesAsync()
    {
        await using var c = ConnZalsazo();
        var agentes = await MovilAdminRepositorio.ListarAgentesAsync(c);
        // The agent list and the default agent id come from two queries on one connection and
        // return together as a tuple.
        var def = await MovilAdminRepositorio.AgenteDefaultAsync(c);
        return (agentes, def);
    }

    /// <summary>Habilitar/inhabilitar el acceso móvil de un usuario.
    /// Inhabilitar también revoca sus dispositivos.</summary>
    public async Task<ResultadoMovilAdmin> HabilitarAsync(ContextoMovilAdmin ctx, int idUsuario, bool habilitado)
    {
        await using var c = ConnEnlace();
        await c.OpenAsync();
        var clave = await MovilAdminRepositorio.UserNameDeUsuarioAsync(c, idUsuario);
        // This check happens before any update, so an unknown idUsuario writes nothing and leaves
        // no audit entry.
        if (clave is null) return ResultadoMovilAdmin.Falla(ErrorCopy.MovilAdminUsuarioNoEncontrado, 404);
        await MovilAdminRepositorio.ActualizarAccesoMovilAsync(c, idUsuario, habilitado, ctx.Yo);
        // Enabling skips revocation and records 0. Disabling records the number of devices the
        // repository reports as revoked.
        var revocados = habilitado ? 0 : await MovilAdminRepositorio.RevocarDispositivosUsuarioAsync(c, idUsuario, ctx.Yo);
        // The online state is cleared in both directions, after the database change has been made.
        EnlaceComercialPro.Modulos.Plataforma.Servicios.Seguridad.MovilSecreto.InvalidarUsuarioEnLinea(idUsuario);
        await MovilAdminRepositorio.InsertarBitacoraAsync(c, ctx.Yo, "Acceso móvil.", $"Usuario {clave}: {(habilitado ? "Activo" : "Inactivo")}. Dispositivos revocados: {revocados}.", ctx.Ip);
        return ResultadoMovilAdmin.Exito(habilitado ? ErrorCopy.MovilAdminActivado : ErrorCopy.MovilAdminDesactivado);
    }

    /// <summary>Cambiar el agente/ruta comercial del usuario.</summary>
    public async Task<ResultadoMovilAdmin> AgenteAsync(ContextoMovilAdmin ctx, int idUsuario, long? agenteId)
    {
        string? agente = null;
        // A null agenteId means the route is removed. A value is checked against ZALSAZO first, so
        // an unknown agent fails before the Enlace connection is opened and uses Falla's default
        // status.
        if (agenteId.HasValue)
        {
            await using var zalsazo = ConnZalsazo();
            agente = await MovilAdminRepositorio.NombreAgenteAsync(zalsazo, agenteId.Value);
            if (agente is null) return ResultadoMovilAdmin.Falla(ErrorCopy.MovilAdminAgenteInvalido);
        }
        await using var c = ConnEnlace();
        await c.OpenAsync();
        var clave = await MovilAdminRepositorio.UserNameDeUsuarioAsync(c, idUsuario);
        if (clave is null) return ResultadoMovilAdmin.Falla(ErrorCopy.MovilAdminUsuarioNoEncontrado, 404);
        if (agenteId.HasValue)
        {
            await MovilAdminRepositorio.AsignarAgenteAsync(c, idUsuario, ctx.Empresa, agenteId.Value, agente, ctx.Yo);
        }
        else
        {
            await MovilAdminRepositorio.QuitarAgenteAsync(c, idUsuario, ctx.Empresa);
        }
        // With agenteId 15 and a name found, the detail reads "agenteId=15 (name)". With null, it
        // reads "sin agente".
        await MovilAdminRepositorio.InsertarBitacoraAsync(c, ctx.Yo, ErrorCopy.MovilAdminRutaComercialCambiada, $"Usuario {clave}, empresa {ctx.Empresa}: {(agenteId.HasValue ? $"agenteId={agenteId} ({agente})" : "sin agente")}.", ctx.Ip);
        // agente is null here only when agenteId was null, because a non-null id with no name has
        // already returned.
        return ResultadoMovilAdmin.Exito(agente is null ? "Ruta comercial retirada." : $"Ruta comercial asignada: {agente}.");
    }

    /// <summary>Dispositivos enrolados + su última sesión.</summary>
    public async Task<List<DispositivoAppFila>> DispositivosAsync(int idUsuario)
    {
        await using var c = ConnEnlace();
        return (await MovilAdminRepositorio.ListarDispositivosAsync(c, idUsuario)).ToList();
    }

    /// <summary>Revocar un dispositivo.</summary>
    public async Task<ResultadoMovilAdmin> RevocarAsync(ContextoMovilAdmin ctx, int id)
    {
        await using var c = ConnEnlace();
        await c.OpenAsync();
        var disp = await MovilAdminRepositorio.DispositivoPorIdAsync(c, id);
        if (disp is null) return ResultadoMovilAdmin.Falla(ErrorCopy.MovilAdminDispositivoNoEncontrado, 404);
        // uuid and deviceId are read before revoking and are used only in the audit text.
        var (uuid, deviceId) = disp.Value;
        await MovilAdminRepositorio.RevocarDispositivoAsync(c, id, ctx.Yo);
        // The online state for the device id is cleared after the revoke has been written.
        EnlaceComercialPro.Modulos.Plataforma.Servicios.Seguridad.MovilSecreto.InvalidarDispositivoEnLinea(id);
        await MovilAdminRepositorio.InsertarBitacoraAsync(c, ctx.Yo, ErrorCopy.MovilAdminDispositivoRevocado, $"id={id}, DeviceId={deviceId}, Uuid={uuid}.", ctx.Ip);
        return ResultadoMovilAdmin.Exito("Dispositivo revocado.");
    }
}
