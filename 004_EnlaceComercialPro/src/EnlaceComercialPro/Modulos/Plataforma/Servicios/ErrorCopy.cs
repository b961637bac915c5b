/*
 * Messages of the mobile-admin panel, written from their caller (MovilAdminServicio): one per
 * outcome, named after it.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ErrorCopy
{
    public const string MovilAdminUsuarioNoEncontrado = "Usuario no encontrado.";
    public const string MovilAdminDispositivoNoEncontrado = "Dispositivo no encontrado.";
    public const string MovilAdminAgenteInvalido = "El agente no existe.";
    public const string MovilAdminActivado = "Acceso móvil activado.";
    public const string MovilAdminDesactivado = "Acceso móvil desactivado.";
    public const string MovilAdminRutaComercialCambiada = "Ruta comercial cambiada";
    public const string MovilAdminDispositivoRevocado = "Dispositivo revocado";
}
