/*
 * Help-desk extras beyond the core ticket repository: reply templates, recent tickets, per-agent
 * time reports over a date range, teams and skills, similarity search, ticket merge and split,
 * merge suggestions filtered by year, optional month and prospect with minimum thresholds, and a
 * consolidated timeline for a master ticket.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk;

public interface IHelpDeskExtrasService
{
    // Plantillas
    Task<IEnumerable<HelpDeskPlantillaDto>> ListarPlantillasAsync();
    /// <summary>
    /// Saving a template records the acting user, which the other template calls do not take.
    /// </summary>
    Task<int> GuardarPlantillaAsync(HelpDeskPlantillaDto p, string usuario);
    Task EliminarPlantillaAsync(int idPlantilla);

    // Tickets recientes
    Task<IEnumerable<HelpDeskTicketReciente>> RecientesAsync(int top = 8);

    // Reporte tiempo por agente
    Task<IEnumerable<HelpDeskTiempoAgenteReporte>> ReporteTiempoAgenteAsync(DateTime desde, DateTime hasta);

    // Equipos / Skills
    Task<IEnumerable<HelpDeskEquipoDto>> ListarEquiposAsync();
    Task<IEnumerable<HelpDeskSkillDto>> ListarSkillsAsync();
    /// <summary>
    /// Team assignment takes the ticket id plus an AsignarEquipoReq carrying the choice.
    /// </summary>
    Task AsignarEquipoAsync(int idTicket, AsignarEquipoReq req);

    // Similares (mismo cliente + similitud de título)
    Task<IEnumerable<HelpDeskTicketSimilar>> SimilaresAsync(int? idTicket, int? idProspecto, string? titulo, int limit = 5);

    // Merge / Split
    Task<bool> MergeAsync(int idOrigen, MergeTicketReq req, string usuario);
    /// <summary>
    /// Split returns an int while merge returns a bool, and both take the acting user.
    /// </summary>
    Task<int> SplitAsync(int idPadre, SplitTicketReq req, string usuario);

    // Sugerencias de merge (tickets duplicados / similares)
    Task<IEnumerable<MergeSugerenciaGrupo>> SugerenciasMergeAsync(int año, int? mes, int? idProspecto, int minTickets, int minScore);

    // Timeline consolidado (maestro + vistos)
    Task<IEnumerable<TimelineEventoConsolidado>> TimelineConsolidadoAsync(int idMaster);

}
