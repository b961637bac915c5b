/*
 * Hook that sends the satisfaction survey when a ticket closes, with an optional forzar flag.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;

public interface ICsatTriggerService
{
    /// <returns>IdInvitacion, o 0 si no aplica/ya se envió.</returns>
    Task<long> EnviarEncuestaAlCerrarAsync(int idTicket, bool forzar = false);
}
