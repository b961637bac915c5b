/*
 * Per-customer ordering data for the order portal (read by PedidosController.SugerenciasCliente): price suggestions,
 * recommended products and the customer's pending-order tray. Written from its callers; the
 * statements are not in the source: they are compile-only "" (as in Datos/Sql.cs), so these reads
 * do not run here. Values travel as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas;

internal static class PedidoRecomendacionHelper
{
    private static string SqlRecomendacionCliente => "";
    private static string SqlRecomendacionesPedido => "";
    private static string SqlOrdenesPedido => "";
    private static string SqlRecalcularBandeja => "";

    /// <summary>The customer's top suggestions as one JSON array text, or null.</summary>
    public static Task<string?> ObtenerRecomendacionClienteAsync(SqlConnection conn, int clienteId, int top) =>
        conn.ExecuteScalarAsync<string?>(SqlRecomendacionCliente, new { clienteId, top });

    public static Task<IEnumerable<dynamic>> ObtenerRecomendacionesPedidoAsync(SqlConnection conn, int clienteId, int top) =>
        conn.QueryAsync(SqlRecomendacionesPedido, new { clienteId, top });

    /// <summary>
    /// The tray of pending orders; unless esAdmin, only the records the user owns.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ObtenerOrdenesPedidoAsync(SqlConnection conn, int clienteId, string? usuario, bool esAdmin) =>
        conn.QueryAsync(SqlOrdenesPedido, new { clienteId, usuario, esAdmin });

    /// <summary>Re-checks the tray records in the same scope and answers the summary text, or null.</summary>
    public static Task<string?> RecalcularRegistrosBandejaAsync(SqlConnection conn, int clienteId, string? usuario, bool esAdmin) =>
        conn.ExecuteScalarAsync<string?>(SqlRecalcularBandeja, new { clienteId, usuario, esAdmin });
}
