/*
 * Reads plants, a client's product history, the catalog, the client's dictionary, specific prices
 * and frequent prices from SQL Server, and writes learned dictionary entries. Each method opens
 * its own connection, passes it to a data-access extension method and disposes it when the call
 * ends. No connection or state is shared between calls.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Implementación de IPedidosService.
/// </summary>
public class PedidosService : IPedidosService
{
    private readonly IConnectionStringAccessor _cs;
    /// <summary>
    /// The connection string is fetched from the accessor on every read, so each new connection
    /// uses whatever the accessor returns at that moment.
    /// </summary>
    private string _connectionString => _cs.GetConexionIBC();

    public PedidosService(IConfiguration configuration, IConnectionStringAccessor connectionStringAccessor)
    {
        _cs = connectionStringAccessor;
    }

    public async Task<IEnumerable<object>> GetTodasLasPlantasAsync()
    {
        using var conn = new SqlConnection(_connectionString);
        return await conn.PlantasListarActivasAsync();
    }

    public async Task<IEnumerable<object>> GetHistorialProductosAsync(int clienteId)
    {
        using var conn = new SqlConnection(_connectionString);
        return await conn.HistorialProductos_ListarAsync(clienteId);
    }

    public async Task<IEnumerable<object>> GetCatalogoCompletoAsync(bool soloVenta = false)
    {
        using var conn = new SqlConnection(_connectionString);
        return await conn.Productos_ListarCatalogoAsync(soloVenta);
    }

    public async Task<IEnumerable<object>> GetDiccionarioAsync(int clienteId)
    {
        using var conn = new SqlConnection(_connectionString);
        return await conn.Diccionario_ListarParaClienteAsync(clienteId);
    }

    public async Task AprenderProductoAsync(DiccionarioAprendizaje data)
    {
        using var conn = new SqlConnection(_connectionString);
        await conn.Diccionario_UpsertAsync(data);
    }

    public async Task<object?> GetPrecioEspecificoAsync(int productId, int clienteId)
    {
        using var conn = new SqlConnection(_connectionString);
        var (precio, rangos) = await conn.PrecioCliente_ObtenerAsync(productId, clienteId);
        // When the client has no specific price for this product, the result is null.
        if (precio == null) return null;

        var d = (IDictionary<string, object?>)precio;
        int modo = 0;
        // The mode column may arrive as int, short or byte; any other type leaves the mode at 0.
        if (d["modo"] is int _i0) modo = _i0; else if (d["modo"] is short _s0) modo = _s0; else if (d["modo"] is byte _b0) modo = _b0;
        // Tier ranges are attached to the record only in mode 1, and an empty list otherwise. This
        // is the 'rangos' shape that PedidoPrecioCliente.Calcular reads.
        d["rangos"] = modo == 1 ? rangos : new List<object>();

        return d;
    }

    public async Task<IEnumerable<object>> GetListaPreciosFrecuentesAsync(int clienteId)
    {
        using var conn = new SqlConnection(_connectionString);
        return await conn.Pedidos_ListarPreciosFrecuentesAsync(clienteId);
    }
}
