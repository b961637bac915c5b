using System.Diagnostics;
using System.Management;
using System.Net.NetworkInformation;
using System.Security.Principal;
using System.ServiceProcess;
using Microsoft.Extensions.Logging;
using Microsoft.Win32;

namespace EnlaceComercialPro.Services;

/// <summary>
/// WI-CLAUDE-BRIDGE-4: orchestrator para crear/actualizar/eliminar Windows
/// Services de tipo claude-bridge para clientes nuevos.
///
/// REQUIERE: el calling proceso tiene que estar corriendo elevado (LocalSystem
/// o Administrator). Cuando se llama ssc.exe directamente desde Admin UI
/// despliega (Kestrel del PRO.Web unico componente corriendo como Elevated).
///
/// NOTA DE RESILIENCIA: tras `sc delete` el SCM puede dejar el service
/// "marked for deletion" (1072); esperamos la purga del SCM con polling
/// (max 15s) antes de fallar.
/// </summary>
public class BridgeServiceManager
{
    private readonly ILogger<BridgeServiceManager> _logger;
    private const int PURGE_MAX_RETRIES = 30;
    private const int PURGE_POLL_MS = 500;
    private const int SC_ERROR_DOES_NOT_EXIST = 1060;
    private const int SC_ERROR_MARKED_FOR_DELETION = 1072;

    public BridgeServiceManager(ILogger<BridgeServiceManager> logger)
    {
        _logger = logger;
    }

    public bool IsRunningElevated()
    {
        try
        {
            var id = WindowsIdentity.GetCurrent();
            // Either membership in the local Administrators role or running as SYSTEM counts. Any
            // exception counts as not elevated.
            return new WindowsPrincipal(id).IsInRole(WindowsBuiltInRole.Administrator)
                || string.Equals(id.Name, @"NT AUTHORITY\SYSTEM", StringComparison.OrdinalIgnoreCase);
        }
        catch { return false; }
    }

