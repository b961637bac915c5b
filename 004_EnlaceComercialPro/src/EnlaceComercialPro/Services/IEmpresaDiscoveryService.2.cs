using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;

namespace EnlaceComercialPro.Services
{
    public interface IEmpresaDiscoveryService
    {
        /// <summary>
        /// forceRefresh defaults to false. InvalidateCache makes the next call reload the list.
        /// </summary>
        Task<List<EmpresaInfo>> ListarEmpresasAsync(bool forceRefresh = false, CancellationToken ct = default);
        void InvalidateCache();
    }
}
