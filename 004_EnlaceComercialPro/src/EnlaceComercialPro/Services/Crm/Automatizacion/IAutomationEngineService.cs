/*
 * Fires automations by trigger kind, given a context dictionary and optional old and new values.
 * It also manages automation definitions and their per-automation log, which is read with a row
 * limit.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Actividades;

namespace EnlaceComercialPro.Services.Crm.Automatizacion;

public interface IAutomationEngineService
{
    Task<int> EvaluarTriggerAsync(string triggerTipo, Dictionary<string, object> contexto, string? valorAnterior = null, string? valorNuevo = null);
    Task<IEnumerable<AutomatizacionDto>> ListarAsync();
    Task<int> GuardarAsync(AutomatizacionDto req);
    Task EliminarAsync(int id);
    Task<IEnumerable<AutomatizacionLogDto>> LogAsync(int idAutomatizacion, int limit);
}
