/*
 * Polls a fixed https host for update metadata and, when it finds a newer build, downloads the
 * installer, checks it and runs it. The constructor picks the metadata URL once. ExecuteAsync
 * waits 30 seconds, then loops: CheckForUpdates, then up to 240 one-minute waits, cut short when
 * AppStateService.ForceUpdateRequired is set. CheckForUpdates only launches the installer after
 * four checks in order: installer host, SHA-256, signer subject, and WinVerifyAuthenticode. Any
 * failed check deletes the temp file and returns, so the next cycle retries. A successful launch
 * ends the whole process with Environment.Exit(0).
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Net.Http.Json;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace SynoBex.Services;

/// <summary>
/// Shape of version.json. Keys are bound by JsonPropertyName to lowercase names. A missing key
/// leaves its property null, and CheckForUpdates rejects a null Version or Url before using them.
/// </summary>
public class UpdateVersionInfo
{
    /// <summary>
    /// Parsed with Version.TryParse and compared to the executing assembly's version, e.g.
    /// "1.3.110".
    /// </summary>
    [JsonPropertyName("version")] public string Version { get; set; }
    /// <summary>
    /// Download location of the installer. It is accepted only if it is absolute, uses https and
    /// points at ALLOWED_UPDATE_HOST.
    /// </summary>
    [JsonPropertyName("url")] public string Url { get; set; }
    /// <summary>
    /// Must be exactly 64 characters. It is compared as lowercase hex, so upper-case digests also
    /// match.
    /// </summary>
    [JsonPropertyName("sha256")] public string Sha256 { get; set; }
}

public class UpdateService : BackgroundService
{
    private readonly ILogger<UpdateService> _logger;
    private readonly IConfiguration _config;
    private readonly AppStateService _appState;
    /// <summary>
    /// Fixed at construction and reused for every poll; it always ends in .json and always points
    /// at the allowed https host.
    /// </summary>
    private readonly string _updateUrl;

    // Allowlist del host de actualizaciones. UpdateUrl de appsettings.json solo se
    // acepta si apunta exactamente a este host por https.
    private const string ALLOWED_UPDATE_HOST = "updates.example";

    private readonly bool _isService;

    /// <summary>
    /// Normalizes the configured URL in three steps: default when empty, append version.json when
    /// it doesn't end in .json, and fall back to the fixed default when host or scheme fail the
    /// allowlist.
    /// </summary>
    public UpdateService(ILogger<UpdateService> logger, IConfiguration config, AppStateService appState)
    {
        _logger = logger;
        _config = config;
        _appState = appState;

        string configuredUrl = _config["UpdateUrl"];
        if (string.IsNullOrWhiteSpace(configuredUrl))
        {
            configuredUrl = "https://updates.example/updates/version.json";
        }
        if (!configuredUrl.EndsWith(".json", StringComparison.OrdinalIgnoreCase))
        {
            configuredUrl = configuredUrl.TrimEnd('/') + "/version.json";
        }

        // Validar que UpdateUrl apunta al host autorizado. Sin esto, un atacante que
        // modifique appsettings.json podria redirigir el updater a su propio servidor.
        if (!Uri.TryCreate(configuredUrl, UriKind.Absolute, out var u)
            || !u.Host.Equals(ALLOWED_UPDATE_HOST, StringComparison.OrdinalIgnoreCase)
            || u.Scheme != "https")
        {
            _logger.LogCritical(
                "[UPDATE] UpdateUrl rechazada por allowlist: {Url}. Forzando default seguro.",
                configuredUrl);
            configuredUrl = $"https://{ALLOWED_UPDATE_HOST}/updates/version.json";
        }
        _updateUrl = configuredUrl;
        
        _isService = Environment.GetEnvironmentVariable("ASPNETCORE_SERVICE") == "1";
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("Servicio de Actualizaciones iniciado (host autorizado: {Host}).", ALLOWED_UPDATE_HOST);
        // The first check happens only after this delay. Cancelling during the delay throws, and
        // ExecuteAsync exits before any check.
        await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                await CheckForUpdates(stoppingToken);
            }
            catch (HttpRequestException hex)
            {
                // GetFromJsonAsync throws HttpRequestException on a non-success status or a
                // network failure. The StatusCode is null when no response arrived. Either way the
                // loop keeps running.
                _logger.LogWarning("No se pudo contactar el servidor de actualizaciones ({StatusCode}): {Message}.",
                    hex.StatusCode, hex.Message);
            }
            catch (Exception ex)
            {
                // Catches everything else, including JSON parse errors and a cancellation during a
                // wait inside CheckForUpdates, so one bad cycle never stops the service.
                _logger.LogError(ex, "Error inesperado al revisar actualizaciones.");
            }

            // Waits up to 240 one-minute steps, about four hours, between checks. It re-reads the
            // kill-switch flag before each minute, so a forced update waits at most about a
            // minute.
            for (int minutesWaited = 0; minutesWaited < 240 && !stoppingToken.IsCancellationRequested; minutesWaited++)
            {
                if (_appState.ForceUpdateRequired)
                {
                    _logger.LogWarning("KILL-SWITCH DETECTADO: Interrumpiendo ciclo de espera...");
                    // While the flag stays set, this loop breaks on its first pass, so checks
                    // follow one another without the one-minute wait.
                    break;
                }
                await Task.Delay(TimeSpan.FromMinutes(1), stoppingToken);
            }
        }
    }

    /// <summary>
    /// Descarga y ejecuta el instalador solo si:
    ///   1. La URL del installer apunta al host autorizado
    ///   2. El binario descargado coincide con el SHA-256 publicado en version.json
    ///   3. El cert Authenticode tiene un Subject autorizado
    ///   4. WinVerifyTrust valida la firma del archivo
    ///
    /// Cualquier mismatch aborta el update + log + ningún Process.Start.
    /// Re-intentará al próximo ciclo.
    /// </summary>
    private async Task CheckForUpdates(CancellationToken stoppingToken)
    {
        _logger.LogInformation("Revisando nueva versión en {Url}...", _updateUrl);

        using var httpClient = new HttpClient();
        // Set before the first request, because HttpClient rejects Timeout changes once a request
        // has been sent. The same client is used for both the metadata and the installer.
        httpClient.Timeout = TimeSpan.FromSeconds(30);
        var updateInfo = await httpClient.GetFromJsonAsync<UpdateVersionInfo>(_updateUrl, stoppingToken);

        // Sha256 is checked separately below, so metadata without a hash still passes this gate
        // but is rejected there.
        if (updateInfo == null || string.IsNullOrEmpty(updateInfo.Version) || string.IsNullOrEmpty(updateInfo.Url))
        {
            _logger.LogInformation("No se pudo obtener información válida de actualización.");
            return;
        }

        // ---- LAYER 1: validar URL del installer ----
        // Antes de descargar nada.
        if (!Uri.TryCreate(updateInfo.Url, UriKind.Absolute, out var installerUrl))
        {
            _logger.LogError("[UPDATE SECURITY] URL del installer NO es URI valida: {Url}. Update RECHAZADO.",
                updateInfo.Url);
            return;
        }
        if (!installerUrl.Host.Equals(ALLOWED_UPDATE_HOST, StringComparison.OrdinalIgnoreCase)
            || installerUrl.Scheme != "https")
        {
            _logger.LogCritical(
                "[UPDATE SECURITY] URL del installer NO autorizada: {Url} (host={Host}). Update RECHAZADO.",
                updateInfo.Url, installerUrl.Host);
            return;
        }

        // ---- LAYER 2 prerequisite: SHA-256 obligatorio en metadata ----
        if (string.IsNullOrWhiteSpace(updateInfo.Sha256) || updateInfo.Sha256.Length != 64)
        {
            _logger.LogCritical(
                "[UPDATE SECURITY] version.json NO publica SHA-256 valido (len={Len}). Update RECHAZADO para forzar publisher a emitir hash.",
                (updateInfo.Sha256?.Length ?? 0));
            return;
        }

        var currentVersion = Assembly.GetExecutingAssembly().GetName().Version;
        string currentVersionStr = currentVersion?.ToString(3) ?? "1.0.0";

        if (!Version.TryParse(currentVersionStr, out var localVersion) ||
            !Version.TryParse(updateInfo.Version, out var remoteVersion))
        {
            _logger.LogWarning("No se pudo parsear las versiones. Current: {Current}, Remote: {Remote}", currentVersionStr, updateInfo.Version);
            return;
        }

        // Equal versions count as up to date. Example: local 1.3.109 against remote 1.3.110
        // proceeds to download, while remote 1.3.109 stops here.
        if (remoteVersion <= localVersion)
        {
            _logger.LogInformation("El sistema está actualizado. (Local: {Local}, Nube: {Nube})", localVersion, remoteVersion);
            return;
        }

        _logger.LogInformation("¡Nueva versión encontrada! Descargando: {Version}...", remoteVersion);

        // ---- Download installer ----
        string tempInstallerPath = Path.Combine(Path.GetTempPath(), $"Setup_SynoBex_{remoteVersion}.exe");

        try
        {
            // Uses updateInfo.Url, which already passed the host and scheme check above.
            // ResponseHeadersRead streams the body straight to disk instead of buffering it in
            // memory.
            using (var response = await httpClient.GetAsync(updateInfo.Url, HttpCompletionOption.ResponseHeadersRead, stoppingToken))
            {
                response.EnsureSuccessStatusCode();
                using (var fs = new FileStream(tempInstallerPath, FileMode.Create, FileAccess.Write, FileShare.None))
                {
                    await response.Content.CopyToAsync(fs, stoppingToken);
                }
            }
        }
        catch (Exception dlEx)
        {
            _logger.LogError(dlEx, "Error al descargar el installer.");
            // A partial file may remain after this failure, because only the later checks call
            // SafeDelete.
            return;
        }

        // ---- LAYER 2: SHA-256 hash verification ----
        // Hash del archivo descargado vs. hash publicado en version.json.
        try
        {
            using (var hashFs = File.OpenRead(tempInstallerPath))
            using (var sha256 = SHA256.Create())
            {
                byte[] hash = sha256.ComputeHash(hashFs);
                // BitConverter produces "AB-CD-..." text. Removing the dashes and lowercasing
                // gives the same 64-char lowercase hex form that the expected value is normalized
                // to.
                string actualSha = BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant();
                string expectedSha = updateInfo.Sha256.ToLowerInvariant();
                // Both byte arrays are 64 bytes long. FixedTimeEquals compares all bytes without
                // stopping early and returns false if the lengths differ.
                if (!CryptographicOperations.FixedTimeEquals(
                        Encoding.ASCII.GetBytes(actualSha),
                        Encoding.ASCII.GetBytes(expectedSha)))
                {
                    _logger.LogCritical(
                        "[UPDATE SECURITY] SHA-256 MISMATCH. Esperado: {Exp}, Calculado: {Got}. Update ABORTADO.",
                        expectedSha[..16] + "...", actualSha[..16] + "...");
                    SafeDelete(tempInstallerPath);
                    return;
                }
                _logger.LogInformation("[UPDATE] SHA-256 OK ({Hash}...).", actualSha[..16]);
            }
        }
        catch (Exception hashEx)
        {
            _logger.LogError(hashEx, "[UPDATE SECURITY] Excepcion al calcular SHA-256. Update ABORTADO.");
            SafeDelete(tempInstallerPath);
            return;
        }

        // ---- LAYER 3: Authenticode cert + WinVerifyTrust ----
        // Doble verificación: (a) cert.Subject esperado vía X509Certificate.CreateFromSignedFile,
        // (b) WinVerifyTrust contra policy estándar Microsoft Authenticode.
        try
        {
            // CreateFromSignedFile reads the embedded Authenticode signer certificate. It throws
            // CryptographicException for an unsigned file, which is handled below.
            var signer = new X509Certificate2(X509Certificate.CreateFromSignedFile(tempInstallerPath));
            string signerSubject = signer.Subject ?? "";

            bool anyMatch = false;
            foreach (var allowed in ALLOWED_SIGNER_SUBJECTS)
            {
                // Substring match, case-insensitive: any allowlisted entry appearing anywhere in
                // the Subject string passes.
                if (signerSubject.IndexOf(allowed, StringComparison.OrdinalIgnoreCase) >= 0)
                { anyMatch = true; break; }
            }

            if (!anyMatch)
            {
                _logger.LogCritical(
                    "[UPDATE SECURITY] Cert subject NO autorizado: {Subject}. Allowlist: {Allow}. Update ABORTADO.",
                    signerSubject, string.Join(", ", ALLOWED_SIGNER_SUBJECTS));
                SafeDelete(tempInstallerPath);
                return;
            }

            // Runs only after the subject check. The subject check identifies the signer, while
            // this call validates the signature and its chain.
            if (!WinVerifyAuthenticode(tempInstallerPath))
            {
                _logger.LogCritical(
                    "[UPDATE SECURITY] WinVerifyTrust FAILED para {Path}. Cert puede estar revocado/expirado/cadena rota. Update ABORTADO.",
                    tempInstallerPath);
                SafeDelete(tempInstallerPath);
                return;
            }
            _logger.LogInformation("[UPDATE] Authenticode OK. Signer: {Subject}, Thumbprint: {Tp}", signerSubject, signer.Thumbprint);
        }
        catch (CryptographicException sigEx)
        {
            _logger.LogCritical(sigEx,
                "[UPDATE SECURITY] Setup.exe NO esta firmado o firma corrupta. Update ABORTADO.");
            SafeDelete(tempInstallerPath);
            return;
        }
        catch (Exception verifyEx)
        {
            _logger.LogError(verifyEx, "[UPDATE SECURITY] Excepcion validando Authenticode. Update ABORTADO.");
            SafeDelete(tempInstallerPath);
            return;
        }

        _logger.LogInformation("Validaciones de seguridad OK. Lanzando actualizador silencioso Inno Setup...");

        // Verb "runas" with UseShellExecute true starts the installer elevated, which may show a
        // UAC prompt. The shell-execute path is needed for the Verb to apply.
        var psi = new ProcessStartInfo
        {
            FileName = tempInstallerPath,
            // /FORCECLOSEAPPLICATIONS cierra las aplicaciones que bloquean archivos
            // para que el instalador pueda sobreescribirlos.
            Arguments = "/VERYSILENT /SUPPRESSMSGBOXES /FORCECLOSEAPPLICATIONS",
            UseShellExecute = true,
            Verb = "runas"
        };

        try
        {
            Process.Start(psi);
        }
        catch (Exception startEx)
        {
            _logger.LogError(startEx, "No se pudo lanzar el proceso de actualización.");
            return;
        }

        _logger.LogWarning("El servicio se detendrá para permitir sobreescritura de archivos...");
        // Gives the installer a moment to start before this process exits. If cancellation arrives
        // during the delay, it throws before Exit and ExecuteAsync logs it.
        await Task.Delay(1000, stoppingToken);
        // Ends the whole host process, not just this service, so the installer can overwrite the
        // application's files.
        Environment.Exit(0);
    }

    /// <summary>
    /// Allowlist del Subject del cert del signer. Comparamos contra substring case-insensitive.
    /// Si el publisher cambia de CA o de cert, HAY QUE ACTUALIZAR ESTA LISTA y publicar un update.
    /// </summary>
    private static readonly string[] ALLOWED_SIGNER_SUBJECTS = new[]
    {
        "CalteTia",   // nombre legal del empleador
        "SSL.com",            // CA actual
        "NVX"                 // organización corporativa
    };

    private static void SafeDelete(string path)
    {
        // Swallows every error, so cleanup never masks the outcome that was already logged by the
        // caller.
        try { if (File.Exists(path)) File.Delete(path); } catch { /* best-effort */ }
    }

    /// <summary>
    /// Wrapper P/Invoke de WINTRUST.DLL!WinVerifyTrust contra el policy estándar
    /// Microsoft Authenticode. Verifica la firma del archivo y su cadena de certificados.
    /// Retorna true solo si WinVerifyTrust devuelve 0.
    /// </summary>
    private static bool WinVerifyAuthenticode(string filePath)
    {
        // cbStruct carries the marshaled size, which the native API uses to read the structure.
        // hFile is zero, so wintrust opens the file by path.
        var fileInfo = new WINTRUST_FILE_INFO
        {
            cbStruct = (uint)Marshal.SizeOf(typeof(WINTRUST_FILE_INFO)),
            pcwszFilePath = filePath,
            hFile = IntPtr.Zero,
            pgKnownSubject = IntPtr.Zero
        };

        // pUnion needs a native pointer, so the file-info struct is copied into unmanaged memory.
        // The finally block always frees that memory, even if WinVerifyTrust throws.
        IntPtr fileInfoPtr = Marshal.AllocHGlobal(Marshal.SizeOf(fileInfo));
        try
        {
            // fDeleteOld is false because the block was just allocated and holds no previous
            // structure.
            Marshal.StructureToPtr(fileInfo, fileInfoPtr, false);

            var trustData = new WINTRUST_DATA
            {
                cbStruct = (uint)Marshal.SizeOf(typeof(WINTRUST_DATA)),
                pPolicyCallbackData = IntPtr.Zero,
                pSIPClientData = IntPtr.Zero,
                dwUIChoice = WTD_UI_NONE,
                fdwRevocationChecks = WTD_REVOKE_NONE,
                dwUnionChoice = WTD_CHOICE_FILE,
                pUnion = fileInfoPtr,
                dwStateAction = WTD_STATEACTION_IGNORE,
                hWVTStateData = IntPtr.Zero,
                pwszURLReference = null,
                dwProvFlags = WTD_REVOCATION_CHECK_CHAIN,
                dwUIContext = WTD_UICONTEXT_EXECUTE
            };

            Guid actionId = WINTRUST_ACTION_GENERIC_VERIFY_V2;
            // A zero hwnd means no parent window. Combined with WTD_UI_NONE, the check runs
            // without any UI.
            int result = WinVerifyTrust(IntPtr.Zero, ref actionId, ref trustData);
            // Any non-zero result, whether an untrusted signature, an expired certificate or
            // another error code, counts as a failure.
            return result == 0;
        }
        finally
        {
            Marshal.FreeHGlobal(fileInfoPtr);
        }
    }

    // ============================================================================
    // P/Invoke declarations for WinVerifyTrust (WINTRUST.DLL)
    // ============================================================================

    [DllImport("wintrust.dll", ExactSpelling = true, SetLastError = false, CharSet = CharSet.Unicode)]
    private static extern int WinVerifyTrust(IntPtr hwnd, ref Guid pgActionID, ref WINTRUST_DATA pWVTData);

    /// <summary>
    /// Sequential layout keeps the fields in the native order. Reordering or retyping a field would
    /// corrupt the data WinVerifyTrust reads.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WINTRUST_FILE_INFO
    {
        public uint cbStruct;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pcwszFilePath;
        public IntPtr hFile;
        public IntPtr pgKnownSubject;
    }

    /// <summary>
    /// Field order and widths must match the native WINTRUST_DATA. Note that pUnion holds the
    /// file-info pointer selected by dwUnionChoice.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WINTRUST_DATA
    {
        public uint cbStruct;
        public IntPtr pPolicyCallbackData;
        public IntPtr pSIPClientData;
        public uint dwUIChoice;
        public uint fdwRevocationChecks;
        public uint dwUnionChoice;
        public IntPtr pUnion;          // (WINTRUST_FILE_INFO* apuntado)
        public uint dwStateAction;
        public IntPtr hWVTStateData;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwszURLReference;
        public uint dwProvFlags;
        public uint dwUIContext;
    }

    // WINTRUST_DATA constants (wintrust.h)
    private const uint WTD_UI_NONE = 2;
    private const uint WTD_REVOKE_NONE = 0;
    private const uint WTD_CHOICE_FILE = 1;
    private const uint WTD_STATEACTION_IGNORE = 0;
    /// <summary>
    /// Passed in dwProvFlags, not fdwRevocationChecks.
    /// </summary>
    private const uint WTD_REVOCATION_CHECK_CHAIN = 0x00000040;
    private const uint WTD_UICONTEXT_EXECUTE = 0;

    // DOCUMENTED GUID: WINTRUST_ACTION_GENERIC_VERIFY_V2 (Microsoft policy para Authenticode)
    private static readonly Guid WINTRUST_ACTION_GENERIC_VERIFY_V2 =
        new Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE");
}
