/*
 * Each method opens its own SqlConnection from the given connection string and disposes it on
 * return, so no connection is shared between calls; the tax ID lookups hand that connection to a
 * shared selector helper.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

public static class ContabilidadEmpresaPropiaDatos
{
    public static async Task<string?> NombreEmpresaPropiaAsync(string connectionString)
    {
        using var conexion = new SqlConnection(connectionString);
        // Yields null when no client row has CIDEMPRESA = 1; when several do, the lowest
        // CIDCLIENTE wins.
        return await conexion.QueryFirstOrDefaultAsync<string>(
            @"SELECT TOP 1 vtaCLIENTES.CNOMBRE
FROM vtaCLIENTES
WHERE vtaCLIENTES.CIDEMPRESA = 1
ORDER BY vtaCLIENTES.CIDCLIENTE;");
    }

    public static async Task<string?> RfcPropioAsync(string connectionString)
    {
        using var conexion = new SqlConnection(connectionString);
        return await ContabilidadFiscalCatalogoSelectorComun.ObtenerRfcPropioAsync(conexion, 0);
    }

    public static async Task<List<string>> RfcsPropiosAsync(string connectionString)
    {
        using var conexion = new SqlConnection(connectionString);
        return await ContabilidadFiscalCatalogoSelectorComun.ObtenerRfcsPropiosAsync(conexion, 1);
    }
}
