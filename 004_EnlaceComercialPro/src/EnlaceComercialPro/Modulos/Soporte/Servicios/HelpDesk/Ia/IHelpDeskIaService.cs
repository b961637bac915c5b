/*
 * AI assistance for tickets: classify, suggest a reply, and apply a classification as a separate
 * step.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface IHelpDeskIaService
{
    Task<IaClasificacionResp?> ClasificarAsync(int idTicket);
    Task<string?> SugerirRespuestaAsync(int idTicket);
    Task<string?> AplicarClasificacionAsync(int idTicket, IaClasificacionResp clasif, string usuario);
}
