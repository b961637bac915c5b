using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Repositories
{
    public interface ICatalogRepository
    {
        Task<IEnumerable<AlmacenInfo>> GetAlmacenesGlobalAsync();
        /// <summary>
        /// The result depends on both userId and rol, so two callers can get different lists.
        /// </summary>
        Task<IEnumerable<POS_Sucursal>> GetSucursalesAsync(int userId, string rol);
        Task<POS_Sucursal> GetSucursalAsync(int id);
        Task<IEnumerable<ProductoBusquedaRow>> BuscarProductosAsync(string query);
        Task<AdmProducto> GetProductoERPAsync(string code);
    }
}
