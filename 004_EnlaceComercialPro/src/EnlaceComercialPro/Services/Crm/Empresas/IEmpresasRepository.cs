/*
 * Basic company data access: list filtered by text, sector and status, get by id, 360 view, save
 * with user, and delete.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

public interface IEmpresasRepository
{
    Task<IEnumerable<Empresa>> ListarAsync(string? texto, string? sector, string? estatus);
    Task<Empresa?> GetAsync(int id);
    Task<EmpresaVista360?> GetVista360Async(int idEmpresa);
    Task<int> GuardarAsync(EmpresaReq req, string usuario);
    Task EliminarAsync(int id);
}
