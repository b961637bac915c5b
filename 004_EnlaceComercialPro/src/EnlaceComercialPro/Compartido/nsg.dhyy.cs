/*
 * Piece of nsg written from its callers (CuentaServicio), found in no nsg file: drops the cached
 * session state of a user whose stamp or password changed, so RevalidacionSesion reads it again.
 */
internal static partial class nsg
{
    internal static void dhyy(int a, int b) => EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoSesionUsuariosCache.Invalidar(a);
}
