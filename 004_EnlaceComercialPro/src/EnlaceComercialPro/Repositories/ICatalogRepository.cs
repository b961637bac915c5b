/*
 * Catalog lookups: global warehouses, branches for a user id and role, one branch by id, free-text
 * product search, and an ERP product fetched by code.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Repositories
{
    public interface ICatalogRepository
    {
        Task<IEnumerable<AlmacenInfo>> GetAlmacenesGlobalAsync();
        /// <summary>
        /// Role is passed as a string alongside the user id, so both reach the branch query.
        /// </summary>
        Task<IEnumerable<POS_Sucursal>> GetSucursalesAsync(int userId, string rol);
        Task<POS_Sucursal> GetSucursalAsync(int id);
        Task<IEnumerable<ProductoBusquedaRow>> BuscarProductosAsync(string query);
        Task<AdmProducto> GetProductoERPAsync(string code);
    }
}
