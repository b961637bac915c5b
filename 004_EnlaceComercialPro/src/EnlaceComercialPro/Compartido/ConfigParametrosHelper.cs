/*
 * Reads one company parameter of the ERP (table EMPRESA_PARAMETRO, as BritevexConfiguracionDatos
 * reads it) by its id. Written from its caller, TmsAdjuntoService.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro;

public static class ConfigParametrosHelper
{
    /// <summary>Valor del parámetro, o "" si no existe.</summary>
    public static string ObtenerValorParametro(string conexion, long idParametro)
    {
        using var cn = new SqlConnection(conexion);
        return cn.ExecuteScalar<string?>("SELECT VALOR FROM EMPRESA_PARAMETRO WHERE ID_EMPRESA_PARAMETRO = @Id", new { Id = idParametro }) ?? "";
    }
}