    public bool IsPortAvailable(int port)
    {
        try
        {
            // Only active TCP listeners count. A port held in any other way is reported as free.
            return !IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(ep => ep.Port == port);
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "[BridgeSvcMgr] IsPortAvailable check failed for {Port}", port);
            // Reporting the port as in use on failure makes SuggestNextPort skip it rather than
            // hand out a port that may be taken.
            return false; // conservatively consider in use if we cant read state
        }
    }

    public bool IsServiceNameAvailable(string serviceName)
    {
        try
        {
            var services = ServiceController.GetServices();
            // Names compare case-insensitively. An enumeration failure reports the name as taken,
            // so CreateAsync refuses it.
            return services.FirstOrDefault(s => string.Equals(s.ServiceName, serviceName, StringComparison.OrdinalIgnoreCase)) == null;
        }
        catch { return false; }
    }

    /// <summary>
    /// Busca el primer puerto libre en un rango para nueva instancia.
    /// Convencion Enlace: claude-bridge clientes usan 5002-5099.
    /// </summary>
    public int SuggestNextPort(int startFrom = 5002, int endAt = 5099, IEnumerable<int>? excludePorts = null)
    {
        var exclude = new HashSet<int>(excludePorts ?? Enumerable.Empty<int>());
        // The range is inclusive at both ends. With the defaults, 5002..5099 gives 98 candidates.
        // Excluded ports are skipped without probing.
        for (int p = startFrom; p <= endAt; p++)
        {
            if (exclude.Contains(p)) continue;
            if (IsPortAvailable(p)) return p;
        }
        // The method is reached only when every port in the range is excluded or listening,
        // including when startFrom > endAt.
        throw new InvalidOperationException($"No hay puertos libres en rango {startFrom}-{endAt} (todos en uso o ya asignados al pool).");
    }

    /// <summary>
    /// Crea un Windows Service corriendo claude-bridge-service.exe para un
    /// cliente nuevo. Configura env vars (CLIENT_ID, CLIENT_PORT) y el tipo de
    /// arranque (start=auto recomendado para services automaticos).
    /// Las env vars se escriben en HKLM\SYSTEM\CurrentControlSet\Services\&lt;svc&gt;\Environment
    /// como REG_MULTI_SZ. Si EnvVarName/EnvVarValue se rellena tambien, se
    /// escribe como clave adicional (compat).
    /// </summary>
    public async Task<CreateServiceResult> CreateAsync(CreateServiceOptions opts)
    {
        // The same list is returned in every result, so callers see how far a failed attempt got.
        var steps = new List<string>();
        try
        {
            // Pre-checks.
            if (!IsRunningElevated())
                return new CreateServiceResult(false, "Proceso no elevado (necesita LocalSystem/Administrator)", steps);
            if (string.IsNullOrWhiteSpace(opts.ServiceName))
                return new CreateServiceResult(false, "ServiceName vacio", steps);
            if (!File.Exists(opts.BinaryPath))
                return new CreateServiceResult(false, $"BinaryPath no existe: {opts.BinaryPath}", steps);
            // These characters would split or end a token in the raw command line built below.
            // ServiceName must stay a single bare token, and no quote may close a quoted value
            // early.
            if (opts.ServiceName.IndexOfAny(new[] { ' ', '\t', '"', '\\', '/' }) >= 0 || opts.BinaryPath.Contains('"') || (opts.DisplayName?.Contains('"') ?? false))
                return new CreateServiceResult(false, "Caracteres no permitidos en ServiceName/BinaryPath/DisplayName", steps);
            if (!IsServiceNameAvailable(opts.ServiceName))
                return new CreateServiceResult(false, $"Service '{opts.ServiceName}' ya existe (use DeleteAsync primero)", steps);
            steps.Add($"PRE-CHECKS OK | elevated=true | bin={opts.BinaryPath} | svc={opts.ServiceName}");

            // sc.exe create. Version multi-env se configura por registro tras
            // crear (el cmd /c set + sc.exe no propaga vars al service):
            //   sc.exe create svc binPath= "path\svc.exe" start= auto obj= LocalSystem
            // y luego inyectamos env via registro.
            var startArg = opts.StartAuto ? "auto" : "demand";
            // sc.exe wants "key= value" with a space after each equals sign, so the line is passed
            // raw. The quotes keep a BinaryPath or DisplayName with spaces as one value. A null
            // DisplayName is written as "".
            var scCreateArgs = $"create {opts.ServiceName} binPath= \"{opts.BinaryPath}\" obj= LocalSystem start= {startArg} DisplayName= \"{opts.DisplayName}\"";
            var createResult = await RunProcessRawAsync("sc.exe", scCreateArgs);
            steps.Add($"sc create exit={createResult.ExitCode} stdout={createResult.StdOut.Trim()}");
            if (createResult.ExitCode != 0) return new CreateServiceResult(false, $"sc create fallo (exit {createResult.ExitCode}): {createResult.StdOut}", steps);

            // Write env vars via registry Environment (REG_MULTI_SZ).
            try
            {
                // Keys compare case-insensitively, so a later EnvVars entry that differs only in
                // case replaces an earlier one. Null values become empty strings.
                var allVars = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                if (opts.EnvVars != null)
                    foreach (var kv in opts.EnvVars) allVars[kv.Key] = kv.Value ?? "";
                // EnvVarName is added only when EnvVars has no key with that name. On a clash, the
                // EnvVars value wins.
                if (!string.IsNullOrWhiteSpace(opts.EnvVarName) && !allVars.ContainsKey(opts.EnvVarName))
                    allVars[opts.EnvVarName] = opts.EnvVarValue ?? "";

                // Each pair becomes one "KEY=VALUE" string. For example, CLIENT_ID=7 and
                // CLIENT_PORT=5002 give a two-element REG_MULTI_SZ.
                var multiString = allVars.Select(kv => $"{kv.Key}={kv.Value}").ToArray();
                var subKeyPath = $@"SYSTEM\CurrentControlSet\Services\{opts.ServiceName}";
                using (var key = Registry.LocalMachine.OpenSubKey(subKeyPath, writable: true))
                {
                    // The service already exists at this point, so failing to open its key deletes
                    // it again before reporting failure.
                    if (key == null) { await DeleteAsync(opts.ServiceName); return new CreateServiceResult(false, $"No pude abrir HKLM\\{subKeyPath} para escribir env vars (service eliminado)", steps); }
                    key.SetValue("Environment", multiString, RegistryValueKind.MultiString);
                }
                steps.Add($"reg set Environment (REG_MULTI_SZ) OK: {multiString.Length} vars [{string.Join(", ", allVars.Keys)}]");
            }
            catch (Exception envEx)
            {
                await DeleteAsync(opts.ServiceName); // rollback
                return new CreateServiceResult(false, $"Env var setup error: {envEx.Message}. Service eliminado (rollback)", steps);
            }
            steps.Add("CREATE OK + ENV vars set");

            _logger?.LogInformation("[BridgeSvcMgr] Service {Svc} created with env vars", opts.ServiceName);
            return new CreateServiceResult(true, null, steps);
        }
        catch (Exception ex)
        {
            steps.Add($"EXCEPTION: {ex.Message}");
            _logger?.LogError(ex, "[BridgeSvcMgr] CreateAsync fallo para {Svc}", opts.ServiceName);
            return new CreateServiceResult(false, ex.Message, steps);
        }
    }

    /// <summary>
    /// Detiene + borra el service. Idempotente (no error si no existe).
    /// El path de stop es defensivo porque ServiceController.Stop() puede no
    /// terminar en un tiempo razonable para ciertos services que no responden
    /// al SCM stop. Pasos:
    ///   1) SCM stop con waits corto (8s).
    ///   2) Si queda Running/StopPending, force-kill del PID tras stop fail.
    ///   3) sc delete.
    ///   4) Espera a la purga del SCM.
    /// </summary>
    public async Task<bool> DeleteAsync(string serviceName)
    {
        try
        {
            // A name that is absent, or that cannot be enumerated as present, ends here as
            // success. This is what makes the call idempotent.
            if (IsServiceNameAvailable(serviceName)) return true; // ya no existe

            // Step 1: SCM stop con espera corta (max 8s).
            bool stopOk = false;
            try
            {
                using var sc = new ServiceController(serviceName);
                if (sc.Status != ServiceControllerStatus.Stopped)
                {
                    sc.Stop();
                    // On timeout this throws, so the catch below leaves stopOk false and the
                    // force-kill path runs.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(8));
                    stopOk = sc.Status == ServiceControllerStatus.Stopped;
                }
                else stopOk = true;
            }
            catch (Exception ex) { _logger?.LogDebug(ex, "[BridgeSvcMgr] SCM stop {Svc} fail (intentaremos force-kill)", serviceName); }

            // Step 2: si el SCM stop no cerro o el service quedo StopPending,
            // force-kill del PID directamente.
            if (!stopOk)
            {
                try
                {
                    // A PID of 0 means WMI found no running process or failed, so the kill is
                    // skipped.
                    var pid = await GetServicePidAsync(serviceName);
                    if (pid > 0)
                    {
                        _logger?.LogWarning("[BridgeSvcMgr] SCM stop fail {Svc}, force-kill PID={Pid}", serviceName, pid);
                        // Only the service process is killed; child processes are left running.
                        // The exit wait is capped at 5s.
                        try { using var proc = Process.GetProcessById(pid); proc.Kill(entireProcessTree: false); proc.WaitForExit(5000); }
                        catch (Exception kx) { _logger?.LogWarning(kx, "[BridgeSvcMgr] Force-kill PID {Pid} fallo", pid); }
                        await Task.Delay(1000); // margen SCM release
                    }
                }
                catch (Exception pidEx) { _logger?.LogWarning(pidEx, "[BridgeSvcMgr] GetServicePid fallo para {Svc}", serviceName); }
            }

            // Step 3: sc delete (idempotente con 1060 = ya no existe).
            var deleteResult = await RunScAsync(new[] { "delete", serviceName });
            // 1060 means the service is already gone. Any other non-zero code is only logged, and
            // the purge wait below decides the result.
            if (deleteResult.ExitCode != 0 && deleteResult.ExitCode != SC_ERROR_DOES_NOT_EXIST)
                _logger?.LogWarning("[BridgeSvcMgr] sc delete {Svc} non-zero exit {Code}", serviceName, deleteResult.ExitCode);

            // Step 4: confirmar purga SCM.
            var purged = await WaitForScmPurgeAsync(serviceName);
            // 30 retries × 500 ms / 1000 = 15s.
            if (!purged) _logger?.LogWarning("[BridgeSvcMgr] WaitForScmPurge timeout para {Svc} tras {Sec}s", serviceName, PURGE_MAX_RETRIES * PURGE_POLL_MS / 1000);
            return purged;
        }
        catch (Exception ex)
        {
            _logger?.LogError(ex, "[BridgeSvcMgr] DeleteAsync fallo para {Svc}", serviceName);
            return false;
        }
    }

    /// <summary>
    /// Devuelve el PID actual del service (0 si no esta corriendo o no existe).
    /// Se usa para force-kill cuando el SCM stop no termina.
    /// </summary>
    private async Task<int> GetServicePidAsync(string serviceName)
    {
        // The WMI query is synchronous, so it runs on the thread pool.
        return await Task.Run(() =>
        {
            try
            {
                // The name goes inside a single-quoted WQL literal, so backslashes and single
                // quotes are escaped first.
                var queryStr = $"SELECT ProcessId FROM Win32_Service WHERE Name='{serviceName.Replace("\\", "\\\\").Replace("'", "\\'")}'";
                using var searcher = new ManagementObjectSearcher(queryStr);
                foreach (ManagementBaseObject obj in searcher.Get())
                {
                    // ProcessId is read through ToString and int.TryParse. A value of 0 (stopped)
                    // or an unparsable value is skipped.
                    var pidObj = obj["ProcessId"]; // uint32 in Win32_Service
                    if (pidObj != null && int.TryParse(pidObj.ToString(), out var pid) && pid > 0)
                        return pid;
                }
            }
            catch { }
            // Every WMI failure also yields 0.
            return 0;
        });
    }

    /// <summary>Verifica que el service este corriendo, lo arranca si no.</summary>
    public async Task<bool> EnsureRunningAsync(string serviceName, int timeoutSec = 15)
    {
        try
        {
            using var sc = new ServiceController(serviceName);
            // An already running service is left as is. A WaitForStatus timeout throws and ends up
            // returning false.
            if (sc.Status == ServiceControllerStatus.Running) return true;
            sc.Start();
            sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(timeoutSec));
            return sc.Status == ServiceControllerStatus.Running;
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "[BridgeSvcMgr] EnsureRunning fallo para {Svc}", serviceName);
            return await Task.FromResult(false);
        }
    }

    private async Task<bool> WaitForScmPurgeAsync(string serviceName)
    {
        // sc query <service> devuelve error 1060 si el service no existe en SCM.
        for (int i = 0; i < PURGE_MAX_RETRIES; i++)
        {
            var r = await RunScAsync(new[] { "query", serviceName });
            // The check accepts either the exit code or the text "1060" in the output. Any other
            // state, including a service still marked for deletion, keeps polling.
            if (r.ExitCode == SC_ERROR_DOES_NOT_EXIST || r.StdOut.Contains("1060", StringComparison.OrdinalIgnoreCase))
                return true;
            await Task.Delay(PURGE_POLL_MS);
        }
        return false;
    }

    private async Task<ProcResult> RunScAsync(string[] args)
    {
        return await RunProcessAsync("sc.exe", args);
    }

    private async Task<ProcResult> RunProcessAsync(string fileName, string[] args)
    {
        var startInfo = new ProcessStartInfo
        {
            FileName = fileName,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            CreateNoWindow = true,
            WindowStyle = ProcessWindowStyle.Hidden,
        };
        // ArgumentList quotes each argument on its own. It is used only for simple tokens such as
        // "delete" or "query" plus the name.
        foreach (var a in args) startInfo.ArgumentList.Add(a);

        using var proc = Process.Start(startInfo) ?? throw new InvalidOperationException($"No se pudo arrancar {fileName}");
        var stdout = await proc.StandardOutput.ReadToEndAsync();
        var stderr = await proc.StandardError.ReadToEndAsync();
        await proc.WaitForExitAsync();
        return new ProcResult(proc.ExitCode, stdout, stderr);
    }

    private async Task<ProcResult> RunProcessRawAsync(string fileName, string commandLine)
    {
        // STRICT raw CommandLine — avoids .NET ArgumentList quote-escape (\")
        // that breaks sc.exe binPath parsing on Windows. Equivalent to running
        // in cmd.exe: `sc.exe create svc binPath= "C:\path.exe" ...`
        var startInfo = new ProcessStartInfo
        {
            FileName = fileName,
            Arguments = commandLine,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            CreateNoWindow = true,
            WindowStyle = ProcessWindowStyle.Hidden,
        };

        using var proc = Process.Start(startInfo) ?? throw new InvalidOperationException($"No se pudo arrancar {fileName}");
        var stdout = await proc.StandardOutput.ReadToEndAsync();
        var stderr = await proc.StandardError.ReadToEndAsync();
        await proc.WaitForExitAsync();
        return new ProcResult(proc.ExitCode, stdout, stderr);
    }

    /// <summary>
    /// StartAuto true maps to start= auto and false to start= demand.
    /// </summary>
    public sealed record CreateServiceOptions(
        string ServiceName,
        string DisplayName,
        string BinaryPath,
        string EnvVarName,
        string EnvVarValue,
        bool StartAuto = true,
        IReadOnlyDictionary<string, string>? EnvVars = null);

    public sealed record CreateServiceResult(bool Ok, string? ErrorMessage, List<string> StepsAudit);
    private sealed record ProcResult(int ExitCode, string StdOut, string StdErr);
}
