/*
 * Permission state cached per account: the per-user session state that RevalidacionSesion keeps in
 * EstadoSesionUsuariosCache. Written from GestionUsuariosServicio's calls.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PermisosUsuarioCache
{
    public static void Invalidar(int idUsuario) => EstadoSesionUsuariosCache.Invalidar(idUsuario);

    public static void InvalidarTodo() => EstadoSesionUsuariosCache.Limpiar();
}
