// Written from its caller (ReglasConfiguracion.ValidarCredenciales): the rejection messages of the
// integration-credentials form, one per check, worded from their names.
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ErroresCredenciales
{
    public const string WabaFueraDeAlcance = "El WABA ID de WhatsApp no corresponde a esta instalación.";
    public const string AppSecretFueraDeAlcance = "El App Secret de WhatsApp no corresponde a esta instalación.";
    public const string MpAccessTokenFormato = "El Access Token de MercadoPago debe empezar con APP_USR- o TEST-.";
    public const string MpWebhookSecretFormato = "El secreto del webhook de MercadoPago debe tener 32 caracteres hexadecimales.";
    public const string MpNotificationUrlInvalida = "La URL de notificación de MercadoPago debe ser https, sin parámetros, y terminar en /api/mercadopago/webhook.";
    public const string MpBackUrlInvalida = "La URL de regreso de MercadoPago debe ser una dirección https completa.";
}
