/*
 * Table list of a database. Written from its caller (CambioEmpresaFisicoServicio, which counts the
 * tables of the company it switched to) over INFORMATION_SCHEMA.TABLES, as the source's own SQL does.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class MetadataSchemaService
{
    public static List<string> ListarTablas(string cadenaConexion)
    {
        using var cn = new SqlConnection(cadenaConexion);
        return cn.Query<string>(
            "SELECT TABLE_SCHEMA + '.' + TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = @tipo ORDER BY 1",
            new { tipo = "BASE TABLE" }).ToList();
    }
}
