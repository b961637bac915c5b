/*
 * The customer's own account statement (EstadoCuentaClienteController), written from its callers:
 * the statement is EstadoCuentaServicio's document ("detallado" asks for the counter-receipts too),
 * answered as JSON. EstadoCuentaLecturas names the statement's reads as the service calls them
 * (EstadoCuentaDatos and the issuing company's EmpresaEmisoraDto), and D reads a column of a Dapper
 * row.
 */
using System.Data;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public static class EstadoCuentaSql
{
    public static Task<EstadoCuentaDocumento?> ConsultarAsync(string conexion, int clienteId, string? inicio, string? fin, string? tipo, int? diasManual)
        => EstadoCuentaServicio.ArmarAsync(conexion, clienteId, inicio, fin,
            string.Equals(tipo?.Trim(), "detallado", StringComparison.OrdinalIgnoreCase), diasManual);

    public static IActionResult ResultadoJson(Controller c, EstadoCuentaDocumento d) => c.Json(new
    {
        cliente = d.Cliente,
        facturas = d.Facturas,
        contraRecibos = d.ContraRecibos,
        miEmpresa = d.MiEmpresa,
        periodo = new { inicio = d.Periodo.ConInicio ? d.Periodo.Inicio.ToString("yyyy-MM-dd") : "", fin = d.Periodo.Fin.ToString("yyyy-MM-dd") },
        diasCredito = d.DiasCredito,
        detallado = d.Detallado,
    });
}

internal static class EstadoCuentaLecturas
{
    internal static Task<dynamic?> ESTADO_CUENTA_ClientePorId(IDbConnection conn, int clienteId) => EstadoCuentaDatos.ClienteAsync(conn, clienteId);

    internal static async Task<IEnumerable<object>> ESTADO_CUENTA_Facturas(IDbConnection conn, int clienteId, DateTime inicio, DateTime finExclusivo, int dias)
        => await EstadoCuentaDatos.FacturasAsync(conn, clienteId, inicio, finExclusivo, dias);

    internal static async Task<IEnumerable<object>> ESTADO_CUENTA_Contrarrecibos(IDbConnection conn, int clienteId)
        => await EstadoCuentaDatos.ContraRecibosAsync(conn, clienteId);

    internal static Task<EmpresaEmisoraDto> cfg_ObtenerEmpresaEmisora(IDbConnection conn) => EmpresaEmisoraDto.CargarAsync(conn);
}

internal static class D
{
    // A Dapper row's column by name; null when the row has no such column.
    internal static object? Get(object? fila, string columna)
        => fila is IDictionary<string, object> d && d.TryGetValue(columna, out var v) ? v : null;
}
