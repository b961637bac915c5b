/*
 * Piece of nsg written from its callers (CuentaServicio), found in no nsg file: drops the cached
 * session state of every user when the one signing out is not known by id.
 */
internal static partial class nsg
{
    internal static void dhyx(int a) => EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoSesionUsuariosCache.Limpiar();
}
