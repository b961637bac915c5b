/*
 * Help-desk features beyond the core ticket repository: reply templates, recent tickets, time and
 * KPI reports, team and skill lookups with least-loaded assignment, similar-ticket search, and
 * merge and split of tickets with suggestions and a consolidated timeline for the merged master.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface IHelpDeskExtrasService
{
    Task<IEnumerable<HelpDeskPlantillaDto>> ListarPlantillasAsync();
    Task<int> GuardarPlantillaAsync(HelpDeskPlantillaDto p, string? usuario);
    Task EliminarPlantillaAsync(int idPlantilla);
    Task<IEnumerable<HelpDeskTicketReciente>> RecientesAsync(int top = 8);
    Task<IEnumerable<HelpDeskTiempoAgenteReporte>> ReporteTiempoAgenteAsync(DateTime desde, DateTime hasta);

    /// <summary>
    /// KPIs operativos del área de Soporte. dynamic — las claves son las del SP.
    /// </summary>
    Task<dynamic?> KpisOperativosAsync(int dias = 30, string? soloDe = null);

    Task<IEnumerable<HelpDeskEquipoDto>> ListarEquiposAsync();
    Task<IEnumerable<HelpDeskSkillDto>> ListarSkillsAsync();
    Task AsignarEquipoAsync(int idTicket, AsignarEquipoReq req);
    Task<IEnumerable<HelpDeskAgenteDto>> ListarAgentesAsync();
    /// <summary>
    /// idTicket defaults to 0, so a member can be requested without a ticket; the result is
    /// nullable, so callers must handle getting no member back.
    /// </summary>
    Task<string?> ElegirMiembroMenosCargadoAsync(int idEquipo, int idTicket = 0);
    Task<IEnumerable<HelpDeskTicketSimilar>> SimilaresAsync(int? idTicket, int? idProspecto, string titulo, int limit = 5, string? soloDe = null);
    Task<bool> MergeAsync(int idOrigen, MergeTicketReq req, string usuario);
    Task<int> SplitAsync(int idPadre, SplitTicketReq req, string usuario);
    /// <summary>
    /// año is required while mes is optional, so suggestions can cover a whole year; minTickets and
    /// minScore are thresholds a group has to meet.
    /// </summary>
    Task<IEnumerable<MergeSugerenciaGrupo>> SugerenciasMergeAsync(int año, int? mes, int? idProspecto, int minTickets, int minScore);
    Task<IEnumerable<TimelineEventoConsolidado>> TimelineConsolidadoAsync(int idMaster);
}
