/*
 * Web Push contract: expose the VAPID public key, store a browser subscription's endpoint and
 * keys, then send to a user.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public interface IPushService
{
    Task<string> GetVapidPublicKeyAsync();
    Task GuardarSubscripcionAsync(string usuario, string endpoint, string p256dh, string auth);
    Task<(bool ok, string msg)> EnviarAsync(string usuario, string titulo, string cuerpo, string url);
}
