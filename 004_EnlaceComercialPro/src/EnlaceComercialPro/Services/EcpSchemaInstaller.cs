/*
 * Brings a SQL Server database up to the SQL scripts embedded in this assembly and reports the
 * outcome along with collected log lines. TryInstall runs the SchemaCompatibility column check and
 * a table-count query on its own connection, returns failure if either throws, and then calls
 * TryInstallCore. That method creates the database through master when it is missing. It lets
 * SchemaCompatibility schedule table drops around a DbUp upgrade when configuration is available,
 * and runs the pending scripts in one transaction.
 */
using Dapper;
using DbUp;
using EnlaceSuite.Shared.Schema;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using SC = EnlaceComercialPro.Services.SchemaCompatibility;

namespace EnlaceComercialPro.Services;

public static class EcpSchemaInstaller
{
    /// <summary>
    /// When Ok is false, the result carries the message and, if one was caught, the exception;
    /// ScriptsApplied is non-zero only on success.
    /// </summary>
    public sealed record InstallResult(
        bool Ok,
        int ScriptsApplied,
        string? ErrorMessage,
        Exception? Exception,
        IReadOnlyList<string> Logs);

    public static InstallResult TryInstall(string connString)
    {
        SqlConnection? masterConn = null;
        try
        {
            SC.EnsureSchemaColumnsForProductionBinaries(connString);

            masterConn = new SqlConnection(connString);
            masterConn.Open();
            // Any exception here, such as an unreachable server, becomes a failed result in the
            // catch below.
            var scriptTableCount = masterConn.ExecuteScalar<int>(
                "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE '%SchemaVersion%'",
                commandTimeout: 15);
            if (scriptTableCount < 0)
            {
                masterConn.Dispose();
                return new InstallResult(false, 0, "DbVersion check failed", null,
                    new[] { $"Tables matched: {scriptTableCount}" });
            }
        }
        catch (Exception ex)
        {
            masterConn?.Dispose();
            return new InstallResult(false, 0, ex.Message, ex,
                new[] { $"Failed to verify database state: {ex.Message}" });
        }

        try
        {
            return TryInstallCore(connString);
        }
        finally
        {
            // Errors from this probe are swallowed so they cannot replace TryInstallCore's result
            // or exception.
            try { masterConn.Execute("SELECT 1"); } catch { }
            masterConn.Dispose();
        }
    }

    private static InstallResult TryInstallCore(string connString)
    {
        var logs = new List<string>();
        try
        {
            SC.EnsureSchemaColumnsForProductionBinaries(connString);
            EnsureDatabaseExists(connString, logs);

            // Only resources ending in .sql and not starting with Setup. are run, so
            // Setup.Seed.sql is skipped. WithTransaction wraps the whole run in one transaction.
            var upgrader = DeployChanges.To
                .SqlDatabase(connString)
                .WithScriptsEmbeddedInAssembly(
                    typeof(EcpSchemaInstaller).Assembly,
                    name => name.EndsWith(".sql", StringComparison.Ordinal)
                            && !name.StartsWith("Setup.", StringComparison.Ordinal))
                .WithTransaction()
                .LogToAutodetectedLog()
                .Build();

            var config = Program.GetConfiguration();
            if (config is not null)
            {
                try
                {
                    // Drops are scheduled before the upgrade only when scripts are pending and
                    // SchemaCompatibility judges them destructive. Failures here are only logged,
                    // so the upgrade still runs.
                    var pendingNames = upgrader.GetScriptsToExecute()
                        .Select(x => x.Name)
                        .ToList();
                    if (pendingNames.Count > 0 && SC.previewIndicatesDestructiveDrop(pendingNames))
                    {
                        var dropped = SC.scheduleDrops(connString, config, forceNow: null);
                        if (dropped > 0)
                        {
                            logs.Add($"Scheduled drop of {dropped} legacy Role*/MailQueue/MailLog table(s) before upgrade");
                        }
                    }
                }
                catch (Exception pre)
                {
                    logs.Add($"WARN pre-upgrade scheduler failed: {pre.Message}");
                }
            }

            var result = upgrader.PerformUpgrade();

            if (result.Successful)
            {
                logs.Add("Database upgrade succeeded");
                foreach (var script in result.Scripts)
                {
                    logs.Add($"  Script: {script.Name}");
                }

                // Drops are scheduled again after a successful upgrade; a count is logged only
                // when it is positive.
                var runConfigDrop = Program.GetConfiguration();
                if (runConfigDrop is not null)
                {
                    var dropped = SC.scheduleDrops(connString, runConfigDrop, forceNow: null);
                    if (dropped > 0)
                    {
                        logs.Add($"Scheduled drop of {dropped} Role*/MailQueue/MailLog table(s) for the next startup");
                    }
                }

                return new InstallResult(true, result.Scripts?.Count() ?? 0, null, null, logs);
            }

            // Drops are scheduled on failure as well, but their count is not logged.
            var config2 = Program.GetConfiguration();
            if (config2 is not null)
            {
                SC.scheduleDrops(connString, config2, forceNow: null);
            }

            var error = result.Error?.Message ?? "Unknown DbUp error";
            logs.Add($"Database upgrade FAILED: {error}");
            return new InstallResult(false, 0, error, result.Error, logs);
        }
        catch (Exception ex)
        {
            // Catches failures from the compatibility check, the builder, the unguarded drop calls
            // and PerformUpgrade.
            logs.Add($"Install exception: {ex.Message}");
            return new InstallResult(false, 0, ex.Message, ex, logs);
        }
    }

    /// <summary>
    /// Keeps only a copy of the logs, so the caller can tell success from failure only through the
    /// log text.
    /// </summary>
    public static List<string> Install(string connString) => new(TryInstall(connString).Logs);

    private static void EnsureDatabaseExists(string connString, List<string> logs)
    {
        try
        {
            var sb = new SqlConnectionStringBuilder(connString);
            var dbName = sb.InitialCatalog;
            if (string.IsNullOrWhiteSpace(dbName)) return;

            // The existence check and CREATE run against master because the target database may
            // not exist yet.
            sb.InitialCatalog = "master";
            using var masterConn = new SqlConnection(sb.ConnectionString);
            masterConn.Open();

            bool mustCreate;
            using (var check = masterConn.CreateCommand())
            {
                check.CommandText =
                    "SELECT CASE WHEN EXISTS(SELECT 1 FROM sys.databases WHERE name = @n) THEN 1 ELSE 0 END";
                check.Parameters.AddWithValue("@n", dbName);
                var raw = check.ExecuteScalar();
                // Only an int 0 triggers creation; a null or non-int result leaves mustCreate
                // false.
                mustCreate = raw is int i && i == 0;
            }

            if (mustCreate)
            {
                using var create = masterConn.CreateCommand();
                // Closing brackets are doubled for bracket quoting, so a name a]b becomes [a]]b].
                create.CommandText = $"CREATE DATABASE [{dbName.Replace("]", "]]")}]";
                create.ExecuteNonQuery();
                logs.Add($"Created missing database [{dbName}]");
            }
        }
        catch (Exception ex)
        {
            // Errors are logged as warnings and not rethrown, so TryInstallCore goes on to the
            // upgrade.
            logs.Add($"WARN ensure-database failed: {ex.Message}");
        }
    }
}
