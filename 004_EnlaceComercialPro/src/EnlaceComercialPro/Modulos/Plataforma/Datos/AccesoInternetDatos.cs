/*
 * Appends one row per call to the internet access panel's security log table, using a fresh
 * connection built from the given connection string.
 */
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Bitácora de seguridad del panel de acceso a internet.
/// </summary>
public static class AccesoInternetDatos
{
    public static async Task BitacoraAsync(string connMaestra, string usuario, string accion,
        string detalle, string ip)
    {
        await using var cn = new SqlConnection(connMaestra);
        // Dapper opens the closed connection for this single insert, and the await using disposes
        // it when the method returns.
        await cn.ExecuteAsync(
            "INSERT INTO ECP_AccesoInternet_Bitacora (Usuario, Accion, Detalle, IP) " +
            "VALUES (@u, @a, @d, @ip)",
            new { u = usuario, a = accion, d = detalle, ip });
    }
}
