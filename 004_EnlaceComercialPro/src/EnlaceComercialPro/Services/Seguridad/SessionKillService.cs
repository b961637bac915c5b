/*
 * Ends a user's live sessions by account id. Live sessions are kept by user name
 * (ActiveSessionService), so the id is first turned into the account's name in the Portal
 * database (GestionUsuariosDatos), then every session of that name is cut and the cached session
 * state of the id is dropped. Written from ISessionKillService and its registration.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services.Seguridad;

public sealed class SessionKillService : ISessionKillService
{
    private readonly IConfiguration _config;
    private readonly ActiveSessionService _sesiones;
    private readonly ILogger<SessionKillService> _log;

    public SessionKillService(IConfiguration config, ActiveSessionService sesiones, ILogger<SessionKillService> log)
    {
        _config = config;
        _sesiones = sesiones;
        _log = log;
    }

    public async Task MatarSesionAsync(int uid, string motivo)
    {
        EstadoSesionUsuariosCache.Invalidar(uid);
        string? usuario;
        try
        {
            await using var db = new SqlConnection(_config.GetConnectionString("Portal") ?? "");
            usuario = await GestionUsuariosDatos.NombrePorIdAsync(db, uid);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudo resolver el usuario {Uid} para cerrar sus sesiones ({Motivo}).", uid, motivo);
            return;
        }
        if (string.IsNullOrWhiteSpace(usuario)) return;
        _sesiones.KickUser(usuario);
        _log.LogInformation("Sesiones de {Usuario} cerradas: {Motivo}.", usuario, motivo);
    }
}
