/*
 * Runs a hosted loop that every 30 seconds reads backup settings from ECP_Configuracion and, when
 * backups are enabled and the local HH:mm equals the configured time, backs up each listed
 * database once per day. Each database is written to a .bak with T-SQL BACKUP DATABASE, zipped,
 * the raw file deleted, and older archives pruned to the retention count. ForceBackupAsync runs
 * the same cycle on demand, ignoring the enabled flag and time. The static IsBackingUp,
 * LastBackupStatus and LastBackupFailed properties are shared by both paths and expose progress to
 * other code. Successes and failures are written to ECP_LogAuditoria.
 */
using Microsoft.Data.SqlClient;
using Dapper;
using System.IO;
using System.IO.Compression;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Primitives;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Motor Autónomo de Respaldos Programáticos y Huellas SQL (Agente T-SQL Nativo)
/// </summary>
public class ScheduledBackupService : BackgroundService
{
    private readonly ILogger<ScheduledBackupService> _logger;
    private readonly IServiceProvider _serviceProvider;
    /// <summary>
    /// Static, so the scheduled instance and the static manual path read and write the same flag
    /// and status values.
    /// </summary>
    public static bool IsBackingUp { get; private set; } = false;
    public static string LastBackupStatus { get; private set; } = "En Espera: Ninguna acción reciente";
    public static bool LastBackupFailed { get; private set; } = false;

    // Último día en el que ya se activó y ejecutó el respaldo automático diario
    private DateTime _lastBackupDate = DateTime.MinValue;

    public ScheduledBackupService(ILogger<ScheduledBackupService> logger, IServiceProvider serviceProvider)
    {
        _logger = logger;
        _serviceProvider = serviceProvider;
        // Hands the root service provider to RespaldoAutomaticoBackgroundService's static
        // ProveedorRaiz when this service is constructed.
        EnlaceComercialPro.Modulos.Plataforma.Servicios.RespaldoAutomaticoBackgroundService.ProveedorRaiz = serviceProvider;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("Servicio de Respaldos Autónomos iniciado.");

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // Errors that escape a scan are logged and recorded in the status, and the loop
                // keeps going; only cancellation ends it.
                await CheckAndRunBackupAsync();
            }
            catch (OperationCanceledException)
            {
                break;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en el ciclo del motor de respaldos automáticos. Continuando.");
                LastBackupStatus = $"Fallo del Motor: {ex.Message}";
                LastBackupFailed = true;
            }

