/*
 * Reads and updates the product family and customer type catalogs. Each method opens its own
 * SqlConnection from the given connection string and runs one Dapper command. The connection is
 * disposed when the method returns, so no state is shared between calls and they can run in any
 * order.
 */
using System.Data;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Catálogos simples: Familias y TiposCliente.
/// </summary>
public static class CatalogosInventariosDatos
{
    public static async Task<List<object>> FamiliasAsync(string cs)
    {
        await using var conn = new SqlConnection(cs);
        // Rows come back as untyped objects, and ToList copies them into a list, so an empty
        // result gives an empty list.
        return (await conn.QueryAsync<object>("NombreDelSpAqui")).Cast<object>().ToList();
    }

    public static async Task<List<object>> TiposClienteAsync(string cs)
    {
        await using var conn = new SqlConnection(cs);
        return (await conn.QueryAsync<object>("NombreDelSpAqui")).Cast<object>().ToList();
    }

    public static async Task<(string Nombre, double? Porcentaje)> TipoClienteAsync(string cs, long id)
    {
        await using var conn = new SqlConnection(cs);
        // Dapper maps the two returned columns to the tuple by position, and when no row comes
        // back the result is the default tuple, with both Nombre and Porcentaje null.
        return await conn.QueryFirstOrDefaultAsync<(string Nombre, double? Porcentaje)>(
            "NombreDelSpAqui",
            new { id });
    }

    public static async Task<int> ActualizarTipoClienteAsync(
        string cs, long id, string nombre, double porcentaje)
    {
        await using var conn = new SqlConnection(cs);
        // The anonymous object supplies the id, nombre and porcentaje parameters, and the caller
        // receives the affected-row count that ExecuteAsync reports.
        return await conn.ExecuteAsync(
            "NombreDelSpAqui",
            new { id, nombre, porcentaje });
    }
}
