/*
 * Declares the asynchronous data-access contract for prospects, from filtered listing and saving
 * through status changes and deletion, plus a KPI summary and each prospect's opportunities.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm.Pipeline
{
    public interface IPipelineRepository
    {
        Task<IEnumerable<Prospecto>> ListarAsync(string? estatus, string? texto);
        Task<Prospecto?> GetAsync(int id);
        Task<int> GuardarAsync(ProspectoReq req, string usuario);
        Task EliminarAsync(int id);
        /// <summary>
        /// Like saving, a status change records the acting user.
        /// </summary>
        Task CambiarEstatusAsync(int id, string nuevoEstatus, string usuario);
        Task<PipelineKpis> KpisAsync();
        Task<IEnumerable<Oportunidad>> OportunidadesAsync(int idProspecto);
    }
}
