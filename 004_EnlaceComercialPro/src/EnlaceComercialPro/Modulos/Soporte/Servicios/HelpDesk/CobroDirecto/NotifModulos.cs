/*
 * The notification type CobroDirectoService sends under (written from its caller): the module's name,
 * as other modules send theirs ("Crm").
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;

public static class NotifModulos
{
    public const string Soporte = "Soporte";
}
