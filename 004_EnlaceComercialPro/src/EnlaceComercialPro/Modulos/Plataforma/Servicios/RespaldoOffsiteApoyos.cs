/*
 * Written from RespaldoOffsiteServicio: the helpers it names, joined to the code that does each
 * step in the build (CifradoSecretos for the stored secrets, GoogleDriveHelper for the Drive test).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class ConexionEncriptada
{
    internal static string Encriptar(string texto) => CifradoSecretos.Cifrar(texto);

    internal static string Desencriptar(string cifrado) => CifradoSecretos.Descifrar(cifrado);
}

internal static class Convierte
{
    internal static bool EsVacio(string? valor) => string.IsNullOrWhiteSpace(valor);
}

internal static class OffsiteDrive
{
    /// <summary>Checks the Drive credentials and answers the id of the target folder.</summary>
    internal static async Task<string?> ProbarAsync(string clientId, string clientSecret, string refreshToken, string carpeta)
        => await GoogleDriveHelper.TestConnectionAsync(clientId, clientSecret, refreshToken, carpeta);
}

/// <summary>
/// Settings as key/value rows. The callers name the tables config_respaldo and configuracion and a
/// scope "0x01", which no SQL of the source uses; the source's own SQL keeps the backup settings as
/// Clave/Valor rows of ECP_Configuracion (ScheduledBackupService, AccesoRemotoDatos), so the rows
/// are read and written there, under their keys.
/// </summary>
internal static class ConfigClaveValor
{
    internal static async Task<string?> GetAsync(this SqlConnection c, string tabla, string ambito, string clave, string? porDefecto = null)
        => await c.QueryFirstOrDefaultAsync<string?>(
               "SELECT Valor FROM ECP_Configuracion WHERE Clave=@clave", new { clave }) ?? porDefecto;

    internal static Task SetConfigAsync(this SqlConnection c, string tabla, string ambito, string clave, string valor)
        => c.ExecuteAsync(
               @"IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave=@clave)
                   UPDATE ECP_Configuracion SET Valor=@valor WHERE Clave=@clave
                 ELSE INSERT INTO ECP_Configuracion (Clave, Valor) VALUES (@clave, @valor)",
               new { clave, valor });
}

internal static partial class Sql
{
    /// <summary>Audit entry, in the audit table the backups already write (ECP_LogAuditoria).</summary>
    internal static Task BitacoraAsync(SqlConnection c, string usuario, string accion, string detalle)
        => c.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@usuario, @accion, @detalle)",
               new { usuario, accion, detalle });
}

/// <summary>Written from BackupOffsiteController: the site's public base URL (PublicUrlHelper's rules).</summary>
internal static class UrlPublica
{
    internal static string Base(HttpRequest req, IConfiguration cfg) => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(req, cfg);
}

/// <summary>Written from BackupOffsiteController: an exception's message with those of its inner exceptions.</summary>
internal static class DiagEx
{
    internal static string ResumenCompleto(Exception ex)
    {
        var partes = new List<string>();
        for (var e = ex; e != null; e = e.InnerException) partes.Add(e.Message);
        return string.Join(" → ", partes);
    }
}
