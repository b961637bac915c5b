/*
 * Written from its caller (MovilLoginServicio.CerrarSesionAsync): once a phone's session is revoked
 * in the database, its token is dropped from the in-memory cache of the token handler, so it stops
 * working at once instead of when the cached entry expires.
 */
using EnlaceComercialPro.Services.Movil;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class MovilWatcherGestor
{
    public static void RevocarToken(int dispositivoId) => MovilAuthCache.InvalidarDispositivo(dispositivoId);
}
