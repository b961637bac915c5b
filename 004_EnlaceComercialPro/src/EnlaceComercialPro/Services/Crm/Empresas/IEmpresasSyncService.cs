/*
 * Runs one synchronisation of companies from Lorlerel for a user and returns its result.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

public interface IEmpresasSyncService
{
    Task<SincronizacionResultado> SincronizarDesdeLorlerelAsync(string usuario);
}
