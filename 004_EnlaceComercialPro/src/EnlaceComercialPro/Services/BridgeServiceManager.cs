/*
 * Manages Windows services for bridge instances using Service Control Manager queries, sc.exe
 * calls and the registry. CreateAsync checks elevation and input, then runs sc create through the
 * raw command-line runner. It then writes the environment variables into the service key's
 * Environment value and calls DeleteAsync to roll back if that step fails. DeleteAsync stops the
 * service or kills the process that WMI reports for it, runs sc delete through the argument-list
 * runner, and polls sc query until the service is gone. The port and name probes return false on
 * any error, so callers treat a failed check as "not available".
 */
using System.Diagnostics;
using System.Security.Principal;
using System.ServiceProcess;
using System.Collections.Concurrent;
using Microsoft.Extensions.Logging;
using Microsoft.Win32;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Helpers para la pestaña "Gestor de Instancias Bridge/Edge".
/// Operaciones:
///   - Detectar puertos y nombres de servicio disponibles.
///   - Crear un servicio Windows con sus variables de entorno.
///   - Eliminar un servicio: parar (o matar el proceso hijo) + sc delete.
/// </summary>
public class BridgeServiceManager
{
    /// <summary>
    /// Optional; every log call uses ?. so a null logger only turns logging off.
    /// </summary>
    private readonly ILogger<BridgeServiceManager>? _logger;
    /// <summary>
    /// Seconds DeleteAsync waits for a normal stop before it falls back to killing the process.
    /// </summary>
    private const int StopTimeoutSeconds = 30;
    /// <summary>
    /// Pause after a kill attempt, before sc delete runs.
    /// </summary>
    private const int PostKillDelayMs = 500;
    /// <summary>
    /// Error code sc.exe gives when the named service is not registered; both sc delete and the
    /// removal poll count it as "gone".
    /// </summary>
    private const int ErrorServiceDoesNotExist = 1060;


    public BridgeServiceManager(ILogger<BridgeServiceManager>? logger)
    {
        _logger = logger;
    }

    /// <summary>¿El proceso del Panel está corriendo con privilegios de admin?</summary>
    public bool IsRunningElevated()
    {
        try
        {
            var id = WindowsIdentity.GetCurrent();
            var principal = new WindowsPrincipal(id);
            // The Administrators role, or an identity whose name equals "SYSTEM", counts as
            // elevated. Any exception from the identity APIs yields false, which makes CreateAsync
            // refuse to go on.
            return principal.IsInRole(WindowsBuiltInRole.Administrator) ||
                   string.Equals(id.Name, "SYSTEM", StringComparison.OrdinalIgnoreCase);
        }
        catch
        {
            return false;
        }
    }

