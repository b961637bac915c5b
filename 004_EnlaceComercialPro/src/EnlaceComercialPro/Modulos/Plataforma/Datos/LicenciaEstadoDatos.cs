/*
 * Reads the name of the company marked as the own company, on a connection it opens and disposes
 * itself.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Nombre de la empresa propia.</summary>
public static class LicenciaEstadoDatos
{
    public static async Task<string?> NombreEmpresaPropiaAsync(string conexion)
    {
        await using var db = new SqlConnection(conexion);
        // Null when no comg_Empresa row has EsPropia = 1.
        return await db.QueryFirstOrDefaultAsync<string?>(
          "SELECT TOP 1 RazonSocial FROM comg_Empresa WHERE EsPropia=1");
    }
}
