/*
 * Feeds the order screens with untyped rows: all plants, a client's product history, dictionary
 * and frequent prices, and the catalogue, optionally limited to items for sale. It also returns a
 * client-specific price, which may be null, and stores learned dictionary entries.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios
{
    public interface IPedidosService
    {
        Task<IEnumerable<dynamic>> GetTodasLasPlantasAsync();
        Task<IEnumerable<dynamic>> GetHistorialProductosAsync(int clienteId);
        Task<IEnumerable<dynamic>> GetCatalogoCompletoAsync(bool soloVenta = false);
        Task<IEnumerable<dynamic>> GetDiccionarioAsync(int clienteId);
        Task AprenderProductoAsync(DiccionarioAprendizaje data);
        Task<dynamic?> GetPrecioEspecificoAsync(int productId, int clienteId);
        Task<IEnumerable<dynamic>> GetListaPreciosFrecuentesAsync(int clienteId);
    }
}
