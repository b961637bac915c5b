/*
 * Runs one sync of companies from the external catalogue on behalf of the given user.
 */
using System.Threading.Tasks;
using Dapper;
using DbUp;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

public interface IEmpresasSyncService
{
    Task<SincronizacionResultado> SincronizarDesdeLorlerelAsync(string usuario);
}
