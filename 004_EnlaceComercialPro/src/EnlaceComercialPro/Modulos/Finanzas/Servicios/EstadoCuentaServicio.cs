/*
 * Loads everything an account statement needs over one SQL connection and packages it with the
 * computed period and credit days. Credit days come from the manual value or from the client's
 * record, and they feed the invoice query.
 */
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Models;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Arma el documento del estado de cuenta del cliente: sus datos, sus facturas y, en el
/// modo detallado, sus contrarrecibos.
/// </summary>
public static class EstadoCuentaServicio
{
    public static async Task<EstadoCuentaDocumento?> ArmarAsync(
        string conexion, int clienteId, string? inicio, string? fin, bool detallado, int? diasManual)
    {
        // The connection is disposed asynchronously when the method returns, after all queries
        // have run.
        await using var conn = new SqlConnection(conexion);

        object? cliente = await EstadoCuentaLecturas.ESTADO_CUENTA_ClientePorId(conn, clienteId);
        // An unknown client ends the build early with null, before any other query runs.
        if (cliente == null) return null;

        int dias = EstadoCuentaReglas.DiasCredito(diasManual, D.Get(cliente, dc.ClienteCampos.DiasCondiciones));
        var periodo = EstadoCuentaReglas.Periodo(inicio, fin, DateTime.Today);

        // The invoice query receives the exclusive end, which is the day after the last date
        // shown.
        IEnumerable<object> facturas = await EstadoCuentaLecturas.ESTADO_CUENTA_Facturas(
            conn, clienteId, periodo.Inicio, periodo.FinExclusivo, dias);

        // Los contrarrecibos sólo se piden en el modo detallado.
        IEnumerable<object>? cr = detallado
            ? await EstadoCuentaLecturas.ESTADO_CUENTA_Contrarrecibos(conn, clienteId)
            : null;

        // La cabecera del documento es la empresa emisora.
        return new EstadoCuentaDocumento
        {
            Cliente = cliente,
            Facturas = facturas,
            ContraRecibos = cr,
            MiEmpresa = await EstadoCuentaLecturas.cfg_ObtenerEmpresaEmisora(conn),
            Periodo = periodo,
            DiasCredito = dias,
            Detallado = detallado,
        };
    }
}
