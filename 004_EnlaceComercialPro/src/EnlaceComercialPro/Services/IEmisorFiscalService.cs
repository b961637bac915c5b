/*
 * Asynchronously yields an EmisorFiscal value and takes no arguments.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IEmisorFiscalService
    {
        Task<EmisorFiscal> ObtenerAsync();
    }
}
