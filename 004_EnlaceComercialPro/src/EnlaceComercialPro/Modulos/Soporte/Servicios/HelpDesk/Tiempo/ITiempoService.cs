/*
 * Tracks agent time on help-desk tickets. Activity types are listed, a timer is started and
 * stopped per ticket and agent, every open timer on a ticket can be stopped at once, and manual
 * entries are recorded.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;

/// <summary>Registro de tiempo invertido por los agentes en los tickets.</summary>
public interface ITiempoService
{
    Task<IReadOnlyList<TipoActividadItem>> ListarTiposAsync();
    Task<(IReadOnlyList<TiempoLogItem> Items, TiempoTotalTicket Total)> ListarPorTicketAsync(int idTicket);
    Task<int> IniciarAsync(int idTicket, int idAgente, string tipo, string descripcion);
    Task<bool> DetenerAsync(int idTicket, int idAgente, string usuario);
    Task<int> DetenerAbiertosDelTicketAsync(int idTicket, string usuario);
    Task<int> RegistrarManualAsync(int idTicket, int idAgente, TiempoManualRequest req, string usuario);
}
