/*
 * Contact contract: list filtered by free text, company or prospect, get, save, delete, and mark
 * one contact as principal.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Contactos;

public interface IContactosService
{
    Task<IEnumerable<ContactoFull>> ListarAsync(string? texto, int? idEmpresa, int? idProspecto);
    Task<ContactoFull?> GetAsync(int idContacto);
    Task<int> GuardarAsync(ContactoReq req);
    Task EliminarAsync(int idContacto);
    Task MarcarPrincipalAsync(int idContacto);
}
