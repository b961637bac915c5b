/*
 * Order support lookups: plants, per-client product history, the full catalogue, and a per-client
 * dictionary that links the client's own codes to products, plus specific and frequent prices per
 * client. Results come back as untyped object values.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services
{
    public interface IPedidosService
    {
        // Plantas y Articulos
        Task<IEnumerable<object>> GetTodasLasPlantasAsync();
        Task<IEnumerable<object>> GetHistorialProductosAsync(int clienteId);
        Task<IEnumerable<object>> GetCatalogoCompletoAsync();
        
        // Diccionario de Aprendizaje (Vincular codigos del cliente)
        Task<IEnumerable<object>> GetDiccionarioAsync(int clienteId);
        Task AprenderProductoAsync(DiccionarioAprendizaje data);
        Task<object> GetPrecioEspecificoAsync(int productId, int clienteId);
        Task<IEnumerable<object>> GetListaPreciosFrecuentesAsync(int clienteId);
    }
}
