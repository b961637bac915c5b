/*
 * Declares contra-recibo operations: search, load, save, delete and print data, plus client,
 * plant, invoice, payment and top-client lookups. Dates pass as strings, and many results are
 * untyped object sequences whose shape is fixed only by implementations.
 */
using System.Threading.Tasks;
using System.Collections.Generic;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services
{
    public interface IContraReciboService
    {
        /// <summary>
        /// clienteId is nullable, so a search can run without a client.
        /// </summary>
        Task<IEnumerable<object>> BuscarRegistrosAsync(int? clienteId, string inicio, string fin, string folio);
        Task<object?> ObtenerInfoFacturaAsync(string folio, int clienteId);
        Task<MaestroContraRecibo?> GetRegistroAsync(int id);
        /// <summary>
        /// mostrarTodos is passed straight to implementations, which decide the filtering.
        /// </summary>
        Task<IEnumerable<ClienteBritevex>> GetClientesAsync(bool mostrarTodos);
        Task<IEnumerable<PlantaCliente>> GetPlantasAsync(int clienteId);
        Task<int> GuardarAsync(MaestroContraRecibo data);
        Task EliminarAsync(int id);
        Task<object?> GetMaestroImpresionAsync(int id);
        Task<IEnumerable<object>> GetDetallesImpresionAsync(int id);
        Task<IEnumerable<object>> GetPagosFacturaAsync(string folio);
        Task<IEnumerable<object>> GetFacturasPendientesAsync(int clienteId, string inicio, string fin);
        Task<IEnumerable<object>> GetTopClientesAsync();
    }
}
