/*
 * The mobile-admin repository its caller (MovilAdminServicio) names, joined to the module's data
 * class that holds these statements under other names (Datos/MovilAdminDatos): each member hands
 * its call on unchanged.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services.Movil;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class MovilAdminRepositorio
{
    public static Task InsertarBitacoraAsync(IDbConnection db, string yo, string accion, string detalle, string ip)
        => MovilAdminDatos.BitacoraAsync(db, yo, accion, detalle, ip);

    public static Task<IEnumerable<UsuarioAppFila>> ListarUsuariosAsync(IDbConnection db, string empresa)
        => MovilAdminDatos.UsuariosAsync(db, empresa, MovilAuthDefaults.DiasInactividad);

    public static Task<List<AgenteCartera>> ListarAgentesAsync(IDbConnection db) => MovilAdminDatos.AgentesAsync(db);

    /// <summary>Located clients with no agent (the panel's clientesSinAgente).</summary>
    public static Task<int> AgenteDefaultAsync(IDbConnection db) => MovilAdminDatos.ClientesSinAgenteAsync(db);

    public static Task<string?> UserNameDeUsuarioAsync(IDbConnection db, int idUsuario) => MovilAdminDatos.UsuarioAsync(db, idUsuario);

    public static Task ActualizarAccesoMovilAsync(IDbConnection db, int idUsuario, bool habilitado, string yo)
        => MovilAdminDatos.HabilitarAsync(db, idUsuario, habilitado, yo);

    public static Task<int> RevocarDispositivosUsuarioAsync(IDbConnection db, int idUsuario, string yo)
        => MovilAdminDatos.RevocarDelUsuarioAsync(db, idUsuario, yo);

    public static Task<string?> NombreAgenteAsync(IDbConnection db, long agenteId) => MovilAdminDatos.NombreAgenteAsync(db, agenteId);

    public static Task AsignarAgenteAsync(IDbConnection db, int idUsuario, string empresa, long agenteId, string? nombre, string yo)
        => MovilAdminDatos.LigarAgenteAsync(db, idUsuario, empresa, agenteId, nombre ?? "", yo);

    public static Task QuitarAgenteAsync(IDbConnection db, int idUsuario, string empresa) => MovilAdminDatos.QuitarAgenteAsync(db, idUsuario, empresa);

    public static Task<IEnumerable<DispositivoAppFila>> ListarDispositivosAsync(IDbConnection db, int idUsuario)
        => MovilAdminDatos.DispositivosAsync(db, idUsuario);

    public static Task<(string Marca, string Modelo)?> DispositivoPorIdAsync(IDbConnection db, int id) => MovilAdminDatos.DispositivoAsync(db, id);

    public static Task RevocarDispositivoAsync(IDbConnection db, int id, string yo) => MovilAdminDatos.RevocarAsync(db, id, yo);
}