    /// <summary>Checa si un puerto TCP está libre (no escuchado por nadie).</summary>
    public bool IsPortAvailable(int port)
    {
        try
        {
            var listen = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
                .GetActiveTcpListeners();
            // Only active TCP listeners are checked, on any local address; established connections
            // and UDP use of the port are not considered.
            return !listen.Any(ep => ep.Port == port);
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "No se pudo verificar disponibilidad del puerto {Port}", port);
            return false; // conservador, no asumir libre
        }
    }

    /// <summary>¿El nombre de servicio ya está tomado?</summary>
    public bool IsServiceNameAvailable(string serviceName)
    {
        try
        {
            var all = ServiceController.GetServices();
            // The comparison ignores case, so "Bridge1" collides with an existing "bridge1". If
            // listing the services throws, the name is reported as taken.
            return all.FirstOrDefault(s => string.Equals(s.ServiceName, serviceName, StringComparison.OrdinalIgnoreCase)) == null;
        }
        catch { return false; }
    }

    /// <summary>
    /// Encuentra un puerto libre secuencial comenzando en <paramref name="startFrom"/>+
    /// (excluyendo los puertos <paramref name="excludePorts"/> ya reservados en BD).
    /// </summary>
    public int SuggestNextPort(int startFrom = 5002, int endAt = 5099, IEnumerable<int>? excludePorts = null)
    {
        // A null exclusion list becomes empty; the HashSet gives constant-time lookups inside the
        // loop.
        var excluded = (excludePorts ?? Enumerable.Empty<int>()).ToHashSet();
        for (int p = startFrom; p <= endAt; p++)
        {
            if (excluded.Contains(p)) continue;
            // endAt is inclusive. Example: startFrom 5002, excludePorts {5002} and a listener on
            // 5003 returns 5004. If startFrom > endAt the loop never runs and the exception below
            // is thrown.
            if (IsPortAvailable(p)) return p;
        }
        throw new InvalidOperationException($"No hay puertos disponibles entre {startFrom} y {endAt}");
    }

    /// <summary>
    /// Instalar el servicio Windows + variables de entorno (sin arrancarlo).
    /// Si el servicio ya existe con el mismo nombre, devuelve error.
    /// </summary>
    public async Task<CreateServiceResult> CreateAsync(CreateServiceOptions opts)
    {
        // Audit trail returned in every result, including early failures where it is still empty.
        var steps = new List<string>();

        if (!IsRunningElevated())
            return new(false, "El Panel no corre con privilegios de Administrador. Re-lanza como Administrador.", steps);

        if (string.IsNullOrWhiteSpace(opts.ServiceName))
            return new(false, "Faltan campos obligatorios en CreateServiceOptions.", steps);

        // Allows only letters, digits, underscore, dot and hyphen, so the name has no spaces or
        // quotes. The name is inserted unquoted into the sc command line, the registry path and
        // the WMI query.
        if (!System.Text.RegularExpressions.Regex.IsMatch(opts.ServiceName, @"^[A-Za-z0-9_.\-]+$"))
            return new(false, $"Nombre de servicio no válido: '{opts.ServiceName}'.", steps);

        if (!File.Exists(opts.BinaryPath))
            return new(false, $"El ejecutable no existe: {opts.BinaryPath}", steps);

        if (!IsServiceNameAvailable(opts.ServiceName))
            return new(false, $"Ya existe un servicio con nombre '{opts.ServiceName}'.", steps);

        try
        {
            // 1) sc create
            steps.Add($"[1/3] sc create binPath= \"{opts.BinaryPath}\" → {opts.ServiceName}");
            // StartAuto maps to sc's start= auto; otherwise demand, meaning a manual start.
            var startOpt = opts.StartAuto ? "auto" : "demand";
            // Double quotes are removed so the name cannot close the quoted DisplayName= argument;
            // a null DisplayName gives an empty quoted string.
            var displayName = opts.DisplayName?.Replace("\"", "");
            // sc.exe needs a space after each "option=" token, hence "binPath= " and "start= ".
            // This string goes to the overload that passes the command line unchanged, so
            // binPath's quotes reach sc.exe exactly as written.
            var scArgs = $"create {opts.ServiceName} binPath= \"{opts.BinaryPath}\" start= {startOpt} DisplayName= \"{displayName}\"";
            var scResult = await RunProcessAsync("sc.exe", scArgs);
            steps.Add($"     → exit={scResult.ExitCode} out={scResult.StdOut.Trim()}");
            // A non-zero exit returns failure with sc's output; no cleanup is attempted on this
            // path.
            if (scResult.ExitCode != 0)
                return new(false, $"sc create falló (exit {scResult.ExitCode}): {scResult.StdOut}", steps);

            // 2) Variables de entorno en el valor REG_MULTI_SZ "Environment" de la
            //    clave del servicio, protegidas por las ACLs de Services\<svc>.
            try
            {
                // Keys ignore case, so entries that differ only in case collapse to the last one
                // written; null values become empty strings.
                var resolvedEnvVars = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                if (opts.EnvVars is not null)
                    foreach (var kv in opts.EnvVars)
                        resolvedEnvVars[kv.Key] = kv.Value ?? "";
                // The single EnvVarName/EnvVarValue pair is added only when EnvVars lacks that
                // key. Example: EnvVars {PORT=5003} plus EnvVarName "port" with value 6000 keeps
                // PORT=5003.
                if (!string.IsNullOrWhiteSpace(opts.EnvVarName) && !resolvedEnvVars.ContainsKey(opts.EnvVarName))
                    resolvedEnvVars[opts.EnvVarName] = opts.EnvVarValue ?? "";

                // Each entry becomes one "KEY=VALUE" string of the multi-string value; the order
                // follows the dictionary's enumeration.
                var envArr = resolvedEnvVars
                    .Select(kv => $"{kv.Key}={kv.Value}")
                    .ToArray();
                var svcRegPath = $@"SYSTEM\CurrentControlSet\Services\{opts.ServiceName}";
                using var regKey = Registry.LocalMachine.OpenSubKey(svcRegPath, writable: true);
                // A missing key right after sc create succeeded leaves a half-registered service,
                // so it is deleted before returning.
                if (regKey is null)
                {
                    await DeleteAsync(opts.ServiceName);
                    return new(false, $"No pude abrir clave de registro {svcRegPath}, servicio puede estar corrupto.", steps);
                }
                // Replaces any existing Environment value entirely.
                regKey.SetValue("Environment", envArr, Microsoft.Win32.RegistryValueKind.MultiString);
                steps.Add($"[2/3] Registro del servicio: variables de entorno escritas ({envArr.Length}: {string.Join(", ", resolvedEnvVars.Keys)})");
            }
            catch (Exception ex)
            {
                // Si falla el registry, abortamos y limpiamos el servicio creado.
                await DeleteAsync(opts.ServiceName);
                return new(false, $"No pude escribir variables de entorno en registry: {ex.Message}. Servicio eliminado.", steps);
            }

            // The service is never started here; EnsureRunningAsync starts it separately.
            steps.Add("[3/3] Servicio creado (sin arrancar).");
            _logger?.LogInformation("[K4] Servicio {Svc} creado", opts.ServiceName);
            return new CreateServiceResult(true, null, steps);
        }
        catch (Exception ex)
        {
            // Catches failures outside the registry step, such as sc.exe failing to launch; the
            // message becomes ErrorMessage and is added to the steps.
            steps.Add($"     EXCEPCIÓN: {ex.Message}");
            _logger?.LogError(ex, "[K4] sc create {Svc} falló", opts.ServiceName);
            return new CreateServiceResult(false, ex.Message, steps);
        }
    }

    /// <summary>
    /// Detener + sc delete un servicio. NO borra archivos ni env var por seguridad
    /// — esas son decisiones del operador.
    /// </summary>
    public async Task<bool> DeleteAsync(string serviceName)
    {
        try
        {
            // A free name counts as already deleted, so repeated calls return true.
            if (IsServiceNameAvailable(serviceName)) return true; // ya no existe

            var stopped = false;
            try
            {
                using var sc = new ServiceController(serviceName);
                // An already stopped service counts as stopped, so the kill path is skipped.
                if (sc.Status != ServiceControllerStatus.Stopped)
                {
                    sc.Stop();
                    // WaitForStatus throws a timeout exception after StopTimeoutSeconds. That
                    // exception goes to the catch below and leaves stopped false, which triggers
                    // the kill path.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(StopTimeoutSeconds));
                    stopped = sc.Status == ServiceControllerStatus.Stopped;
                }
                else
                {
                    stopped = true;
                }
            }
            catch (Exception ex)
            {
                // A failed stop is logged only at Debug level and falls through to the kill path.
                _logger?.LogDebug(ex, "[K4] Stop de {Svc} falló; se matará el proceso hijo", serviceName);
            }

            // Si no se detuvo, mata el proceso HIJO directamente — sin taskkill.
            if (!stopped)
            {
                try
                {
                    // Returns 0 when WMI reports no process or the query fails; the kill is then
                    // skipped and sc delete runs anyway.
                    var pid = await GetServiceChildPidAsync(serviceName);
                    if (pid > 0)
                    {
                        _logger?.LogWarning("[K4] Matando proceso hijo del servicio {Svc} PID={Pid}", serviceName, pid);
                        try
                        {
                            using var childProc = Process.GetProcessById(pid);
                            // Kill(false) ends only that process, not its descendants. The
                            // 2-second wait limits the delay, and a failure is logged without
                            // stopping deletion.
                            childProc.Kill(false);
                            childProc.WaitForExit(2_000);
                        }
                        catch (Exception ex) { _logger?.LogWarning(ex, "[K4] Kill PID {Pid} falló", pid); }
                        await Task.Delay(PostKillDelayMs);
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogWarning(ex, "[K4] PreKill de {Svc} falló", serviceName);
                }
            }

            // Exit 1060 means the service had already vanished, so only other codes are logged;
            // the removal poll below decides the result either way.
            var del = await RunScAsync(new[] { "delete", serviceName });
            if (del.ExitCode != 0 && del.ExitCode != ErrorServiceDoesNotExist)
                _logger?.LogWarning("[K4] sc delete {Svc} devolvió exit={Exit}", serviceName, del.ExitCode);

            // Esperar a que el servicio realmente desaparezca del SCM.
            var removed = await WaitForServiceRemovalAsync(serviceName);
            // The return value reflects whether the SCM stopped listing the service, not sc
            // delete's exit code.
            if (!removed)
                _logger?.LogWarning("[K4] El servicio {Svc} sigue registrado en el SCM tras {Seconds}s", serviceName, 15);

            return removed;
        }
        catch (Exception ex)
        {
            _logger?.LogError(ex, "[K4] No se pudo eliminar servicio {Svc}", serviceName);
            return false;
        }
    }

    /// <summary>
    /// Arranca el servicio si no está corriendo y espera hasta
    /// <paramref name="timeoutSec"/> segundos a que quede en Running.
    /// </summary>
    public async Task<bool> EnsureRunningAsync(string serviceName, int timeoutSec = 15)
    {
        try
        {
            using var sc = new ServiceController(serviceName);
            // An already running service returns true without calling Start.
            if (sc.Status == ServiceControllerStatus.Running) return true;
            sc.Start();
            // Blocks the calling thread for up to timeoutSec; on timeout it throws, and the catch
            // turns that into false.
            sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(timeoutSec));
            return sc.Status == ServiceControllerStatus.Running;
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "[K4] EnsureRunningAsync falló para {Svc}", serviceName);
            return await Task.FromResult(false);
        }
    }

    /// <summary>
    /// Busca el PID del proceso hijo de un servicio consultando WMI.
    /// Devuelve 0 si no se encuentra o no hay hijo.
    /// </summary>
    private async Task<int> GetServiceChildPidAsync(string serviceName)
    {
        // The WMI query runs on a thread-pool thread because ManagementObjectSearcher is
        // synchronous.
        return await Task.Run(() =>
        {
            try
            {
                // Single quotes are doubled to escape them inside the WQL string literal;
                // ProcessId is read from the Win32_Service entry of that name.
                using var searcher = new System.Management.ManagementObjectSearcher(
                    $"SELECT ProcessId FROM Win32_Service WHERE Name='{serviceName.Replace("'", "''")}'");
                foreach (System.Management.ManagementBaseObject obj in searcher.Get())
                {
                    var pidObj = obj["ProcessId"];
                    // A stopped service reports ProcessId 0, which the pid > 0 check filters out,
                    // so the method returns 0.
                    if (pidObj is not null && int.TryParse(pidObj.ToString(), out int pid) && pid > 0)
                        return pid;
                }
            }
            catch { }
            return 0;
        });
    }

    /// <summary>
    /// Consulta el SCM con sc query hasta que el servicio deja de existir.
    /// </summary>
    private async Task<bool> WaitForServiceRemovalAsync(string serviceName)
    {
        // 75 attempts with 200 ms pauses give about 15 seconds, the figure DeleteAsync logs when
        // removal times out.
        for (int i = 0; i < 75; i++)
        {
            var query = await RunScAsync(new[] { "query", serviceName });
            // Checks both the exit code and the output text, so a 1060 that appears only in sc's
            // output also counts as removed.
            if (query.ExitCode == ErrorServiceDoesNotExist ||
                query.StdOut.Contains("1060", StringComparison.OrdinalIgnoreCase))
                return true;
            await Task.Delay(200);
        }
        return false;
    }

    /// <summary>
    /// Always uses the argument-list overload, never the raw command line.
    /// </summary>
    private async Task<ProcessResult> RunScAsync(string[] args)
    {
        return await RunProcessAsync("sc.exe", args);
    }

    // Argumentos pasados uno a uno vía ArgumentList; consola oculta.
    private static async Task<ProcessResult> RunProcessAsync(string fileName, string[] args)
    {
        var psi = new ProcessStartInfo
        {
            FileName = fileName,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            CreateNoWindow = true,
            WindowStyle = ProcessWindowStyle.Hidden,
        };
        // .NET quotes each ArgumentList entry as needed, so each value, including a service name,
        // reaches sc.exe as a single argument.
        foreach (var arg in args)
            psi.ArgumentList.Add(arg);
        using var p = Process.Start(psi) ?? throw new InvalidOperationException($"No se pudo lanzar {fileName}");
        // Stdout is read to its end before stderr is read.
        var stdOut = await p.StandardOutput.ReadToEndAsync();
        var stdErr = await p.StandardError.ReadToEndAsync();
        // Waits for exit only after both streams have reached their end.
        await p.WaitForExitAsync();
        return new(p.ExitCode, stdOut, stdErr);
    }

    // Línea de comandos completa (sc create necesita las comillas de binPath tal cual).
    private static async Task<ProcessResult> RunProcessAsync(string fileName, string commandLine)
    {
        // Arguments passes commandLine unchanged, so the caller must do all quoting.
        var psi = new ProcessStartInfo
        {
            FileName = fileName,
            Arguments = commandLine,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
            CreateNoWindow = true,
            WindowStyle = ProcessWindowStyle.Hidden,
        };
        using var p = Process.Start(psi) ?? throw new InvalidOperationException($"No se pudo lanzar {fileName}");
        var stdOut = await p.StandardOutput.ReadToEndAsync();
        var stdErr = await p.StandardError.ReadToEndAsync();
        await p.WaitForExitAsync();
        return new(p.ExitCode, stdOut, stdErr);
    }

    // ─── DTOs ──────────────────────────────────────────────────

    public sealed record CreateServiceOptions(
        string ServiceName,
        string DisplayName,
        string BinaryPath,
        string EnvVarName,
        string EnvVarValue,
        bool StartAuto = true,
        IReadOnlyDictionary<string, string>? EnvVars = null);
    /// <summary>
    /// StepsAudit is the same list CreateAsync appended to, so it holds every step reached; Ok is
    /// true only together with a null ErrorMessage.
    /// </summary>
    public sealed record CreateServiceResult(
        bool Ok,
        string? ErrorMessage,
        List<string> StepsAudit);

    /// <summary>
    /// StdErr is captured, but only ExitCode and StdOut are read in this class.
    /// </summary>
    private sealed record ProcessResult(int ExitCode, string StdOut, string StdErr);
}
