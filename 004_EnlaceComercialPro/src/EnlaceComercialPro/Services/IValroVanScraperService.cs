/*
 * Extracts the products of one ValroVan order, given an RFC, a password and the order id.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IValroVanScraperService
    {
        Task<List<ProductoValroVan>> ExtraerOrdenAsync(string rfc, string password, string ordenId);
    }
}
