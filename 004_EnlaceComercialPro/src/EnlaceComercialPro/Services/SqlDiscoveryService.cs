/*
 * Lists the SQL Server instances on the local machine by merging two sources: the registry list of
 * instance names and the Windows services named MSSQLSERVER or MSSQL$<name>. Entries are keyed
 * case-insensitively by instance name and then sorted for display. The other two methods take a
 * chosen instance name and SQL login credentials, and each opens its own unpooled connection with
 * the same settings. One reports whether opening succeeded, with the error number and elapsed
 * time; the other lists the online user databases.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Win32;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Descubre las instancias SQL Server instaladas en el equipo para que el admin
/// las pueda seleccionar desde la UI en lugar de adivinar el nombre.
/// </summary>
public class SqlDiscoveryService
{
    private readonly ILogger<SqlDiscoveryService> _log;

    public SqlDiscoveryService(ILogger<SqlDiscoveryService> logger) => _log = logger;

    /// <summary>
    /// Detecta instancias SQL Server instaladas en el equipo local. Primero lee el
    /// registro (que es donde los instaladores registran su entrada) y luego
    /// enriquece con el estado del servicio (Running/Stopped), que indica si el
    /// motor está arrancado.
    /// </summary>
    public async Task<IReadOnlyList<SqlInstance>> DetectInstancesAsync(bool includeRemote = false)
    {
        // Case-insensitive keys let a registry name and the name cut from its service match
        // whatever their casing. The registry pass must run first so the service pass can update
        // those entries instead of adding new ones.
        var found = new Dictionary<string, SqlInstance>(StringComparer.OrdinalIgnoreCase);

        // 1) Registro: fuente de verdad sobre qué instancias existen físicamente.
        try
        {
            // If the key is missing, k is null and this pass adds nothing. Any exception here is
            // logged at debug level and discovery continues with the services.
            using var k = Registry.LocalMachine.OpenSubKey(
                @"SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL");
            if (k != null)
            {
                var hostPrefix = Environment.MachineName;
                foreach (var instanceName in k.GetValueNames())
                {
                    // The data stored under each value name is kept as text in EngineVersion, or
                    // null if it has none.
                    var version = k.GetValue(instanceName)?.ToString();
                    var isDefault = instanceName.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase);
                    // On machine PC01, the instance SQLEXPRESS becomes "PC01\SQLEXPRESS" with
                    // service "MSSQL$SQLEXPRESS". MSSQLSERVER becomes just "PC01" with service
                    // "MSSQLSERVER".
                    var fullName = isDefault ? hostPrefix : $"{hostPrefix}\\{instanceName}";
                    var serviceName = isDefault ? "MSSQLSERVER" : $"MSSQL${instanceName}";
                    // Status stays "unknown" unless the service pass finds a matching service.
                    found[instanceName] = new SqlInstance(
                        InstanceName: instanceName,
                        FullName: fullName,
                        EngineVersion: version,
                        ServiceName: serviceName,
                        Status: "unknown",
                        IsDefault: isDefault,
                        Source: "registry");
                }
            }
        }
        catch (Exception ex) { _log.LogDebug(ex, "Registry read failed for SQL Server instances"); }

        // 2) Servicios Windows: nos dan el estado Running/Stopped.
        try
        {
            foreach (var svc in ServiceController.GetServices())
            {
                string? instanceName = null;
                bool isDefault = false;
                // Only the engine services match. Their instance name is the service name minus
                // the prefix, so "MSSQL$SQLEXPRESS" gives "SQLEXPRESS".
                if (svc.ServiceName.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase))
                { instanceName = "MSSQLSERVER"; isDefault = true; }
                else if (svc.ServiceName.StartsWith("MSSQL$", StringComparison.OrdinalIgnoreCase))
                { instanceName = svc.ServiceName.Substring("MSSQL$".Length); }
                else
                {
                    // Browser, Agent, VSS, etc. no son instancias consultables.
                    continue;
                }

                var hostPrefix = Environment.MachineName;
                var fullName = isDefault ? hostPrefix : $"{hostPrefix}\\{instanceName}";

                // The with expression copies the registry entry, changing only Status (the enum
                // name, such as "Running" or "Stopped") and Source. FullName, version and service
                // name are kept.
                if (found.TryGetValue(instanceName, out var existing))
                {
                    // Actualiza estado.
                    found[instanceName] = existing with { Status = svc.Status.ToString(), Source = "registry+service" };
                }
                else
                {
                    // Instancia declarada como servicio pero no registrada (caso raro
                    // de instalación incompleta) — la incluimos igual para que el
                    // admin pueda intentar conectarse.
                    found[instanceName] = new SqlInstance(
                        InstanceName: instanceName,
                        FullName: fullName,
                        EngineVersion: null,
                        ServiceName: svc.ServiceName,
                        Status: svc.Status.ToString(),
                        IsDefault: isDefault,
                        Source: "service");
                }
            }
        }
        catch (Exception ex) { _log.LogDebug(ex, "Service enumeration failed for SQL Server instances"); }

        // Entries whose status is exactly "Running" come first, then the default instance, then
        // the rest by name. For example, a running SQLEXPRESS sorts ahead of a stopped
        // MSSQLSERVER.
        var sorted = found.Values
            .OrderByDescending(i => i.Status == "Running")   // primero las que están arrancadas
            .ThenByDescending(i => i.IsDefault ? 1 : 0)       // después la default
            .ThenBy(i => i.InstanceName, StringComparer.OrdinalIgnoreCase)
            .ToList();

        _log.LogInformation("Detected {Count} SQL Server instances locally: {Names}",
            sorted.Count, string.Join(", ", sorted.Select(r => $"{r.FullName}({r.Status})")));

        // All the work above is synchronous; Task.FromResult only wraps the finished list in a
        // task.
        return await Task.FromResult(sorted);
    }

    /// <summary>Intenta abrir una conexión y devuelve código de error detallado.</summary>
    public async Task<SqlTestResult> TestConnectionAsync(string instance, string user, string password)
    {
        // Timing starts before the connection string is built, so ElapsedMs also covers a failed
        // attempt, which can take up to the 4-second connect timeout.
        var sw = Stopwatch.StartNew();
        try
        {
            // Encrypt together with TrustServerCertificate encrypts the link without validating
            // the server certificate chain. With pooling off, every test opens a new physical
            // connection and does not reuse an earlier one.
            var cs = new SqlConnectionStringBuilder
            {
                DataSource = instance,
                InitialCatalog = "master",
                UserID = user,
                Password = password,
                TrustServerCertificate = true,
                Encrypt = true,
                ConnectTimeout = 4,
                Pooling = false,
            }.ConnectionString;

            await using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            sw.Stop();
            return new SqlTestResult(Ok: true, SqlErrorNumber: 0, ErrorMessage: null, ElapsedMs: sw.ElapsedMilliseconds);
        }
        catch (SqlException ex)
        {
            // A SqlException carries the server's error number, so callers can tell failure causes
            // apart. The password is never written to the log.
            sw.Stop();
            _log.LogDebug("Connection test on {Instance} as {User} failed: {Code}",
                instance, user, ex.Number);
            return new SqlTestResult(Ok: false, SqlErrorNumber: ex.Number, ErrorMessage: ex.Message, ElapsedMs: sw.ElapsedMilliseconds);
        }
        catch (Exception ex)
        {
            sw.Stop();
            _log.LogDebug(ex, "Connection test on {Instance} failed", instance);
            // Any other exception has no SQL error number, so it is reported with -1.
            return new SqlTestResult(Ok: false, SqlErrorNumber: -1, ErrorMessage: ex.Message, ElapsedMs: sw.ElapsedMilliseconds);
        }
    }

    /// <summary>Lista los catálogos disponibles una vez conectado.</summary>
    public async Task<IReadOnlyList<string>> ListDatabasesAsync(string instance, string user, string password)
    {
        // A failure of any kind returns an empty list, so callers cannot tell "no user databases"
        // from "could not connect".
        try
        {
            var cs = new SqlConnectionStringBuilder
            {
                DataSource = instance,
                InitialCatalog = "master",
                UserID = user,
                Password = password,
                TrustServerCertificate = true,
                Encrypt = true,
                ConnectTimeout = 4,
                Pooling = false,
            }.ConnectionString;

            await using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            await using var cmd = cn.CreateCommand();
            // In sys.databases, state 0 means ONLINE. The four system databases are left out.
            cmd.CommandText = "SELECT name FROM sys.databases WHERE state = 0 AND name NOT IN ('master','model','msdb','tempdb') ORDER BY name";
            await using var reader = await cmd.ExecuteReaderAsync();
            var list = new List<string>();
            while (await reader.ReadAsync()) list.Add(reader.GetString(0));
            return list;
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "ListDatabasesAsync failed for {Instance}", instance);
            return Array.Empty<string>();
        }
    }

    /// <summary>
    /// Source records which pass found the instance: "registry", "service", or "registry+service".
    /// </summary>
    public sealed record SqlInstance(
        string InstanceName,
        string FullName,
        string? EngineVersion,
        string? ServiceName,
        string Status,
        bool IsDefault,
        string Source);

    /// <summary>
    /// Ok true always comes with SqlErrorNumber 0 and a null message. A failure holds either the
    /// server error number or -1 for a non-SQL exception.
    /// </summary>
    public sealed record SqlTestResult(
        bool Ok,
        int SqlErrorNumber,
        string? ErrorMessage,
        long ElapsedMs);
}
