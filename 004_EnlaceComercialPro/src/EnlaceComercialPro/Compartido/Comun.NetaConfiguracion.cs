/*
 * Audit action of the support WhatsApp number, as ConfiguracionServicio records it. Worded from its name.
 */
namespace EnlaceComercialPro.Comun.Configuracion;

public static class NetaConfiguracion
{
    public const string AccionBitacoraWaSoporte = "WhatsApp de soporte";
}
