/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: drops the cached
 * session state of a user whose stamp or password changed, so RevalidacionSesion reads it again.
 */
internal static partial class Despacho
{
    internal static void InvalidarSesionCache(int a, int b) => EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoSesionUsuariosCache.Invalidar(a);
}
