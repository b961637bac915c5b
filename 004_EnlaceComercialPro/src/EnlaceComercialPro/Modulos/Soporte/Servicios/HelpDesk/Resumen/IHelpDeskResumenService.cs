/*
 * Sends a ticket summary and returns a flag with a message; destinoLibre defaults to false.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface IHelpDeskResumenService
{
    /// <returns>(ok, mensaje)</returns>
    Task<(bool ok, string mensaje)> EnviarAsync(int idTicket, EnviarResumenReq req, string? usuario, bool destinoLibre = false);
}
