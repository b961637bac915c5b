using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Rota ConexionIBC en Persistent.json con DPAPI y backup obligatorio.
///
/// Workflow:
/// 1. Backup obligatorio de Persistent.json actual → backups/Persistent_yyyyMMdd_HHmmss.json
/// 2. Re-parsea Persistent.json via JsonNode (conserva otros campos sin tocarlos)
/// 3. Replaca ConnectionStrings.ConexionIBC con el nuevo cadena ECP_AppUser DPAPI-encrypted
/// 4. Escritura (UTF-8 sin BOM, indented)
/// 5. Round-trip test: re-parse + Decrypt() para confirmar que DPAPI funciona; si falla se restaura el backup
/// 6. Sincroniza tambien el appsettings.json del SDKBridge (best-effort)
/// </summary>
public class PersistentConfigRotator
{
    private readonly ILogger _logger;

    public PersistentConfigRotator(ILogger logger)
    {
        _logger = logger;
    }

    /// <summary>
    /// Resuelve path completo de Persistent.json.
    /// </summary>
    private static string GetConfigPath()
    {
        return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "EnlaceComercialPro_Data", "config", "appsettings.Persistent.json");
    }

    /// <summary>
    /// This creates the backups folder on first use.
    /// </summary>
    private static string GetBackupsDir()
    {
        var dir = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "EnlaceComercialPro_Data", "config", "backups");
        if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>
    /// Rota ConexionIBC en Persistent.json. El archivo solo se escribe al final, y antes se hace backup.
    /// </summary>
    /// <param name="newEcpAppConn">Nueva cadena de conexion ECP_AppUser (sin DPAPI; el rotator la encripta).</param>
    /// <param name="currentSaConnForBackup">Cadena SA original (sin DPAPI) preservada como backup de la actual.</param>
    public void RotateConexionIBC(string newEcpAppConn, string currentSaConnForBackup)
    {
        if (string.IsNullOrWhiteSpace(newEcpAppConn))
            throw new ArgumentException("newEcpAppConn vacio", nameof(newEcpAppConn));

        var configPath = GetConfigPath();
        if (!File.Exists(configPath))
            throw new FileNotFoundException("Persistent.json no existe", configPath);

        // Backup obligatorio antes de cualquier modificacion
        var backupName = $"Persistent_{DateTime.UtcNow:yyyyMMdd_HHmmss}.json";
        var backupPath = Path.Combine(GetBackupsDir(), backupName);
        // overwrite: false makes a second rotation within the same UTC second throw before
        // anything is changed.
        File.Copy(configPath, backupPath, overwrite: false);
        _logger.LogInformation("[ConfigRotator] Backup: {Backup}", backupPath);

        // Re-parse y replace via JsonNode (preserva otros campos)
        var root = JsonNode.Parse(File.ReadAllText(configPath, Encoding.UTF8))?.AsObject()
                   ?? new JsonObject();

        // Both values are encrypted before the file is written, so an encryption failure leaves
        // Persistent.json untouched.
        var encrypted = SecureConfigService.Encrypt(newEcpAppConn);
        var encryptedOriginal = SecureConfigService.Encrypt(currentSaConnForBackup);

        if (root["ConnectionStrings"] == null)
            root["ConnectionStrings"] = new JsonObject();
        root["ConnectionStrings"]!["ConexionIBC"] = encrypted;
        // The previous connection string is kept, encrypted, beside the new one.
        root["ConnectionStrings"]!["ConexionIBC_Backup"] = encryptedOriginal;

        // Tambien marcar timestamp para auditoria + path para purga 30d
        if (root["EcpSqlBootstrap"] == null) root["EcpSqlBootstrap"] = new JsonObject();
        root["EcpSqlBootstrap"]!["RotatedAt"] = DateTime.UtcNow.ToString("O");
        // Timestamps use the round-trip "O" format, and the purge date is 30 days after the
        // rotation.
        root["EcpSqlBootstrap"]!["RotationCanPurgeAfter"] = DateTime.UtcNow.AddDays(30).ToString("O");
        root["EcpSqlBootstrap"]!["BackupFile"] = Path.GetFileName(backupPath);

        // Escritura UTF-8 sin BOM via File.WriteAllText
        var output = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
        var utf8NoBom = new UTF8Encoding(false);
        // UTF8Encoding(false) writes no byte-order mark at the start of the file.
        File.WriteAllText(configPath, output, utf8NoBom);

        // Round-trip test: re-read + Decrypt para confirmar que DPAPI funciona en este path
        var verifyDoc = JsonNode.Parse(File.ReadAllText(configPath, Encoding.UTF8))?.AsObject()
                        ?? throw new InvalidOperationException("JSON corrupto post-escritura");
        var verifyEncrypted = verifyDoc["ConnectionStrings"]?["ConexionIBC"]?.GetValue<string>();
        // This compares what is on disk with the value just produced; any mismatch restores the
        // backup before throwing.
        if (string.IsNullOrEmpty(verifyEncrypted) || verifyEncrypted != encrypted)
        {
            File.Copy(backupPath, configPath, overwrite: true);
            throw new InvalidOperationException("Post-escritura: ConexionIBC no matchea. Backup restaurado.");
        }
        var decrypted = SecureConfigService.Decrypt(verifyEncrypted);
        // Decrypting must give back the plaintext exactly; otherwise the pre-rotation file is
        // restored.
        if (decrypted != newEcpAppConn)
        {
            File.Copy(backupPath, configPath, overwrite: true);
            throw new InvalidOperationException(
                "Post-escritura: DPAPI decrypt round-trip fallo. Backup restaurado.");
        }

        _logger.LogInformation(
            "[ConfigRotator] ConexionIBC rotada OK. BackupValidPasta: {Purge}",
            root["EcpSqlBootstrap"]?["RotationCanPurgeAfter"]);

        // Rotar tambien el appsettings.json del SDKBridge.
        // Best-effort: si falla, Persistent.json ya quedo rotado (no abortamos) y solo se loguea.
        try
        {
            // This runs only after Persistent.json has been verified; its failure is logged and
            // never undoes that rotation.
            RotateBridgeConfig(newEcpAppConn);
        }
        catch (Exception bridgeEx)
        {
            _logger.LogError(bridgeEx,
                "[ConfigRotator] Bridge sync fallo (no critical, Portal ya rotado): {Msg}", bridgeEx.Message);
        }
    }

    private void RotateBridgeConfig(string newEcpAppConn)
    {
        var candidates = new[]
        {
            @"C:\Program Files\EnlaceComercialPro\SDKBridge\appsettings.json",
            Path.Combine(AppContext.BaseDirectory, "SDKBridge", "appsettings.json"),
        };
        // Candidates are tried in order, so the fixed install path wins over the one under the
        // base directory; if neither exists, the bridge is left alone.
        string? bridgePath = candidates.FirstOrDefault(File.Exists);
        if (string.IsNullOrEmpty(bridgePath))
        {
            _logger.LogWarning(
                "[ConfigRotator] Bridge appsettings.json NO encontrado (candidatos: {Candidates}). Skipping Bridge sync.",
                string.Join(", ", candidates));
            return;
        }

        // ChangeExtension replaces '.json', so appsettings.json becomes
        // appsettings.bak_yyyyMMdd_HHmmss.json beside it.
        var bridgeBackup = Path.ChangeExtension(bridgePath, $".bak_{DateTime.UtcNow:yyyyMMdd_HHmmss}.json");
        File.Copy(bridgePath, bridgeBackup, overwrite: false);

        var bridgeRoot = JsonNode.Parse(File.ReadAllText(bridgePath, Encoding.UTF8))?.AsObject()
                         ?? new JsonObject();
        var bridgeEncrypted = SecureConfigService.Encrypt(newEcpAppConn);
        if (bridgeRoot["ConnectionStrings"] == null)
            bridgeRoot["ConnectionStrings"] = new JsonObject();
        bridgeRoot["ConnectionStrings"]!["ConexionIBC"] = bridgeEncrypted;
        // Both keys receive the same encrypted value.
        bridgeRoot["SQLConnectionString"] = bridgeEncrypted; // formato alterno que soporta el Bridge (segun su version)

        var bridgeOutput = bridgeRoot.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
        File.WriteAllText(bridgePath, bridgeOutput, new UTF8Encoding(false));
        _logger.LogInformation(
            "[ConfigRotator] Bridge appsettings.json rotado: {Path} (backup: {Backup})", bridgePath, bridgeBackup);
    }
}
