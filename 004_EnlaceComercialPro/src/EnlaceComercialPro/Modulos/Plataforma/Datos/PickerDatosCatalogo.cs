/*
 * LeerRfcAsync: the company's tax id and tax regime as EmpresaInicialSetup reads them from the
 * company database named by a connection string, written from that caller and its message
 * ("Buro31/RegimenFiscal de Configuracion"): the Buro31 and RegimenFiscal columns of the first row
 * of dbo.Configuracion, "" where a value is missing. Connection and SQL errors reach the caller.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.UI;

public static class PickerDatosCatalogo
{
    public static async Task<(string Rfc, string RegimenFiscal)> LeerRfcAsync(string conexion)
    {
        await using var db = new SqlConnection(conexion);
        var fila = await db.QueryFirstOrDefaultAsync<(string? Rfc, string? RegimenFiscal)>(
            "SELECT TOP (1) Buro31, RegimenFiscal FROM dbo.Configuracion");
        return (fila.Rfc ?? "", fila.RegimenFiscal ?? "");
    }
}
