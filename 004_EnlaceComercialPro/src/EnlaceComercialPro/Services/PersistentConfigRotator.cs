/*
 * Rewrites the connection string in the appsettings.json beside the running app and, when one is
 * found, in an MCP settings file. It edits the JSON tree, so other keys survive. RotateConexionIBC
 * takes PersistentJsonLock first, so every later step runs while other writers of that file wait.
 * It then makes a time-stamped backup, writes the file, re-reads and checks the value, and
 * restores the backup if the check fails. Backups are encrypted afterward where the platform
 * allows, and a failure in the MCP step is only logged.
 */
using System.Data;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Rota la cadena de conexion guardada en el appsettings.json REAL en runtime
/// (BaseDirectory) y, si existe, en el archivo de configuracion MCP. Antes de cada
/// escritura deja un backup y despues verifica el valor escrito.
/// </summary>
public class PersistentConfigRotator
{
    private readonly ILogger _logger;

    public PersistentConfigRotator(ILogger logger) => _logger = logger;

    private static string AppSettingsPath() =>
        Path.Combine(AppContext.BaseDirectory, "appsettings.json");

    private static string CarpetaBackupsConfig()
    {
        // CreateDirectory does nothing when the folder exists, so every call gets a usable path.
        var dir = Path.Combine(AppContext.BaseDirectory, "Documentos_Empresa", "config-backups");
        Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>
    /// newEcpAppConn: cadena de conexion nueva; se normaliza antes de escribirla.
    /// </summary>
    public void RotateConexionIBC(string newEcpAppConn, string currentSaConnForBackup)
    {
        if (string.IsNullOrWhiteSpace(newEcpAppConn))
            throw new ArgumentException("newEcpAppConn vacia", nameof(newEcpAppConn));

        // Serializa la lectura-modificacion-escritura de appsettings.json con los
        // demas escritores de ese archivo.
        using var lockCycle = PersistentJsonLock.Adquirir(timeoutMs: 15000);

        var path = AppSettingsPath();
        if (!File.Exists(path))
            throw new FileNotFoundException($"appsettings.json no existe en {path}", path);

        var stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss");
        var bakConn = Path.Combine(CarpetaBackupsConfig(), $"appsettings.bak-{stamp}.json");
        // The stamp has one-second resolution and the copy refuses to overwrite, so a second
        // rotation within the same second throws IOException here, before the live file is
        // touched.
        File.Copy(path, bakConn, false);
        _logger.LogInformation("Backup ECPWA appsettings: {Path}", bakConn);

        // Edicion a nivel JSON (sin concatenar strings: la cadena de conexion contiene
        // comillas que romperian el archivo). Conserva las demas claves.
        var node = JsonNode.Parse(File.ReadAllText(path))?.AsObject()
                   ?? new JsonObject();
        // The normalized form is what gets stored; the round-trip check below expects
        // ToAdoNetMcpForm to turn it back into exactly the caller's string.
        var normalized = Schema.ConnectionStringBuilders.FromAdoNetMcpForm(newEcpAppConn);

        node["ConexionECP"] ??= new JsonObject();
        node["ConexionECP"]!["String"] = JsonValue.Create(normalized);
        // Drops any PreferredMode key under ConexionECP; other keys in that section are kept.
        node["ConexionECP"]!.AsObject().Remove("PreferredMode");

        node["HealthCheck"] ??= new JsonObject();
        // Both stamps are local time in round-trip "o" format, and the expiry is one day later: a
        // rotation at 14:00 expires at 14:00 the next day.
        node["HealthCheck"]!["DbRotatedAt"] = JsonValue.Create(DateTime.Now.ToString("o"));
        node["HealthCheck"]!["DbRotatedExpires"] = JsonValue.Create(DateTime.Now.AddDays(1).ToString("o"));
        node["HealthCheck"]!.AsObject().Remove("DbOverrideDb");

        var json = node.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
        // UTF8Encoding(false) writes the file without a byte order mark.
        File.WriteAllText(path, json, new UTF8Encoding(false));

        // Verificacion post-escritura: el archivo re-parseado debe contener el
        // connection String escrito (coincidencia exacta).
        var verify = JsonNode.Parse(File.ReadAllText(path))?.AsObject();
        if (verify == null)
            throw new InvalidOperationException("appsettings.json ilegible tras la escritura.");
        var written = verify["ConexionECP"]?["String"]?.GetValue<string>();
        // Two checks follow: the stored value must equal the normalized string, and converting it
        // back must give the original argument. Either failure copies the backup over the file and
        // throws while the lock is still held.
        if (string.IsNullOrEmpty(written) || written != normalized)
        {
            File.Copy(bakConn, path, true);
            throw new InvalidOperationException("Verificacion post-escritura del appsettings.json fallo. Restaurado de backup.");
        }
        if (Schema.ConnectionStringBuilders.ToAdoNetMcpForm(written) != newEcpAppConn)
        {
            File.Copy(bakConn, path, true);
            throw new InvalidOperationException("El connection String quedo distinto al origen tras la escritura. Restaurado de backup.");
        }

        _logger.LogInformation("ECPWA appsettings ConexionECP rotado. Expira={Expires}",
            node["HealthCheck"]?["DbRotatedExpires"]);

        try
        {
            // File.Encrypt depends on Windows file-system encryption and throws where that is
            // unavailable. Here the error only becomes a warning, so the backup can remain
            // unencrypted and the rotation still stands.
            File.Encrypt(bakConn);
            _logger.LogInformation("Backup cifrado: {Path}", bakConn);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo cifrar el backup {Path}", bakConn);
        }

        // Best-effort: la configuracion MCP no bloquea la rotacion de appsettings.json.
        try
        {
            // Passes the raw argument because RotarConfigMcp normalizes it itself.
            RotarConfigMcp(newEcpAppConn);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo rotar la configuracion MCP (no bloquea rotacion): {Error}", ex.Message);
        }
    }

    /// <summary>
    /// Updates only the first candidate file that exists, writing the normalized string both under
    /// ConexionECP:String and as a top-level ConnectionString. It keeps a time-stamped copy next to
    /// the file first. Unlike the main file, there is no read-back check, and with no candidate
    /// present it just logs and returns.
    /// </summary>
    private void RotarConfigMcp(string newEcpAppConn)
    {
        var candidatas = new[]
        {
            @"C:\ProgramData\EnlaceComercialPro\.ecw-mcp\appsettings.json",
            Path.Combine(AppContext.BaseDirectory, ".ecw-mcp", "appsettings.json"),
        };
        var target = candidatas.FirstOrDefault(File.Exists);
        if (string.IsNullOrEmpty(target))
        {
            _logger.LogWarning("Config MCP no encontrada en: {Rutas}", string.Join(", ", candidatas));
            return;
        }

        var stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss");
        var backup = target + $".bak-{stamp}.json";
        // Same one-second, no-overwrite copy as the main backup, so a clash throws before the
        // write and the caller logs it as a warning.
        File.Copy(target, backup, false);

        var node = JsonNode.Parse(File.ReadAllText(target))?.AsObject()
                   ?? new JsonObject();
        var normalized = Schema.ConnectionStringBuilders.FromAdoNetMcpForm(newEcpAppConn);

        node["ConexionECP"] ??= new JsonObject();
        node["ConexionECP"]!["String"] = JsonValue.Create(normalized);
        node["ConnectionString"] = JsonValue.Create(normalized);

        var json = node.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
        File.WriteAllText(target, json, new UTF8Encoding(false));
        _logger.LogInformation("Config MCP rotada: {Path}", target);

        try
        {
            File.Encrypt(backup);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo cifrar el backup {Path}", backup);
        }
    }

}
