/*
 * Accounting company contract: an instance connection string, plus the full catalog, the available
 * companies and the current one, all as EmpresaContable.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services.Contabilidad
{
    public interface IContabilidadEmpresaService
    {
        string InstanceConn { get; }
        Task<IReadOnlyList<EmpresaContable>> CatalogoAsync();
        Task<IReadOnlyList<EmpresaContable>> DisponiblesAsync();
        Task<EmpresaContable> ActualAsync();
    }
}
