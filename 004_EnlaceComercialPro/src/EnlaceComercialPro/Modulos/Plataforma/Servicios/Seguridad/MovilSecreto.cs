/*
 * Written from its caller (MovilAdminServicio): after a user's app access or one device is revoked,
 * the tokens the mobile token handler holds in memory for it are dropped (MovilAuthCache).
 */
using EnlaceComercialPro.Services.Movil;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios.Seguridad;

public static class MovilSecreto
{
    public static void InvalidarUsuarioEnLinea(int idUsuario) => MovilAuthCache.InvalidarUsuario(idUsuario);

    public static void InvalidarDispositivoEnLinea(int dispositivoId) => MovilAuthCache.InvalidarDispositivo(dispositivoId);
}
