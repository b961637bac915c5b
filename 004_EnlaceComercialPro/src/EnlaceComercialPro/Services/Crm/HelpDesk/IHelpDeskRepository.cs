using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk;

/// <summary>Acceso a datos del módulo HelpDesk (tickets y mensajes).</summary>
public interface IHelpDeskRepository
{
    Task<IReadOnlyList<TicketListItem>> ListarAsync(TicketListFilter f);
    /// <summary>Tickets en estados abiertos (NUEVO, EN_PROCESO o ESPERANDO_CLIENTE) — para badge del menú lateral.</summary>
    Task<int> ContarAbiertosAsync();
    /// <summary>
    /// Returns null when no ticket has that id.
    /// </summary>
    Task<TicketDetalle?> GetDetalleAsync(int idTicket);
    Task<int> CrearTicketAsync(CrearTicketRequest req, string usuario);
    /// <summary>Devuelve false si el ticket está CERRADO (no se admiten más mensajes).</summary>
    Task<bool> AgregarMensajeAsync(int idTicket, NuevoMensajeRequest req, string usuario);
    /// <summary>
    /// Like AgregarMensajeAsync, these return a flag. Check it before assuming the change was
    /// applied.
    /// </summary>
    Task<bool> CambiarEstadoAsync(int idTicket, string nuevoEstado, string usuario);
    Task<bool> CambiarNivelAsync(int idTicket, int nuevoNivel, string usuario);

    /// <summary>Autocompleta de prospectos para el creador de tickets.</summary>
    Task<IReadOnlyList<ProspectoLookupItem>> BuscarProspectosAsync(string texto, int limite = 25);
}
