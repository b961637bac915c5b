/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: drops the cached
 * session state of every user when the one signing out is not known by id.
 */
internal static partial class Despacho
{
    internal static void LimpiarSesionesCache(int a) => EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoSesionUsuariosCache.Limpiar();
}
