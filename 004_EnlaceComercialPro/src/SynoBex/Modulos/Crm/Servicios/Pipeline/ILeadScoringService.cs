/*
 * Contract for lead scoring: compute and store one prospect's score, recalculate all leads or only
 * open ones in bulk, and drop the cached rules.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface ILeadScoringService
{
    Task<LeadScoreDto> CalcularYGuardarAsync(int idProspecto);
    Task<int> RecalcularTodosAsync();
    Task<int> RecalcularAbiertosAsync(string? empresaId = null, CancellationToken ct = default);
    void InvalidarCacheReglas();
}
