/*
 * Runs a loop that waits for an update request, then either installs an installer that is already
 * downloaded or fetches a JSON manifest, checks it and downloads the installer it points to.
 * ExecuteAsync takes the first request, ProcesarPedido routes each request, and EsperarPedido
 * waits for the next one. ComprobarYDescargar checks the manifest fields, host, hash length,
 * versions and manifest signature before DescargarInstalador writes the file and verifies its
 * SHA-256. If the manifest signature is not Valida, the installer's Authenticode signer must also
 * match and pass WinVerifyTrust. Progress and failures go to the shared _estado, and
 * _claveVersionFallida remembers the last rejected download between rounds.
 */
using System.Diagnostics;
using System.Net.Http.Json;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;

internal class ServicioActualizacion : BackgroundService
{
    /// <summary>
    /// Only HTTPS URLs whose host equals this value exactly, ignoring case, are accepted; a
    /// subdomain fails the Equals comparison.
    /// </summary>
    private static readonly string DominioActualizacion = "github.com";
    /// <summary>
    /// The installer certificate's subject passes if it contains any one of these entries, ignoring
    /// case; the list is used only when the manifest signature is not Valida.
    /// </summary>
    private static readonly string[] SujetosAutenticode = { "Nodo Norte Software", "Radware LTD", "NODO NORTE SOFTWARE SAPI" };

    private readonly ILogger<ServicioActualizacion> _logger;
    private readonly IConfiguration _config;
    private readonly AppStateService _appState;
    private readonly ActualizacionesEstado _estado;
    private readonly string _url;
    /// <summary>
    /// Holds the "version:hash" key of the last download rejected by the integrity or signature
    /// checks. It lives only in memory, so a restart clears it, and each new rejection overwrites
    /// it.
    /// </summary>
    private string? _claveVersionFallida;

    /// <summary>
    /// VerificaFirmaAuthenticode treats only a return value of 0 as verified.
    /// </summary>
    [DllImport("wintrust.dll", EntryPoint = "WinVerifyTrust", ExactSpelling = true, CharSet = CharSet.Unicode)]
    private static extern int WinVerifyTrust(IntPtr hwnd, ref Guid pgActionID, ref WintrustData pWVTData);

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("Servicio de actualización iniciado. Manifiesto: {Url}", DominioActualizacion);
        // The first wait can last up to an hour; if nothing arrives, GetValueOrDefault yields the
        // enum's default value, which is not Instalar and so goes to ComprobarYDescargar, with
        // installation decided by comparing it to Automatico.
        var pedido = (await _estado.EsperarPedidoAsync(TimeSpan.FromMinutes(60), stoppingToken)).GetValueOrDefault();

