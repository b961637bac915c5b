/*
 * Inserts mailbox rows into BuzonesCorreo and clears their Activo flag by id; each call opens and
 * disposes its own connection.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Altas/bajas de buzones SMTP.
/// </summary>
public static class BuzonesCorreoDatos
{
    public static async Task AltaAsync(
        string conn, string email, string imap, string smtp, string passwordCifrada)
    {
        using var db = new SqlConnection(conn);
        // Usuario reuses the e-mail, the IMAP port is fixed at 993, SSL and Activo are set,
        // IdEmpresa is 1 and DistribucionMasiva is off.
        await db.ExecuteAsync("""
            INSERT INTO BuzonesCorreo (Email, Servidor, Usuario, Cifrada, PuertoIMAP, PuertoSMTP, DebeUsarSSL, Activo, FechaRegistro, IdEmpresa, DistribucionMasiva)
            VALUES (@Email, @Imap, @Email, @EncPass, 993, @Smtp, 1, 1, GETDATE(), 1, 0)
            """, new { Email = email, Imap = imap, Smtp = smtp, EncPass = passwordCifrada });
    }

    public static async Task DesactivarAsync(string conn, int id)
    {
        using var db = new SqlConnection(conn);
        // This is a soft delete, so the row stays; an unknown id updates nothing and raises no
        // error.
        await db.ExecuteAsync("UPDATE BuzonesCorreo SET Activo=0 WHERE IdBuzon=@Id", new { Id = id });
    }
}
