/*
 * Lists companies through a cache that callers can bypass with forceRefresh or clear with
 * InvalidateCache; listing also accepts a cancellation token.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IEmpresaDiscoveryService
    {
        Task<List<EmpresaInfo>> ListarEmpresasAsync(bool forceRefresh = false, CancellationToken ct = default);
        void InvalidateCache();
    }
}
