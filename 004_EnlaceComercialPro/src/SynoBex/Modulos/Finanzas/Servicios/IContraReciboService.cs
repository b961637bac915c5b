/*
 * Contract for counter-receipts against invoices. It searches and fetches records, loads clients
 * and their plants, saves and deletes, reads print data, invoice payments, pending invoices and
 * top clients. Date ranges and folios are passed as strings. AccesoContraRecibo separates a
 * missing record, one that belongs to someone else, and one the caller may use.
 */
using EnlaceComercialPro.Models;

namespace SynoBex.Modulos.Finanzas.Servicios;

public enum AccesoContraRecibo { NoExiste, Ajeno, Permitido }

public interface IContraReciboService
{
    Task<IEnumerable<dynamic>> BuscarRegistrosAsync(int? clienteId, string inicio, string fin, string folio);
    Task<dynamic?> ObtenerInfoFacturaAsync(string folio, int clienteId);
    Task<MaestroContraRecibo?> GetRegistroAsync(int id);
    Task<IEnumerable<ClienteBritevex>> GetClientesAsync(bool mostrarTodos);
    Task<IEnumerable<PlantaCliente>> GetPlantasAsync(int clienteId);
    Task<int> GuardarAsync(MaestroContraRecibo data);
    Task EliminarAsync(int id);
    Task<dynamic?> GetMaestroImpresionAsync(int id);
    Task<IEnumerable<dynamic>> GetDetallesImpresionAsync(int id);
    Task<IEnumerable<dynamic>> GetPagosFacturaAsync(string folio);
    Task<IEnumerable<dynamic>> GetFacturasPendientesAsync(int clienteId, string inicio, string fin);
    Task<IEnumerable<dynamic>> GetTopClientesAsync();
}
