/*
 * Stores and reads remote access URLs as key and value rows in a configuration table, and the sync
 * and async writes share one upsert statement.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Claves de configuración del panel de acceso remoto en
/// ECP_Configuracion.
/// </summary>
public static class AccesoRemotoDatos
{
    /// <summary>
    /// Updates the value when the key already exists and inserts it otherwise, so saving the same
    /// key again overwrites its value instead of adding a row.
    /// </summary>
    private const string SqlUpsertConfig =
        @"IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave=@k)
            UPDATE ECP_Configuracion SET Valor=@v WHERE Clave=@k
            ELSE INSERT INTO ECP_Configuracion (Clave, Valor) VALUES (@k, @v)";

    public static void GuardarUrl(string cs, string clave, string url)
    {
        using var cn = new SqlConnection(cs);
        cn.Execute(SqlUpsertConfig, new { k = clave, v = url });
    }

    public static async Task GuardarUrlAsync(string cs, string clave, string url)
    {
        await using var cn = new SqlConnection(cs);
        await cn.ExecuteAsync(SqlUpsertConfig, new { k = clave, v = url });
    }

    public static string LeerUrl(string cs, string clave)
    {
        using var cn = new SqlConnection(cs);
        // A missing key yields an empty string instead of null, so callers can use the result
        // directly.
        return cn.QueryFirstOrDefault<string>(
                   "SELECT Valor FROM ECP_Configuracion WHERE Clave=@k",
                   new { k = clave }) ?? "";
    }
}
