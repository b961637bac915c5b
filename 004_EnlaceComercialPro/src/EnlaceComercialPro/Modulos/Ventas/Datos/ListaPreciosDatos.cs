/*
 * Static Dapper helpers that each open their own SQL Server connection from the passed connection
 * string, run one query from SqlQueries and dispose the connection afterwards. Reads return either
 * one string or rows as column-name dictionaries, and one method writes a log row; nothing is
 * shared between calls, so order does not matter.
 */
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class ListaPreciosDatos
{
    public static async Task<string> EmpresaNombreAsync(string cs)
    {
        using var c = new SqlConnection(cs);
        // When no row or a null value comes back, callers get an empty string rather than null.
        return await c.QueryFirstOrDefaultAsync<string>(SqlQueries.ListaPreciosEmpresaNombre) ?? "";
    }

    public static async Task<string?> TipoListaClienteAsync(string cs, int clienteId)
    {
        using var c = new SqlConnection(cs);
        // Unlike EmpresaNombreAsync, this passes null through when no row is found.
        return await c.QueryFirstOrDefaultAsync<string>(SqlQueries.ListaPreciosTipoListaCliente, new { clienteId });
    }

    public static async Task<List<IDictionary<string, object>>> ProductosAsync(string cs, int clienteId)
    {
        using var c = new SqlConnection(cs);
        var r = await c.QueryAsync<dynamic>(SqlQueries.ListaPreciosProductos, new { clienteId });
        // Dapper's dynamic rows implement IDictionary<string, object>, so the cast exposes each
        // column by name without a typed model.
        return r.Select(x => (IDictionary<string, object>)x).ToList();
    }

    public static async Task RegistrarAccionAsync(string cs, int idCliente, string accion, string usuario, string ip)
    {
        using var c = new SqlConnection(cs);
        // The anonymous object's property names become the query's parameter names, so they must
        // match the SQL text.
        await c.ExecuteAsync(SqlQueries.ListaPreciosInsertBitacora, new { idCliente, accion, usuario, ip });
    }

    public static async Task<List<IDictionary<string, object>>> ClientesAsync(string cs)
    {
        using var c = new SqlConnection(cs);
        var r = await c.QueryAsync<dynamic>(SqlQueries.ListaPreciosClientes);
        return r.Select(x => (IDictionary<string, object>)x).ToList();
    }

    public static async Task<List<IDictionary<string, object>>> BitacoraAsync(string cs)
    {
        using var c = new SqlConnection(cs);
        var r = await c.QueryAsync<dynamic>(SqlQueries.ListaPreciosBitacora);
        return r.Select(x => (IDictionary<string, object>)x).ToList();
    }
}
