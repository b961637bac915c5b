/*
 * Core ticket persistence contract. Tickets are listed and counted under the soloDe and empOrigen
 * visibility filters, created, given messages, and moved through states, including a request,
 * approve and reject flow for closure. Write methods take the acting user and mostly report
 * success as a bool.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public partial interface IHelpDeskRepository
{
    /// <summary>
    /// f carries the list criteria; soloDe and empOrigen are the same visibility filters that
    /// ContarAbiertosAsync takes, so the list and the open count agree.
    /// </summary>
    Task<IReadOnlyList<TicketListItem>> ListarAsync(TicketListFilter f, string? soloDe = null, string? empOrigen = null);
    Task<int> ContarAbiertosAsync(string? soloDe = null, string? empOrigen = null);

    Task<TicketDetalle?> GetDetalleAsync(int idTicket);

    /// <returns>El Id del ticket creado.</returns>
    Task<int> CrearTicketAsync(CrearTicketRequest req, string usuario);

    /// <summary>
    /// esClienteExterno defaults to false, so only callers that pass true mark the message as
    /// coming from an external client.
    /// </summary>
    Task<bool> AgregarMensajeAsync(int idTicket, NuevoMensajeRequest req, string usuario, bool esClienteExterno = false);

    Task<bool> CambiarEstadoAsync(int idTicket, string nuevoEstado, string usuario);
    Task<bool> CancelarAsync(int idTicket, string motivo, string usuario);

    /// <summary>
    /// Closure has two steps: this records the request with its type and justification, and
    /// AprobarCierreAsync or RechazarCierreAsync then settles it.
    /// </summary>
    Task<bool> SolicitarCierreAsync(int idTicket, string tipo, string justificacion, string usuario);

    /// <returns>
    /// (ok, nuevoEstado, destino): "Nuevo" o "Reabierto" según el tipo solicitado — el valor con el que el endpoint actualiza la bandeja sin recargar — y "CLIENTE" o "AGENTE" según
    /// quién validaba: el cliente externo del portal o un agente interno único del equipo del ticket (dos personas distintas en el flujo normal).
    /// </returns>
    Task<(bool ok, string nuevoEstado, string destino)> AprobarCierreAsync(int idTicket, string usuario);
    /// <summary>
    /// Unlike approval, rejection returns only the new state and no destination.
    /// </summary>
    Task<(bool ok, string nuevoEstado)> RechazarCierreAsync(int idTicket, string motivo, string usuario);

    Task<bool> CambiarNivelAsync(int idTicket, int nuevoNivel, string usuario);
    Task<bool> AsignarAsync(int idTicket, string? asignadoA, string usuario);

    // ---- Cotizaciones desde ticket ----
    Task<IReadOnlyList<HelpDeskCotizarRow>> TicketsParaCotizarAsync(IEnumerable<int> idTickets, string? soloDe = null, string? empOrigen = null);
    /// <summary>
    /// Links one quote to a whole set of tickets at once, the same kind of Id set that
    /// TicketsParaCotizarAsync takes.
    /// </summary>
    Task VincularCotizacionAsync(int idCotizacion, IEnumerable<int> idTickets, string usuario);
    Task<IReadOnlyList<HelpDeskTicketCotizacion>> CotizacionesDeTicketAsync(int idTicket);

    /// <summary>Catálogo de prospectos visible para la cuenta (filtros soloDe/empOrigen), para vincular/problema/filtros sin búsqueda libre de id.</summary>
    Task<IReadOnlyList<ProspectoLookupItem>> BuscarProspectosAsync(string texto, int limite = 25, string? soloDe = null, string? empOrigen = null);

    /// <summary>(permisoTipo, permisoOrigen) del dueño del ticket — el manejador de permisos del agente lo usa para validar acciones por fila sin saber nada del Repo.</summary>
    Task<(string PermisoTipo, string PermisoOrigen)?> DuenoDeAsync(int idTicket);

    /// <summary>Borrado COMPLETO e irreversible del ticket.</summary>
    Task<bool> EliminarAsync(int idTicket, string? soloDe = null);
}
