/*
 * Contract for CRM activities: every list filter is optional, saves and template application take
 * the acting user name, and ReabrirAsync undoes CompletarAsync.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Actividades;

public interface IActividadesService
{
    Task<IEnumerable<ActividadFull>> ListarAsync(string? estado, string? tipo, int? idProspecto, DateTime? desde, DateTime? hasta);
    Task<ActividadFull?> GetAsync(int id);
    Task<int> GuardarAsync(ActividadReq req, string usuario);
    Task EliminarAsync(int id);
    Task CompletarAsync(int id);
    Task ReabrirAsync(int id);
    Task<int> AplicarPlantillaAsync(int idProspecto, int idPlantilla, string usuario);
}
