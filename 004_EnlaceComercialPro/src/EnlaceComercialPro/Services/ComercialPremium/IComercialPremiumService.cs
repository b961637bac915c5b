/*
 * Single query that lists PremiumClienteDto rows for the search text q.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models.ComercialPremium;

namespace EnlaceComercialPro.Services.ComercialPremium
{
    public interface IComercialPremiumService
    {
        Task<IEnumerable<PremiumClienteDto>> ListarClientesAsync(string q);
    }
}