        // ProcesarPedido handles every failure except cancellation on shutdown, so the loop keeps
        // running after errors.
        while (!stoppingToken.IsCancellationRequested)
        {
            await ProcesarPedido(pedido, stoppingToken);
            pedido = await EsperarPedido(stoppingToken);
        }
    }

    /// <summary>
    /// Instalar installs the recorded download; any other request checks and downloads, and
    /// installs at the end only when the request is Automatico. Failures become a message in
    /// _estado instead of an exception.
    /// </summary>
    private async Task ProcesarPedido(PedidoActualizacion pedido, CancellationToken stoppingToken)
    {
        try
        {
            if (pedido == PedidoActualizacion.Instalar)
                await InstalarDescargada(stoppingToken);
            else
                await ComprobarYDescargar(pedido == PedidoActualizacion.Automatico, stoppingToken);
        }
        catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested) { throw; }
        catch (HttpRequestException ex)
        {
            _logger.LogDebug("Actualización: no se pudo consultar el manifiesto ({Status}): {Msg}", ex.StatusCode, ex.Message);
            _estado.Fallo("No se pudo consultar la actualización");
        }
        catch (TaskCanceledException)
        {
            // Reached when the cancellation does not come from stoppingToken, for example an
            // HttpClient timeout; the filtered handler above rethrows only on shutdown.
            _logger.LogDebug("Actualización: tiempo de espera agotado al consultar el manifiesto");
            _estado.Fallo("Tiempo de espera agotado al consultar la actualización");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error inesperado en el ciclo de actualización");
            _estado.Fallo("Error inesperado durante la actualización");
        }
    }

    /// <summary>Espera hasta que llegue un pedido o la plataforma fuerce una comprobación; si no llega ninguno, devuelve una comprobación automática.</summary>
    private async Task<PedidoActualizacion> EsperarPedido(CancellationToken ct)
    {
        // Makes up to 60 waits of 60 seconds each, about an hour in all, and checks
        // ForceUpdateRequired after each wait, so a forced check starts within about a minute.
        for (int intento = 0; intento < 60 && !ct.IsCancellationRequested; intento++)
        {
            var pedido = await _estado.EsperarPedidoAsync(TimeSpan.FromSeconds(60), ct);
            if (pedido != null) return pedido.Value;
            if (_appState.ForceUpdateRequired)   // solicitud forzada: no esperar al siguiente ciclo
            {
                _logger.LogDebug("Comprobación forzada solicitada por la plataforma; reanudando de inmediato");
                return PedidoActualizacion.Automatico;
            }
        }
        // Both the end of the hour and a cancellation return Automatico; on cancellation the loop
        // condition in ExecuteAsync then exits.
        return PedidoActualizacion.Automatico;
    }

    /// <summary>
    /// Each rejection reports its reason through _estado.Fallo and returns; network and timeout
    /// errors are thrown to ProcesarPedido.
    /// </summary>
    private async Task ComprobarYDescargar(bool instalarAlTerminar, CancellationToken stoppingToken)
    {
        _logger.LogInformation("Comprobando actualizaciones en: {Url}", _url);
        _estado.Revisando();

        // The same client is passed to DescargarInstalador, so its 60-minute timeout also covers
        // the installer download, and it is disposed when this method returns.
        using var httpClient = new HttpClient();
        httpClient.Timeout = TimeSpan.FromMinutes(60);
        // Non-success status codes throw HttpRequestException and timeouts throw
        // TaskCanceledException, both handled in ProcesarPedido; malformed JSON reaches its
        // general handler.
        var info = await httpClient.GetFromJsonAsync<UpdateVersionInfo>(_url, stoppingToken);

        if (info == null || string.IsNullOrWhiteSpace(info.Version) || string.IsNullOrWhiteSpace(info.Url))
        {
            _logger.LogInformation("Manifiesto inválido o vacío");
            _estado.Fallo("Manifiesto de actualización inválido");
            return;
        }

        if (!Uri.TryCreate(info.Url, UriKind.Absolute, out var uriDescarga))
        {
            _logger.LogError("URL de descarga inválida en el manifiesto: {Url}", info.Url);
            _estado.Fallo("URL de descarga inválida");
            return;
        }

        if (!uriDescarga.Host.Equals(DominioActualizacion, StringComparison.OrdinalIgnoreCase) || uriDescarga.Scheme != "https")
        {
            _logger.LogWarning("URL de descarga fuera del dominio permitido: {Url} (host {Host})", info.Url, uriDescarga.Host);
            _estado.Fallo("URL de descarga no permitida");
            return;
        }

        // Only the length is checked here, 64 characters for a hex SHA-256; content that is not
        // hex can never equal the computed lowercase hex later.
        if (string.IsNullOrWhiteSpace(info.Sha256) || info.Sha256.Length != 64)
        {
            _logger.LogWarning("Manifiesto sin Sha256 válido (longitud {Len}); se requiere hash para aceptar la actualización", info.Sha256?.Length ?? 0);
            _estado.Fallo("Actualización rechazada: sin firma de integridad");
            return;
        }

        string versionActual = _estado.VersionInstalada;
        // Both values must parse with Version.TryParse: "2.1.0" parses, while "v2.1" or
        // "2.1.0-beta" do not and end the check.
        if (!Version.TryParse(versionActual, out var current) || !Version.TryParse(info.Version, out var newVersion))
        {
            _logger.LogDebug("No se puede comparar versiones: actual={Actual}, nueva={Nueva}", versionActual, info.Version);
            _estado.Fallo("No se pudieron comparar las versiones");
            return;
        }

        // An equal or older manifest version counts as up to date; for example, installed 2.1.0
        // and manifest 2.1.0 report AlDia.
        if (newVersion <= current)
        {
            _logger.LogInformation("Ya está instalada la versión {Actual} (manifiesto: {Nueva})", current, newVersion);
            _estado.AlDia(info.Version);
            return;
        }

        // This is the manifest's declared hash, lowercased, not a value computed from any file; it
        // is the expected hash and part of the failure key.
        var computedHash = info.Sha256.ToLowerInvariant();
        // The signature check covers version, URL, hash and Firma. Only Invalida stops here, and
        // any result other than Valida leads to the Authenticode check after download.
        var manifiesto = ManifiestoActualizacion.Verificar(info.Version, info.Url, info.Sha256, info.Firma, SynoBex.Services.LicenseService.VerifyServerSignature);
        if (manifiesto == ManifiestoActualizacion.Resultado.Invalida)
        {
            _logger.LogWarning("Manifiesto {Ver} con firma digital INVÁLIDA: no se descargará", info.Version);
            _estado.Fallo("Firma de la actualización inválida");
            return;
        }

        // La clave combina versión y hash: un payload distinto de la misma versión se vuelve a intentar.
        string claveVersion = info.Version + ":" + computedHash;
        // The same version with the same hash is not downloaded again until a different download
        // fails or the service restarts.
        if (claveVersion == _claveVersionFallida)
        {
            _logger.LogInformation("Omitiendo versión {Version} (instalación anterior falló validación)", newVersion);
            _estado.Fallo("La versión " + info.Version + " falló la validación en un intento anterior");
            return;
        }

        string? installerPath = null;
        var pendiente = _estado.DescargaLista(info.Version);
        // An earlier download is reused only if its recorded hash equals the declared one and the
        // file still exists; InstalarActualizacion checks the hash again before running it.
        if (pendiente != null && pendiente.Value.Sha256 == computedHash
            && File.Exists(pendiente.Value.Ruta)) installerPath = pendiente.Value.Ruta;   // instalador ya descargado con el mismo hash
        else
            installerPath = await DescargarInstalador(httpClient, info.Url, info.Version, newVersion, computedHash, manifiesto, claveVersion, stoppingToken);

        // A null path means DescargarInstalador has already reported the failure and deleted the
        // file.
        if (installerPath == null) return;
        // Recording the ready installer lets a later Instalar request find it through
        // ParaInstalar.
        _estado.Lista(info.Version, installerPath, computedHash);

        if (instalarAlTerminar)
            await InstalarActualizacion(info.Version, installerPath, computedHash, stoppingToken);
        else
            _logger.LogInformation("Nueva versión {Version} lista; se instalará al actualizar/reiniciar con el técnico", newVersion);
    }

    // Instala la actualización ya descargada, si la hay.
    private async Task InstalarDescargada(CancellationToken stoppingToken)
    {
        // Returns the recorded version, path and hash, or null when no download is ready.
        var listo = _estado.ParaInstalar();
        if (listo == null) { _estado.Fallo("No hay ninguna actualización descargada"); return; }
        await InstalarActualizacion(listo.Value.Version, listo.Value.Ruta, listo.Value.Sha256, stoppingToken);
    }

    // Devuelve la ruta del instalador listo, o null si la descarga/verificación falló (en cuyo caso ya se registró el error en _estado y se borró la descarga).
    private async Task<string?> DescargarInstalador(HttpClient httpClient, string url, string version, Version newVersion, string sha, ManifiestoActualizacion.Resultado manifiesto, string claveVersion, CancellationToken stoppingToken)
    {
        _logger.LogInformation("Descargando Hub Updater {Version}", newVersion);
        _estado.Descargando(version);

        string installerPath;
        try
        {
            // The file goes into the roaming application data folder, under a name built from the
            // parsed version, so each version gets its own file.
            var tempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            installerPath = Path.Combine(tempPath, $"HubUpdaterSetup-{newVersion}.exe");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al crear ruta temporal para actualización");
            _estado.Fallo("No se pudo preparar la descarga");
            return null;
        }

        try
        {
            // ResponseHeadersRead streams the body straight into the file instead of buffering it,
            // and EnsureSuccessStatusCode turns a non-2xx status into an exception that the
            // handlers below catch.
            using var response = await httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, stoppingToken);
            response.EnsureSuccessStatusCode();

            // CreateNew throws if a file with this name already exists, and that failure is
            // handled below as a download error.
            await using var fs = new FileStream(installerPath, FileMode.CreateNew, FileAccess.Write, FileShare.None);
            await response.Content.CopyToAsync(fs, stoppingToken);
        }
        catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
        {
            // The partial file is removed before rethrowing, so a shutdown leaves no incomplete
            // installer.
            BorrarSeguro(installerPath);
            throw;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error durante la descarga de la actualización");
            BorrarSeguro(installerPath);
            _estado.Fallo("No se pudo descargar la actualización " + version + ".");
            return null;
        }

        try
        {
            // A mismatch marks the key as failed, while an I/O error during hashing goes to the
            // catch below without marking it.
            if (!VerificaSha256(installerPath, sha, out var downloadedHash))
            {
                // Only the first 32 hex characters of each hash are logged.
                _logger.LogWarning("Hash SHA256 no coincide. Esperado={Esperado}, Calculado={Calculado}", sha.Substring(0, 32) + "...", downloadedHash.Substring(0, 32) + "...");
                BorrarSeguro(installerPath);
                _claveVersionFallida = claveVersion;
                _estado.Fallo("La versión " + version + " no superó la verificación de integridad");
                return null;
            }
            _logger.LogInformation("Hash SHA256 verificado: {Hash}", downloadedHash[..32]);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al calcular hash SHA256 de la descarga");
            BorrarSeguro(installerPath);
            _estado.Fallo("Error al verificar la integridad");
            return null;
        }

        // A Valida manifest signature covers the declared hash that the file has just matched, so
        // the Authenticode check is skipped; otherwise the signer must be checked.
        if (manifiesto == ManifiestoActualizacion.Resultado.Valida)
        {
            _logger.LogInformation("Firma ECDSA del manifiesto validada");
        }
        else
        {
            try
            {
                // CreateFromSignedFile reads the embedded signer certificate and throws
                // CryptographicException for an unsigned file, which is handled below.
                var cert = new X509Certificate2(X509Certificate.CreateFromSignedFile(installerPath));
                string subject = cert.Subject ?? "";
                // This is a substring test: a subject such as "CN=..., O=..." passes if any entry
                // appears anywhere in it.
                bool matches = SujetosAutenticode.Any(s => subject.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0);

                if (!matches)
                {
                    _logger.LogWarning("El firmante del ejecutable ({Subject}) no es el esperado ({Esperado})", subject, string.Join(", ", SujetosAutenticode));
                    BorrarSeguro(installerPath);
                    _claveVersionFallida = claveVersion;
                    _estado.Fallo("No se pudo validar la actualización");
                    return null;
                }

                // The subject test only reads the certificate; WinVerifyTrust also checks that the
                // signature matches the file's contents and that its chain is trusted.
                if (!VerificaFirmaAuthenticode(installerPath))
                {
                    _logger.LogWarning("Ejecutable firmado pero su firma no incluye el hash declarado: {Ruta}", installerPath);
                    BorrarSeguro(installerPath);
                    _claveVersionFallida = claveVersion;
                    _estado.Fallo("No se pudo validar la actualización");
                    return null;
                }

                _logger.LogInformation("Certificado y hash del instalador validados como {Subject} ({Thumbprint})", subject, cert.Thumbprint);
            }
            catch (CryptographicException ex)
            {
                _logger.LogInformation(ex, "Ejecutable sin firma digital o certificado ilegible; se valida únicamente por hash SHA256");
                // An unsigned file or an unreadable certificate is rejected and its key marked,
                // like the other signature failures.
                BorrarSeguro(installerPath);
                _claveVersionFallida = claveVersion;
                _estado.Fallo("No se pudo validar la actualización");
                return null;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "No se pudo verificar la firma digital de la actualización");
                BorrarSeguro(installerPath);
                _claveVersionFallida = claveVersion;
                _estado.Fallo("No se pudo validar la actualización");
                return null;
            }
        }

        return installerPath;
    }

    // Calcula el SHA-256 del archivo y lo compara en tiempo constante con el esperado.
    private static bool VerificaSha256(string ruta, string esperadoHex, out string calculadoHex)
    {
        using var fs = File.OpenRead(ruta);
        using var sha = SHA256.Create();
        calculadoHex = Convert.ToHexString(sha.ComputeHash(fs)).ToLowerInvariant();
        // Both sides are lowercase hex encoded as UTF-8; FixedTimeEquals returns false for
        // different lengths, and for equal lengths its timing does not depend on where the bytes
        // differ.
        return CryptographicOperations.FixedTimeEquals(Encoding.UTF8.GetBytes(calculadoHex), Encoding.UTF8.GetBytes(esperadoHex.ToLowerInvariant()));
    }

    // Borrado tolerante a fallos: un error de IO/acceso no interrumpe la rutina de actualización.
    private static void BorrarSeguro(string path)
    {
        try { if (File.Exists(path)) File.Delete(path); } catch { }
    }

    // Comprueba con WinVerifyTrust que la firma Authenticode del archivo sea válida y de confianza.
    private static bool VerificaFirmaAuthenticode(string filePath)
    {
        // WintrustData.pFile takes a pointer, so this structure is copied into unmanaged memory,
        // which the finally block frees.
        var fileInfo = new WintrustFileInfo
        {
            cbStruct = (uint)Marshal.SizeOf(typeof(WintrustFileInfo)),
            pcwszFilePath = filePath,
            hFile = IntPtr.Zero,
            pgKnownSubject = IntPtr.Zero
        };
        IntPtr punteroArchivo = Marshal.AllocHGlobal(Marshal.SizeOf(fileInfo));
        try
        {
            Marshal.StructureToPtr(fileInfo, punteroArchivo, false);
            var data = new WintrustData
            {
                cbStruct = (uint)Marshal.SizeOf(typeof(WintrustData)),
                pPolicyCallbackData = IntPtr.Zero,
                pSIPClientData = IntPtr.Zero,
                dwUIChoice = 2,            // WTD_UI_NONE
                fdwRevocationChecks = 0,   // WTD_REVOKE_NONE
                dwUnionChoice = 1,         // WTD_CHOICE_FILE
                pFile = punteroArchivo,
                dwStateAction = 0,
                hWVTStateData = IntPtr.Zero,
                pwszURLReference = null,
                dwProvFlags = 64,          // WTD_REVOCATION_CHECK_CHAIN
                dwUIContext = 0
            };
            // The action identifier is passed by reference, as WinVerifyTrust requires, and it
            // selects the verification policy.
            var accion = new Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE");
            // Any nonzero status, including for an unsigned or untrusted file, returns false.
            return WinVerifyTrust(IntPtr.Zero, ref accion, ref data) == 0;
        }
        finally
        {
            Marshal.FreeHGlobal(punteroArchivo);
        }
    }

    /// <summary>
    /// The hash is checked again right before launch, so a file changed since it was downloaded is
    /// deleted rather than run.
    /// </summary>
    private async Task InstalarActualizacion(string version, string ruta, string sha, CancellationToken stoppingToken)
    {
        if (!File.Exists(ruta) || !VerificaSha256(ruta, sha, out _))
        {
            _logger.LogWarning("Instalador ausente o con hash inválido: {Version}", version);
            BorrarSeguro(ruta);   // también se borra el archivo corrupto, no solo en la validación de descarga
            _estado.Fallo("La actualización descargada no es válida");
            return;
        }

        _estado.Instalando(version);
        _logger.LogInformation("Instalando actualización");
        // With UseShellExecute, the "runas" verb asks Windows to start the installer elevated; the
        // arguments are the switches for a silent install that closes and restarts running
        // applications without rebooting.
        var psi = new ProcessStartInfo
        {
            FileName = ruta,
            Arguments = "/VERYSILENT /CLOSEAPPLICATIONS /FORCECLOSEAPPLICATIONS /RESTARTAPPLICATIONS /SUPPRESSMSGBOXES /NORESTART",
            UseShellExecute = true,
            Verb = "runas"
        };

        try
        {
            // Process.Start does not wait for the installer; if the process cannot start,
            // including when elevation is declined, it throws and the error is reported below.
            Process.Start(psi);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "No se pudo iniciar el instalador");
            _estado.Fallo("No se pudo iniciar el instalador");
            return;
        }

        _logger.LogDebug("Instalador de Hub Updater lanzado; se espera a que complete la actualización");
        // After five seconds the whole process exits with code 0; if the service stops during the
        // delay, the cancellation propagates and the exit is skipped.
        await Task.Delay(5000, stoppingToken);
        Environment.Exit(0);
    }

    /// <summary>
    /// Sequential Unicode layout matching the native file-info structure WinVerifyTrust reads; the
    /// field order must not change, and cbStruct is filled from Marshal.SizeOf.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WintrustFileInfo
    {
        public uint cbStruct;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pcwszFilePath;
        public IntPtr hFile;
        public IntPtr pgKnownSubject;
    }

    /// <summary>
    /// Mirrors the native trust-data structure field for field, so order and types must stay as
    /// they are; pFile carries the file-info pointer chosen by dwUnionChoice.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct WintrustData
    {
        public uint cbStruct;
        public IntPtr pPolicyCallbackData;
        public IntPtr pSIPClientData;
        public uint dwUIChoice;
        public uint fdwRevocationChecks;
        public uint dwUnionChoice;
        public IntPtr pFile;
        public uint dwStateAction;
        public IntPtr hWVTStateData;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string? pwszURLReference;
        public uint dwProvFlags;
        public uint dwUIContext;
    }
}
