/*
 * EsclavoAvisos.Notificar, called by AppTrabajadorService after an account is created, reactivated
 * or switched off: the app's cached session of that user is dropped, so its next request reads the
 * committed account.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class EsclavoAvisos
{
    public static void Notificar(int idUsuario) => EnlaceComercialPro.Services.Movil.MovilAuthCache.InvalidarUsuario(idUsuario);
}