            // Espera entre escaneos de 30 segundos para control fino
            try
            {
                // A 30-second step means each one-minute HH:mm window is normally scanned about
                // twice, and _lastBackupDate stops the second scan from repeating the backup.
                await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
            }
            catch (OperationCanceledException)
            {
                break;
            }
        }

        _logger.LogInformation("Servicio de Respaldos Autónomos detenido.");
    }

    private async Task CheckAndRunBackupAsync()
    {
        using var scope = _serviceProvider.CreateScope();
        var config = scope.ServiceProvider.GetRequiredService<IConfiguration>();
        // An empty or missing connection string makes the scan return silently, with no status
        // change.
        string connString = SecureConfigService.Decrypt(config.GetConnectionString("ConexionZALSAZO") ?? "");

        if (string.IsNullOrEmpty(connString))
        {
            return;
        }

        string backupEnabled = "0";
        string backupTime = "";
        string backupPath = "";
        string backupDbsJson = "[]";
        // Defaults used when a key is absent from ECP_Configuracion.
        int retention = 4;

        await using var db = new SqlConnection(connString);

        try
        {
            await db.OpenAsync();

            var configMap = await db.QueryAsync("SELECT Clave, Valor FROM ECP_Configuracion WHERE Clave IN ('BACKUP_ENABLED', 'BACKUP_TIME', 'BACKUP_PATH', 'BACKUP_RETENTION', 'BACKUP_DBS')");
            foreach (var row in configMap)
            {
                if (row.Clave == "BACKUP_ENABLED") backupEnabled = row.Valor;
                else if (row.Clave == "BACKUP_TIME") backupTime = row.Valor;
                else if (row.Clave == "BACKUP_PATH") backupPath = row.Valor;
                else if (row.Clave == "BACKUP_RETENTION") int.TryParse(row.Valor, out retention);
                else if (row.Clave == "BACKUP_DBS") backupDbsJson = row.Valor ?? "[]";
            }

            if (retention < 2) retention = 4;

            string currentDb = await db.QueryFirstOrDefaultAsync<string>("SELECT DB_NAME()") ?? "UnknownDB";

            // All three settings must be present. backupTime must match the "HH:mm" format
            // exactly, so "7:05" never matches and "07:05" does.
            if (backupEnabled == "1" && !string.IsNullOrEmpty(backupTime) && !string.IsNullOrEmpty(backupPath))
            {
                string currentTime = DateTime.Now.ToString("HH:mm");
                if (currentTime == backupTime)
                {
                    // Limits the automatic run to one per calendar day. _lastBackupDate is set
                    // only after the cycle returns, so a failed cycle can be retried on the next
                    // scan within the same minute.
                    if (_lastBackupDate.Date != DateTime.Now.Date)
                    {
                        await RunBackupCycleAsync(db, backupPath, currentDb, backupDbsJson, retention, "Auto");
                        _lastBackupDate = DateTime.Now;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Fallo durante la ejecución del proceso de respaldo autónomo.");
            LastBackupStatus = $"Fallo del Motor: {ex.Message}";
            LastBackupFailed = true;

            // The audit insert is attempted only while the connection is still open, and its own
            // errors are swallowed so the original failure stays the recorded status.
            try
            {
                if (db.State == System.Data.ConnectionState.Open)
                {
                    await db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES ('SYSTEM_ROBOT', 'ERROR_RESPALDO_AUTOMATICO', @Msg)", new { Msg = "Fallo: " + ex.Message });
                }
            }
            catch { }
        }
    }

    /// <summary>
    /// Dispara un respaldo manual inmediato fuera del horario programado.
    /// </summary>
    public static async Task ForceBackupAsync(IServiceProvider serviceProvider)
    {
        // Returns without doing anything while a cycle is flagged as running.
        if (IsBackingUp) return;

        using var scope = serviceProvider.CreateScope();
        var config = scope.ServiceProvider.GetRequiredService<IConfiguration>();
        string connString = SecureConfigService.Decrypt(config.GetConnectionString("ConexionZALSAZO") ?? "");

        if (string.IsNullOrEmpty(connString)) return;

        string backupPath = "";
        string backupDbsJson = "[]";
        int retention = 4;

        await using var db = new SqlConnection(connString);

        try
        {
            await db.OpenAsync();

            var configMap = await db.QueryAsync("SELECT Clave, Valor FROM ECP_Configuracion WHERE Clave IN ('BACKUP_PATH', 'BACKUP_RETENTION', 'BACKUP_DBS')");
            foreach (var row in configMap)
            {
                if (row.Clave == "BACKUP_PATH") backupPath = row.Valor;
                else if (row.Clave == "BACKUP_RETENTION") int.TryParse(row.Valor, out retention);
                else if (row.Clave == "BACKUP_DBS") backupDbsJson = row.Valor ?? "[]";
            }

            if (string.IsNullOrEmpty(backupPath))
            {
                // The manual path falls back to this folder when BACKUP_PATH is not configured,
                // whereas the automatic path skips the backup in that case.
                backupPath = @"C:\Compac\Respaldos";
            }

            if (retention < 2) retention = 4;

            string currentDb = await db.QueryFirstOrDefaultAsync<string>("SELECT DB_NAME()") ?? "UnknownDB";

            // Tagging the run "Manual" gives file names of the form
            // Db_ManualBackup_yyyyMMdd_HHmmss and the audit action RESPALDO_MANUAL_EXITOSO.
            await RunBackupCycleAsync(db, backupPath, currentDb, backupDbsJson, retention, "Manual");
        }
        catch (Exception ex)
        {
            LastBackupStatus = $"Fallo Manual: {ex.Message}";
            LastBackupFailed = true;

            try
            {
                if (db.State == System.Data.ConnectionState.Open)
                {
                    await db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES ('SYSTEM_ROBOT', 'ERROR_RESPALDO_MANUAL', @Msg)", new { Msg = "Fallo Crítico: " + ex.Message });
                }
            }
            catch { }
        }
    }

    private static async Task RunBackupCycleAsync(SqlConnection db, string backupPath, string currentDb, string backupDbsJson, int retention, string type)
    {
        try
        {
            IsBackingUp = true;

            if (!Directory.Exists(backupPath))
            {
                Directory.CreateDirectory(backupPath);
            }

            // Defaults to the connected database. A BACKUP_DBS value such as ["Ventas","Nomina"]
            // backs up both databases, while invalid JSON, null or an empty list falls back to the
            // connected one.
            var dbsToBackup = new List<string> { currentDb };
            if (!string.IsNullOrWhiteSpace(backupDbsJson) && backupDbsJson != "[]")
            {
                try
                {
                    dbsToBackup = System.Text.Json.JsonSerializer.Deserialize<List<string>>(backupDbsJson);
                }
                catch { }

                if (dbsToBackup == null || dbsToBackup.Count == 0)
                {
                    dbsToBackup = new List<string> { currentDb };
                }
            }

            foreach (var dbToBackup in dbsToBackup)
            {
                // The timestamp is taken per database at one-second resolution, so each database
                // gets its own file pair.
                string timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss");
                string rawFileName = $"{dbToBackup}_{type}Backup_{timestamp}.bak";
                string zipFileName = $"{dbToBackup}_{type}Backup_{timestamp}.zip";

                string rawFullPath = Path.Combine(backupPath, rawFileName);
                string zipFullPath = Path.Combine(backupPath, zipFileName);

                // Doubling "]" keeps the name valid inside the bracketed identifier, and doubling
                // "'" keeps it valid inside the NAME literal. The disk path goes in as a
                // parameter.
                string safeDbName = (dbToBackup ?? "").Replace("]", "]]");
                string safeSetName = (dbToBackup ?? "").Replace("'", "''");
                string backupQuery = $"BACKUP DATABASE [{safeDbName}] TO DISK = @FullPath WITH FORMAT, MEDIANAME = 'EnlaceComercialPro_Backup', NAME = '{type} Backup of {safeSetName}';";

                // Allows up to 3600 seconds for large databases. SQL Server writes the file on its
                // own side, so backupPath must also be reachable from this process for the checks
                // below.
                await db.ExecuteAsync(backupQuery, new { FullPath = rawFullPath }, commandTimeout: 3600);

                // Polls up to 10 times at 2-second intervals, about 20 seconds in total, for the
                // .bak to become visible.
                int retries = 10;
                while (!File.Exists(rawFullPath) && retries > 0)
                {
                    await Task.Delay(2000);
                    retries--;
                }

                if (File.Exists(rawFullPath))
                {
                    LastBackupStatus = "Comprimiendo " + dbToBackup + "...";

                    using (var archive = ZipFile.Open(zipFullPath, ZipArchiveMode.Create))
                    {
                        // The archive holds a single entry named after the .bak file.
                        archive.CreateEntryFromFile(rawFullPath, rawFileName, CompressionLevel.Optimal);
                    }

                    try
                    {
                        // If this delete fails, the .bak stays on disk and counts toward retention
                        // alongside the zips.
                        File.Delete(rawFullPath);
                    }
                    catch { }

                    // Integer division truncates, so a 1.9 MB archive is reported as 1 MB and
                    // anything under 1 MB as 0 MB.
                    long zipSizeMb = new FileInfo(zipFullPath).Length / 1024 / 1024;
                    LastBackupStatus = $"Válido: Último respaldo {dbToBackup} ({zipSizeMb} MB comprimido)";
                    LastBackupFailed = false;

                    await db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES ('SYSTEM_ROBOT', @Accion, @Msg)",
                        new { Accion = $"RESPALDO_{type.ToUpper()}_EXITOSO", Msg = $"Respaldo generado y comprimido a ZIP en {zipFullPath} ({zipSizeMb} MB)" });
                }
                else
                {
                    // Throwing here skips the remaining databases. The finally block still clears
                    // IsBackingUp, and the caller's catch records the failure.
                    throw new Exception($"El volcado finalizó en SQL, pero no se halló '{rawFileName}' en el servidor.");
                }

                // Pruning runs after each database, so the new archive is already counted among
                // the files kept.
                CleanOldBackups(backupPath, dbToBackup, retention);
            }
        }
        finally
        {
            IsBackingUp = false;
        }
    }

    private static void CleanOldBackups(string backupPath, string targetDb, int itemsToKeep)
    {
        try
        {
            var dirInfo = new DirectoryInfo(backupPath);
            if (!dirInfo.Exists) return;

            // Auto and Manual archives of one database are counted together, newest first by write
            // time. The StartsWith filter leaves out other databases whose names share a prefix
            // with this one.
            var files = dirInfo.GetFiles(targetDb + "_*Backup_*.*")
                               .Where(f => f.Extension == ".zip" || f.Extension == ".bak")
                               .Where(f => f.Name.StartsWith(targetDb + "_AutoBackup_", StringComparison.OrdinalIgnoreCase)
                                        || f.Name.StartsWith(targetDb + "_ManualBackup_", StringComparison.OrdinalIgnoreCase))
                               .OrderByDescending(f => f.LastWriteTime)
                               .ToArray();

            if (files.Length > itemsToKeep)
            {
                // For example, with itemsToKeep 4 and six matching files, the two oldest are
                // deleted.
                var toDelete = files.Skip(itemsToKeep).ToArray();
                foreach (var file in toDelete)
                {
                    try
                    {
                        file.Delete();
                    }
                    catch { }
                }
            }
        }
        catch { }
    }
}
