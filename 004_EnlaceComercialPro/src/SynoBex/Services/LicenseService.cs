/*
 * Identifies the machine with a SHA-256-derived HWID and exchanges JSON with a remote licensing
 * API. Each signed response becomes a LicenseInfo held in _cachedLicense. Validate, activate,
 * trial, register and verify all post machine details, then run the body through
 * ProcesarRespuestaServidor. That method checks the ECDSA signature against the embedded key and
 * checks the HWID. Accepted bodies are stored in license.bin, encrypted with Data Protection.
 * LeerTokenLocal re-verifies that file so ValidateLicenseAsync can fall back to it offline until
 * RefreshBy, and module assets are decrypted with per-module AES keys taken from the cached
 * license.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Dapper;
using Microsoft.AspNetCore.DataProtection;

namespace SynoBex.Services;

using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

internal partial class LicenseService : ILicenseService
{
    /// <summary>
    /// Supplies the API base URL, product name, the SqlServer connection string and the admin key;
    /// the admin key is looked up on every request rather than stored in a field.
    /// </summary>
    private readonly IConfiguration _config;
    private readonly IHttpClientFactory _httpFactory;
    private readonly ILogger<LicenseService> _logger;
    /// <summary>
    /// Created with the purpose "CalteTia.License.v1"; license.bin can only be unprotected by a
    /// protector with the same purpose and key ring, so changing that string makes existing token
    /// files unreadable.
    /// </summary>
    private readonly IDataProtector _protector;

    // La public key ECDSA está embebida en el binario; no se lee de la configuración.
    // Formato: SubjectPublicKeyInfo X.509, base64 (DER subject public key info)
    private const string EMBEDDED_PUBLIC_KEY_B64 =
        "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEVPgBHim4lRr10fpPbjfYqOaXHHGHL3PWsX9HE3gl8Z49QYrWf8UQfXrr+ecBeawxe0xDvVbZjPwAcgUjNZLyKw==";

    // ══════════════════════════════════════════════════════════════════════════
    // Deduplica las notificaciones de módulo faltante en una sesión: cada
    // módulo avisa UNA sola vez aunque se intente decrypt en cada request.
    // ══════════════════════════════════════════════════════════════════════════
    private static readonly ConcurrentDictionary<string, byte> _moduloFaltanteAvisado = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Módulos exclusivos de distribuidor. Su estado se reporta en GetModulesStatus.
    /// </summary>
    private static readonly string[] _modulosDistribuidor = new[]
    {
        "DistribuidorService",
        "Distribuidor_Installer",
        "Distribuidor_Captura"
    };

    /// <summary>
    /// Current license shared by every public method. Validate, activate, trial and register
    /// replace it; decryption and GetModulesStatus only read it. The constructor sets it to a fresh
    /// LicenseInfo, so it starts non-null.
    /// </summary>
    private LicenseInfo? _cachedLicense;
    /// <summary>
    /// Full path of license.bin, fixed once in the constructor and used by both the writer and the
    /// readers.
    /// </summary>
    private readonly string  _tokenFile;
    /// <summary>
    /// Endpoint paths such as /validate are appended to this value as-is; only the /health probe
    /// trims a trailing slash first.
    /// </summary>
    private readonly string  _apiUrl;
    /// <summary>
    /// Product name sent as "product" in every request body.
    /// </summary>
    private readonly string  _producto;

    // Nombres de adaptadores virtuales/de red a ignorar para la MAC del hwid estable
    private static readonly string[] _adaptadoresVirtuales = new[]
    {
        "vmware", "virtualbox", "hyper-v", "virtual", "vethernet",
        "wsl", "hamachi", "zerotier", "tailscale", "wireguard", "tap-",
        "vpn", "docker", "bluetooth", "npcap", "teredo", "isatap",
        "openvpn", "fortinet", "anyconnect", "loopback"
    };

    /// <summary>
    /// Resolves configuration and picks a writable folder for license.bin; throws if neither
    /// candidate folder can be created.
    /// </summary>
    public LicenseService(
        IConfiguration config,
        IHttpClientFactory httpFactory,
        ILogger<LicenseService> logger,
        IDataProtectionProvider provider)
    {
        _config     = config;
        // Falls back to a built-in URL when the setting is absent, so the IsNullOrEmpty guards
        // elsewhere only trigger for an explicitly empty value.
        _apiUrl     = config["LicenseApi:BaseUrl"]
                      ?? "https://licencias.example/api/license";
        _httpFactory = httpFactory;
        _logger      = logger;
        _protector   = provider.CreateProtector("CalteTia.License.v1");
        _cachedLicense = new LicenseInfo();

        // Carpeta del token en %LOCALAPPDATA%; si no se puede escribir ahí, %PROGRAMDATA%
        string carpeta;
        // Writing and deleting a dummy file proves write access; the folder merely existing would
        // not guarantee that the token can be saved later.
        try
        {
            var localApp = Environment.GetFolderPath(
                Environment.SpecialFolder.LocalApplicationData);
            var dir = System.IO.Path.Combine(localApp, "CalteTia", "License");
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
            var prueba = System.IO.Path.Combine(dir, ".write-test");
            System.IO.File.WriteAllText(prueba, "");
            System.IO.File.Delete(prueba);
            carpeta = dir;
        }
        catch
        {
            // Any failure in the per-user folder lands here. The fallback folder sits under a
            // different top-level name, so a token written in one location is not read from the
            // other.
            var programData = Environment.GetFolderPath(
                Environment.SpecialFolder.CommonApplicationData);
            carpeta = System.IO.Path.Combine(programData, "SynoBex", "License");
            if (!Directory.Exists(carpeta)) Directory.CreateDirectory(carpeta);
        }
        _tokenFile = System.IO.Path.Combine(carpeta, "license.bin");
        _producto  = config["LicenseApi:Product"] ?? "SynoBex";
    }

    // ══════════════════════════════════════════════════════════════════════════
    // HWID
    //
    // Orden de preferencia:
    //   1. UUID del equipo (WMI Win32_ComputerSystemProduct)
    //   2. SerialNumber de la motherboard (WMI Win32_BaseBoard)
    //   3. MAC address (fallback)
    // ══════════════════════════════════════════════════════════════════════════

    public string GetHWID()
    {
        // Passes the MAC of the active adapter, but GenerarHwidDeMac only uses it when both WMI
        // identifiers are rejected. If anything throws, the HWID is derived from machine and user
        // names instead, so it changes when a different Windows user runs the process.
        try
        {
            var mac = ObtenerMacActiva();
            return GenerarHwidDeMac(mac);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "⚠️ Error al generar HWID estable");
            var fallback = Environment.MachineName + "-" + Environment.UserName + "-FALLBACK";
            using var sha = SHA256.Create();
            // Convert.ToHexString already yields uppercase hex with no dashes; the first 16
            // characters are kept.
            var hash = Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(fallback)))
                        .Replace("-", "").Substring(0, 16);
            // Splits 16 hex characters into four groups, e.g. 0123456789ABCDEF becomes
            // HWID-0123-4567-89AB-CDEF.
            return $"HWID-{hash.Substring(0, 4)}-{hash.Substring(4, 4)}-{hash.Substring(8, 4)}-{hash.Substring(12, 4)}";
        }
    }

    /// <summary>HWID calculado con la MAC física estable (ignora adaptadores virtuales).</summary>
    private string ObtenerHwidEstable()
    {
        // Same derivation as GetHWID but fed the deterministic MAC. Because UUID and board serial
        // take precedence, the two values differ only when both WMI reads are rejected; it is sent
        // as hwidStable next to hwid.
        try
        {
            return GenerarHwidDeMac(ObtenerMacEstable());
        }
        catch
        {
            // Sentinel returned on any exception, so callers always get a string.
            return "HWID-ERROR";
        }
    }

    /// <summary>
    /// Calcula el SHA256 → HWID-XXXX-XXXX-XXXX-XXXX.
    /// </summary>
    private string GenerarHwidDeMac(string macAddress)
    {
        // The MAC argument matters only if both this UUID and the board serial fail EsHwidValido.
        var biosUuid = LeerWmiSafe("Win32_ComputerSystemProduct", "UUID");

        // The source tag is hashed with the value, so the same string coming from the UUID or the
        // board serial yields different HWIDs.
        string input;
        if (EsHwidValido(biosUuid))
            input = $"HWID-UUID|{biosUuid.Trim().ToUpperInvariant()}";
        else
        {
            var moboSerial = LeerWmiSafe("Win32_BaseBoard", "SerialNumber");
            if (EsHwidValido(moboSerial))
                input = $"HWID-MB|{moboSerial.Trim().ToUpperInvariant()}";
            else
            {
                input = $"HWID-AUTO|{(string.IsNullOrWhiteSpace(macAddress) ? "SIN_MAC" : macAddress.Trim().ToUpperInvariant())}";
            }
        }

        // SHA-256 gives 64 hex characters; only the first 16 (64 bits) survive into the HWID.
        using var sha = SHA256.Create();
        var hash = Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(input)))
                    .Replace("-", "").Substring(0, 16).ToUpper();

        // Formatear como XXXX-XXXX-XXXX-XXXX
        return $"HWID-{hash.Substring(0, 4)}-{hash.Substring(4, 4)}-{hash.Substring(8, 4)}-{hash.Substring(12, 4)}";
    }

    /// <summary>
    /// Descarta identificadores vacíos, genéricos del OEM, muy cortos o formados
    /// solo por ceros o por 'f'.
    /// </summary>
    private static bool EsHwidValido(string? s)
    {
        // Null, empty or whitespace input is rejected before any trimming.
        if (string.IsNullOrWhiteSpace(s)) return false;
        var limpio = s.Trim();
        var lower  = limpio.ToLowerInvariant();
        var invalidos = new[]
        {
            "to be filled by o.e.m.", "default string", "none", "system serial number",
            "0", "not applicable", "not specified", "n/a", "unknown", "oem",
            "123456789", "base board serial number", "chassis serial number"
        };
        // Exact, case-insensitive match against known placeholder strings; a value merely
        // containing one of them still passes.
        if (invalidos.Contains(lower)) return false;
        // Length is checked after trimming, so "  ab  " (two characters) is rejected.
        if (limpio.Length < 4) return false;
        var sinGuiones = lower.Replace("-", "");
        // Dashes are removed first, so an all-zero UUID such as
        // 00000000-0000-0000-0000-000000000000 or an all-F one is rejected.
        if (sinGuiones.All(c => c == '0') || sinGuiones.All(c => c == 'f')) return false;
        return true;
    }

    /// <summary>
    /// Lee una property de una WMI class. Devuelve el valor por defecto si falla.
    /// </summary>
    private string LeerWmiSafe(string wmiClass, string property)
    {
        try
        {
            // Returns the first non-empty value across all instances of the class; any WMI
            // exception is logged at debug level and swallowed.
            using var searcher = new System.Management.ManagementObjectSearcher($"SELECT {property} FROM {wmiClass}");
            foreach (System.Management.ManagementBaseObject obj in searcher.Get())
            {
                var val = obj[property]?.ToString()?.Trim();
                if (!string.IsNullOrEmpty(val) && val != "To be filled by O.E.M.")
                    return val;
            }
        }
        catch (Exception ex)
        {
            _logger.LogDebug(ex, "[Hwid] WMI {Wmi}.{Prop} falló", wmiClass, property);
        }
        return "SIN_IP";
    }

    private string ObtenerMacActiva()
    {
        try
        {
            // Picks the fastest adapter that is up and is neither loopback nor tunnel. Virtual
            // adapters are not excluded here, and the choice can change as adapters connect or
            // disconnect.
            var nic = NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.OperationalStatus == OperationalStatus.Up &&
                            n.NetworkInterfaceType != NetworkInterfaceType.Loopback &&
                            n.NetworkInterfaceType != NetworkInterfaceType.Tunnel)
                .OrderByDescending(n => n.Speed)
                .FirstOrDefault();
            // PhysicalAddress.ToString yields 12 hex digits without separators, or "SIN_MAC" when
            // no adapter qualifies.
            return nic?.GetPhysicalAddress().ToString() ?? "SIN_MAC";
        }
        catch { return "SIN_MAC"; }
    }

    /// <summary>MAC física determinística: excluye adaptadores virtuales y toma la menor en orden ordinal.</summary>
    private string ObtenerMacEstable()
    {
        try
        {
            // Operational status is ignored, so a disconnected physical NIC still counts. Adapters
            // whose name or description contains any entry of _adaptadoresVirtuales are dropped,
            // and so are empty, short or all-zero addresses. The smallest remaining address in
            // ordinal order is returned, which keeps the result independent of enumeration order.
            return NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.NetworkInterfaceType != NetworkInterfaceType.Loopback &&
                            n.NetworkInterfaceType != NetworkInterfaceType.Tunnel)
                .Where(n =>
                {
                    var desc   = (n.Description ?? string.Empty).ToLowerInvariant();
                    var nombre = (n.Name ?? string.Empty).ToLowerInvariant();
                    return !_adaptadoresVirtuales.Any(v => desc.Contains(v) || nombre.Contains(v));
                })
                .Select(n => n.GetPhysicalAddress().ToString())
                .Where(m => !string.IsNullOrEmpty(m) && m.Length >= 12 && m != "000000000000")
                .Distinct()
                .OrderBy(m => m, StringComparer.Ordinal)
                .FirstOrDefault() ?? "SIN_MAC";
        }
        catch { return "SIN_MAC"; }
    }

    private string ObtenerIpLocal()
    {
        try
        {
            foreach (var addr in Dns.GetHostEntry(Dns.GetHostName()).AddressList)
            {
                if (addr.AddressFamily == AddressFamily.InterNetwork)
                    return addr.ToString();
            }
            return "127.0.0.1";
        }
        catch { return "127.0.0.1"; }
    }

    // ══════════════════════════════════════════════════════════════════════════
    // VALIDACIÓN
    // ══════════════════════════════════════════════════════════════════════════

    /// <summary>
    /// Valida la licencia contra el servidor. Si el servidor no es alcanzable o falla,
    /// usa la licencia en memoria o el token local mientras no haya pasado su RefreshBy.
    /// </summary>
    public async Task<LicenseInfo> ValidateLicenseAsync()
    {
        // Order of steps: verify the local token, probe connectivity, post /validate, then fall
        // back to the cached or local license, and finally an invalid result.
        var hwid = GetHWID();
        // Re-verified with failFastOnTamper false, so a tampered file yields null instead of
        // ending the process.
        var local = LeerTokenLocal();
        if (local != null && local.IsValid) {
            // The local token replaces the cache only when the cache has no module payloads, so a
            // richer license obtained earlier in the process is kept.
            if (_cachedLicense == null ||
                _cachedLicense.ModulePayloads == null ||
                _cachedLicense.ModulePayloads.Count == 0) {
                _cachedLicense = local;
            }
        }

        try
        {
            if (!string.IsNullOrEmpty(_apiUrl))
            {
                // Sondeo de conectividad: HTTP al servidor y, si falla, TCP a un host público.
                var alcanzable = false;
                var falloHttp = false;
                try
                {
                    // Any HTTP response, even 404 or 500, counts as reachable; only exceptions
                    // such as timeout, DNS failure or refused connection fall through to the TCP
                    // probe.
                    using var probe = new HttpClient { Timeout = TimeSpan.FromSeconds(5) };
                    using var respuesta = await probe.GetAsync(_apiUrl.TrimEnd('/') + "/health",
                        HttpCompletionOption.ResponseHeadersRead);
                    alcanzable = true;
                }
                catch
                {
                    falloHttp = true;
                }

                if (falloHttp)
                {
                    try
                    {
                        // Races a TCP connect on port 443 against a 3-second delay. A win here
                        // shows only general internet access, so the /validate call below may
                        // still fail and end in the catch.
                        using var tcp = new TcpClient();
                        var conexion = tcp.ConnectAsync("1.1.1.1", 443);
                        if (await Task.WhenAny(conexion, Task.Delay(3000)) == conexion && tcp.Connected)
                            alcanzable = true;
                    }
                    catch
                    {
                        alcanzable = false;
                    }
                }

                // Offline branch: the cache is returned only if valid and within RefreshBy; the
                // local token counts only if it was copied into the cache above.
                if (!alcanzable)
                {
                    _logger.LogWarning("Servidor de licencias inalcanzable");
                    if (_cachedLicense != null && _cachedLicense.IsValid && VigenteSinConexion(_cachedLicense))
                        return _cachedLicense;

                    return new LicenseInfo
                    {
                        IsValid = false,
                        HWID    = hwid,
                        ApiUrl  = _apiUrl,
                        Message = "Sin conexión con el servidor de licencias. No se puede validar la licencia."
                    };
                }

                var client = _httpFactory.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(8);

                // Company data and public IP are gathered on each validation; their failures give
                // empty strings or "SIN_IP" rather than exceptions.
                var empresa = await ObtenerDatosEmpresaAsync();
                var ip = await ObtenerIPPublicaAsync();

                // licenseKey comes from the cache, which after a restart is filled from the local
                // token.
                var json = JsonSerializer.Serialize(new
                {
                    hwid          = hwid,
                    hwidStable    = ObtenerHwidEstable(),
                    licenseKey    = _cachedLicense?.LicenseKey,
                    product       = _producto,
                    clientVersion = typeof(LicenseService).Assembly.GetName().Version?.ToString(3) ?? "1.0.3",
                    registro      = 1,
                    rfc           = empresa.Rfc,
                    companyName   = empresa.RazonSocial,
                    macAddress    = ObtenerMacActiva(),
                    ipAddress     = ObtenerIpLocal(),
                    publicIp      = ip,
                    lastCheckIn   = DateTime.UtcNow,
                    uso           = ModuleOrchestrator.Instance?.UsoPorSistema(),
                    machineInfo   = new
                    {
                        hostname = Environment.MachineName,
                        os       = Environment.OSVersion.ToString(),
                        user     = Environment.UserName,
                        mac      = ObtenerMacActiva(),
                        ip       = ObtenerIpLocal(),
                        publicIp = ip
                    }
                });

                var content = new StringContent(json, Encoding.UTF8, "application/json");
                var adminKey = _config["LicenseApi:AdminKey"];
                AddAdminKeyHeader(content, json, adminKey);

                // A non-success status is not logged; execution leaves the try and goes to the
                // fallback below.
                var response = await client.PostAsync($"{_apiUrl}/validate", content);

                if (response.IsSuccessStatusCode)
                {
                    var body = await response.Content.ReadAsStringAsync();
                    // The processed result replaces the cache even when invalid, and the raw body
                    // is saved whatever its validity. LeerTokenLocal verifies it again on the next
                    // read.
                    _cachedLicense = ProcesarRespuestaServidor(body, hwid);
                    GuardarToken(body);
                    return _cachedLicense;
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning("⚠️ Error al contactar servidor de licencias: {Error}", ex.Message);
        }

        // Prefers the cache, then the local token. VigenteSinConexion also sets IsValid to false
        // on whichever license it rejects.
        var respaldo = _cachedLicense != null && _cachedLicense.IsValid && VigenteSinConexion(_cachedLicense)
            ? _cachedLicense
            : local != null && local.IsValid && VigenteSinConexion(local) ? local : null;
        if (respaldo != null)
        {
            _logger.LogWarning("Usando licencia local mientras no se pueda validar en línea");
            return respaldo;
        }

        // Replacing the cache with an invalid license makes later TryDecryptModuleAsset calls fail
        // until a validation succeeds.
        _cachedLicense = new LicenseInfo
        {
            IsValid = false,
            HWID    = hwid,
            ApiUrl  = _apiUrl,
            Message = "Servicio de licencias inaccesible o respuesta inválida"
        };
        return _cachedLicense;
    }

    /// <summary>
    /// Makes no network call; reflects whatever the last validate, activate, trial or register left
    /// in memory.
    /// </summary>
    public LicenseInfo? GetCachedLicense()
    {
        return _cachedLicense;
    }

    /// <summary>
    /// Una licencia sin conexión sigue vigente hasta su RefreshBy; pasado ese punto
    /// se invalida y exige revalidación en línea.
    /// </summary>
    private bool VigenteSinConexion(LicenseInfo l)
    {
        // A license without RefreshBy may stay in use offline without limit.
        if (!l.RefreshBy.HasValue) return true;
        if (DateTime.UtcNow <= l.RefreshBy.Value) return true;

        // Mutates the license passed in. For example, with RefreshBy at 10:00 UTC and the clock at
        // 10:01 UTC, it becomes invalid with a message showing LastValidated in local time.
        l.IsValid = false;
        l.Message = "La licencia requiere validación en línea. Última validación: "
                    + l.LastValidated.ToLocalTime().ToString("yyyy-MM-dd HH:mm")
                    + ". Conecte el cliente a internet y vuelva a intentar.";
        return false;
    }

    /// <summary>
    /// Pide al servidor de licencias refrescar el Sync Bridge.
    /// </summary>
    public async Task RefreshBridgeAsync()
    {
        try
        {
            // The response status is not inspected: any completed request is logged as refreshed,
            // and only exceptions are logged as failures.
            if (string.IsNullOrEmpty(_apiUrl)) return;
            var httpClient = _httpFactory.CreateClient();
            httpClient.Timeout = TimeSpan.FromSeconds(10);

            var req = new StringContent("{}", Encoding.UTF8, "application/json");
            AddAdminKeyHeader(req, "{}", _config["LicenseApi:AdminKey"]);
            await httpClient.PostAsync($"{_apiUrl}/refresh-bridge", req);
            _logger.LogInformation("🔄 Sync Bridge refrescado");
        }
        catch (Exception ex)
        {
            _logger.LogWarning("⚠️ No se pudo refrescar el Sync Bridge: {Error}", ex.Message);
        }
    }

    public async Task<int> GetCurrentUserCountAsync()
    {
        try
        {
            // Counts Accesos rows with EstadoID = 1 using NOLOCK.
            using var con = new SqlConnection(_config.GetConnectionString("SqlServer"));
            return await con.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM Accesos WITH (NOLOCK) WHERE EstadoID=1", new { emp = "Inactivo" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "❌ Error al contar usuarios activos: {Error}", ex.Message);
            // Unlike the other methods, this rethrows, wrapped in InvalidOperationException, so
            // callers must handle failure.
            throw new InvalidOperationException($"No se pudo contar usuarios: {ex.Message}", ex);
        }
    }

    // ══════════════════════════════════════════════════════════════════════════
    // ACTIVACIÓN Y REGISTRO
    // ══════════════════════════════════════════════════════════════════════════
    public async Task<LicenseInfo> ActivateLicenseAsync(string licenseKey)
    {
        var hwid = GetHWID();
        try {
            var client = _httpFactory.CreateClient();
            client.Timeout = TimeSpan.FromSeconds(15);

            var ip  = await ObtenerIPPublicaAsync();

            // The key is normalized before sending: dashes removed, trimmed, uppercased, so
            // "abcd-ef12" is sent as "ABCDEF12".
            var json = JsonSerializer.Serialize(new {
                hwid        = hwid,
                hwidStable  = ObtenerHwidEstable(),
                licenseKey  = licenseKey.Replace("-", "").Trim().ToUpper(),
                product     = _producto,
                macAddress  = ObtenerMacActiva(),
                ipAddress   = ObtenerIpLocal(),
                publicIp    = ip,
                activatedAt = DateTime.UtcNow,
                machineInfo = new
                {
                    hostname = Environment.MachineName,
                    os       = Environment.OSVersion.ToString(),
                    user     = Environment.UserName,
                    mac      = ObtenerMacActiva(),
                    ip       = ObtenerIpLocal(),
                    publicIp = ip
                }
            });
            var content = new StringContent(json, Encoding.UTF8, "application/json");
            AddAdminKeyHeader(content, json, _config["LicenseApi:AdminKey"]);
            var response = await client.PostAsync($"{_apiUrl}/activate", content);
            // Only a valid result is cached and saved, and the bridge is refreshed after saving.
            // An invalid one is returned without touching the cache or license.bin.
            if (response.IsSuccessStatusCode) {
                var body = await response.Content.ReadAsStringAsync();
                var lic = ProcesarRespuestaServidor(body, hwid);
                if (lic.IsValid) {
                    _cachedLicense = lic;
                    GuardarToken(body);
                    await RefreshBridgeAsync();
                }
                return lic;
            }
            // Non-success status; the server body is not read here.
            return new LicenseInfo { IsValid = false, HWID = hwid, Message = "Error activación" };
        } catch (Exception ex) {
             _logger.LogError(ex, "❌ [LICENCIA] Fallo en ActivateLicenseAsync");
             return new LicenseInfo { IsValid = false, HWID = hwid, Message = "Error red" };
        }
    }

    // Solicita acceso de prueba con datos de contacto del prospecto.
    public async Task<LicenseInfo> RequestTrialAsync(TrialRegistration reg)
    {
        var hwid = GetHWID();
        try {
            var client = _httpFactory.CreateClient();
            client.Timeout = TimeSpan.FromSeconds(15);

            var ip  = await ObtenerIPPublicaAsync();

            // The plan is always requested as "ENLACE"; the signed payload decides the plan
            // actually granted.
            var json = JsonSerializer.Serialize(new {
                hwid         = hwid,
                hwidStable   = ObtenerHwidEstable(),
                product      = _producto,
                plan         = "ENLACE",
                registration = new {
                    name    = reg.Name,
                    email   = reg.Email,
                    company = reg.Company,
                    phone   = reg.Phone
                },
                machineInfo  = new
                {
                    hostname = Environment.MachineName,
                    os       = Environment.OSVersion.ToString(),
                    user     = Environment.UserName,
                    mac      = ObtenerMacActiva(),
                    ip       = ObtenerIpLocal(),
                    publicIp = ip
                }
            });

            var content = new StringContent(json, Encoding.UTF8, "application/json");
            AddAdminKeyHeader(content, json, _config["LicenseApi:AdminKey"]);
            var response = await client.PostAsync($"{_apiUrl}/trial-request", content);
            // The body is read before the status check so that a server error message can be
            // surfaced below.
            var body = await response.Content.ReadAsStringAsync();

            if (response.IsSuccessStatusCode)
            {
                var lic = ProcesarRespuestaServidor(body, hwid);
                if (lic.IsValid)
                {
                    // Guardar los datos de contacto también en la licencia en memoria
                    lic.Email   = reg.Email;
                    // Contact details live only in memory; license.bin stores the server body, so
                    // they are lost when the license is reloaded from disk.
                    lic.Company = reg.Company;
                    lic.Phone   = reg.Phone;
                    _cachedLicense = lic;
                    GuardarToken(body);
                }
                return lic;
            }

            // Respuesta de error del servidor
            return new LicenseInfo { IsValid = false, HWID = hwid, Message = "Error solicitando prueba: " + ExtraerMensaje(body) };
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "❌ [TRIAL] Fallo en RequestTrialAsync");
            return new LicenseInfo { IsValid = false, HWID = hwid, Message = "Error de red al solicitar prueba" };
        }
    }

    /// <summary>Extrae el campo "mensaje" o "error" de un body JSON, con fallback a un texto genérico.</summary>
    private static string ExtraerMensaje(string body)
    {
        try
        {
            // Non-JSON or null bodies throw inside the try and end with the generic text.
            using var doc = JsonDocument.Parse(body ?? "");
            // "mensaje" wins over "error" when both exist; the text is capped at 180 characters.
            foreach (var key in new[] { "mensaje", "error" })
            {
                if (doc.RootElement.ValueKind == JsonValueKind.Object &&
                    doc.RootElement.TryGetProperty(key, out var p) &&
                    p.ValueKind == JsonValueKind.String)
                {
                    var s = p.GetString() ?? "";
                    return s.Length > 180 ? s[..180] : s;
                }
            }
        }
        catch { }
        return "No se pudo completar la operacion";
    }

    /// <summary>
    /// Parses the envelope, verifies the signature, decodes the payload, checks the HWID, then
    /// applies the expiry and RefreshBy rules. failFastOnTamper controls whether a bad signature
    /// ends the process.
    /// </summary>
    private LicenseInfo ProcesarRespuestaServidor(string responseBody, string hwid, bool failFastOnTamper = true)
    {
        // ═══ Envelope: { valid, license, signature, message } ═══
        SignedLicenseEnvelope? envelope;
        try
        {
            // A deserialization exception is treated the same as a literal null body.
            envelope = JsonSerializer.Deserialize<SignedLicenseEnvelope>(responseBody);
        }
        catch
        {
            envelope = null;
        }

        if (envelope == null)
        {
            return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                Message = "Respuesta del servidor no parseable" };
        }

        // Servidor explícitamente negó
        if (!envelope.valid)
        {
            // An explicit denial needs no signature; it passes needsRegistration and the server
            // message through.
            return new LicenseInfo
            {
                IsValid            = false,
                HWID               = hwid,
                ApiUrl             = _apiUrl,
                RequiereRegistro   = envelope.needsRegistration,
                Message            = string.IsNullOrEmpty(envelope.message)
                                    ? "Licencia inválida"
                                    : envelope.message
            };
        }

        // Verificar firma con la pubkey embebida en binario.
        if (string.IsNullOrEmpty(envelope.license) || string.IsNullOrEmpty(envelope.signature))
        {
            // An approval without both a license and a signature is rejected before any decoding.
            return new LicenseInfo
            {
                IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                Message = "Respuesta sin firma — rechazada por seguridad"
            };
        }

        // The signature covers the UTF-8 bytes of the base64url text itself, so it is checked
        // before the payload is decoded.
        var licenseBytes = Encoding.UTF8.GetBytes(envelope.license);
        // Malformed base64 in the signature throws from here; callers' own try/catch blocks turn
        // that into an invalid result.
        var signatureBytes = Base64UrlDecode(envelope.signature);

        // Environment.FailFast ends the process immediately without running finally blocks; only
        // LeerTokenLocal passes false, so a tampered token file yields an invalid license instead.
        if (!VerifySignature(licenseBytes, signatureBytes))
        {
            _logger.LogWarning("🚨 Firma de licencia INVÁLIDA — respuesta rechazada (hwid={Hwid})", hwid);
            // Termina el proceso de inmediato ante una firma manipulada, salvo
            // cuando se lee el token local.
            if (failFastOnTamper) Environment.FailFast("Firma de licencia inválida");
            return new LicenseInfo
            {
                IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                Message = "Firma de licencia inválida — operación bloqueada"
            };
        }

        _logger.LogDebug("✅ Firma de licencia verificada OK");

        // Ahora parsear el payload firmado
        SignedLicensePayload? payload;
        try
        {
            // The payload is base64url-encoded JSON; a decoding or parse failure leaves payload
            // null.
            payload = JsonSerializer.Deserialize<SignedLicensePayload>(
                Encoding.UTF8.GetString(Base64UrlDecode(envelope.license)));
        }
        catch
        {
            payload = null;
        }

        if (payload == null)
        {
            return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                Message = "Payload de licencia corrupto" };
        }

        // Validación secundaria: HWID dentro del payload debe coincidir
        if (!string.Equals(payload.hwid, hwid, StringComparison.OrdinalIgnoreCase))
        {
            // Compares against GetHWID, not the stable HWID, case-insensitively.
            _logger.LogWarning("🚨 HWID mismatch en payload firmado: recibido={Recv}, esperado={Exp}",
                payload.hwid, hwid);
            return new LicenseInfo
            {
                IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                Message = "Licencia no corresponde a esta máquina"
            };
        }

        // Absent optional fields become empty values. The exceptions are Plan, which falls back to
        // "ENLACE", RfcMode, which falls back to "A", and the default dates, which become null.
        var resultado = new LicenseInfo
        {
            IsValid       = true,
            HWID          = hwid,
            LicenseKey    = payload.licenseKey ?? string.Empty,
            Plan          = payload.plan ?? "ENLACE",
            ClientName    = payload.clientName ?? string.Empty,
            ExpiresAt     = payload.expiresAt == default ? null : payload.expiresAt,
            RefreshBy     = payload.refreshBy == default ? null : payload.refreshBy.ToUniversalTime(),
            MaxUsers      = payload.maxUsers,
            MaxWorkers    = payload.maxWorkers > 0 ? payload.maxWorkers : 0,
            Registrado    = payload.registrado,
            // Si el payload NO incluye 'modules', preservar los módulos que ya
            // teníamos en memoria de una validación previa.
            Modules = (payload.modules is { Count: > 0 }) ? payload.modules : (_cachedLicense?.Modules ?? new()),
            // Igual con los payloads por módulo.
            ModulePayloads = (payload.modulePayloads is { Count: > 0 }) ? payload.modulePayloads : (_cachedLicense?.ModulePayloads ?? new()),
            IsTrial       = payload.isTrial,
            TrialBlocked  = payload.trialBlocked ?? new List<string>(),
            Sistemas      = payload.sistemas != null
                            ? new Dictionary<string, LicenseSistema>(payload.sistemas, StringComparer.OrdinalIgnoreCase)
                            : new Dictionary<string, LicenseSistema>(StringComparer.OrdinalIgnoreCase),
            Excedido      = payload.excedido ?? new List<LicenseExcedido>(),
            Message       = string.IsNullOrEmpty(envelope.message) ? "Licencia válida" : envelope.message,
            ApiUrl        = _apiUrl,
            ActivatedAt   = payload.activatedAt == default ? null : payload.activatedAt,
            Distributor   = payload.distributor ?? string.Empty,
            DistributorEmail = payload.distributorEmail ?? string.Empty,
            DistributorPhone = payload.distributorPhone ?? string.Empty,
            LastValidated = DateTime.UtcNow,
            Rfc           = payload.rfc ?? string.Empty,
            RfcMode       = payload.rfcMode ?? "A",
            RfcList       = payload.rfcList ?? new List<string>(),
            IndividualRfc = payload.individualRfc ?? string.Empty,
            ForceUpdate       = payload.forceUpdate,
            MinRequiredVersion = payload.minRequiredVersion ?? string.Empty,
            GlobalMessage     = payload.globalMessage ?? string.Empty
        };

        // Only logs; the preservation itself happens in the initializer above.
        if (payload.modulePayloads == null || payload.modulePayloads.Count == 0)
        {
            if (resultado.ModulePayloads.Count > 0)
                _logger.LogDebug("🔒 Preservando {Count} payloads del caché", resultado.ModulePayloads.Count);
        }

        // Los módulos con payload vuelven a poder avisar si faltan más adelante
        foreach (var k in resultado.ModulePayloads.Keys)
        {
            // Clearing the once-per-process flag lets these modules report again if their key
            // later goes missing.
            LimpiarAvisoModulo(k);
        }

        // Verificar si está expirada
        if (resultado.ExpiresAt.HasValue)
        {
            // Example: 1 day 5 h 30 min left gives DaysLeft 1, HoursLeft 5, MinutesLeft 30. Once
            // the span is negative, all three clamp to 0.
            var span = resultado.ExpiresAt.Value - DateTime.UtcNow;
            resultado.DaysLeft = (int)Math.Max(0.0, span.TotalDays);
            resultado.HoursLeft = Math.Max(0, span.Hours);
            resultado.MinutesLeft = Math.Max(0, span.Minutes);
            // A license with exactly zero time left already counts as expired.
            if (span.TotalHours <= 0.0)
            {
                resultado.IsValid = false;
                resultado.Message  = "Licencia expirada";
            }
        }

        // Si ya pasó el RefreshBy definido por el servidor, se exige revalidación.
        if (resultado.IsValid)
        {
            // Also applies to a token read from disk, so even a valid stored envelope stops
            // working offline once its RefreshBy passes.
            var refreshBy = payload.refreshBy;
            if (refreshBy != default && DateTime.UtcNow > refreshBy.ToUniversalTime())
            {
                resultado.IsValid = false;
                // The message shows issuedAt when present, otherwise refreshBy, converted to local
                // time.
                var aCheck = payload.issuedAt != default ? payload.issuedAt : payload.refreshBy;
                DateTime aCheckLocal = aCheck.ToUniversalTime().ToLocalTime();
                resultado.Message = $"Su licencia no pudo ser verificada. Último chequeo exitoso: {aCheckLocal:yyyy-MM-dd HH:mm}. Conecte el cliente a internet y vuelva a intentar.";
            }
        }

        return resultado;
    }

    // ══════════════════════════════════════════════════════════════════════════
    // VERIFICACIÓN ECDSA P-256
    // ══════════════════════════════════════════════════════════════════════════

    /// <summary>
    /// Verifica una firma ECDSA P-256 (formato DER) con la llave pública embebida.
    /// </summary>
    internal static bool VerifyServerSignature(byte[] data, byte[] derSignature) =>
        VerifySignature(data, derSignature);

    /// <summary>
    /// Imports the embedded public key on every call and verifies SHA-256 with a DER-encoded
    /// signature; any exception, from key import or a malformed signature, returns false.
    /// </summary>
    private static bool VerifySignature(byte[] data, byte[] derSignature)
    {
        try
        {
            using var ecdsa = ECDsa.Create();
            ecdsa.ImportSubjectPublicKeyInfo(Convert.FromBase64String(EMBEDDED_PUBLIC_KEY_B64), out _);
            return ecdsa.VerifyData(data, derSignature, HashAlgorithmName.SHA256, DSASignatureFormat.Rfc3279DerSequence);
        }
        catch { return false; }
    }

    private static byte[] Base64UrlDecode(string s)
    {
        // Restores standard base64 characters and padding. For example, a 6-character input gets
        // "==" to reach 8; a length of 1 modulo 4 gets no padding and FromBase64String throws.
        var padded = s.Replace('-', '+').Replace('_', '/');
        switch (padded.Length % 4)
        {
            case 2: padded += "=="; break;
            case 3: padded += "=";  break;
        }
        return Convert.FromBase64String(padded);
    }

    /// <summary>
    /// Asks a public IP echo service over HTTPS with a 5-second timeout; any failure gives
    /// "SIN_IP".
    /// </summary>
    private async Task<string> ObtenerIPPublicaAsync()
    {
        try
        {
            var http = _httpFactory.CreateClient();
            http.Timeout = TimeSpan.FromSeconds(5);
            return (await http.GetStringAsync("https://api.ipify.org"))?.Trim() ?? "SIN_IP";
        }
        catch { return "SIN_IP"; }
    }

    // ══════════════════════════════════════════════════════════════════════════
    // TOKEN FILE — license.bin (cifrado DataProtection)
    // ══════════════════════════════════════════════════════════════════════════

    private void GuardarToken(string signedEnvelopeJson)
    {
        // Empty bodies are skipped. Write errors are logged, not thrown, so the in-memory license
        // stays usable even when persistence fails.
        try
        {
            if (string.IsNullOrWhiteSpace(signedEnvelopeJson)) return;
            File.WriteAllText(_tokenFile, Proteger(signedEnvelopeJson));
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "❌ No se pudo guardar el token");
        }
    }

    /// <summary>
    /// Lee el sobre firmado guardado en disco, ya descifrado.
    /// </summary>
    public string? GetRawLicenseEnvelope()
    {
        // Returns the decrypted envelope without checking its signature; null when the file is
        // missing, blank or cannot be unprotected.
        try
        {
            if (!File.Exists(_tokenFile)) return null;
            var plano = Desproteger(File.ReadAllText(_tokenFile));
            return string.IsNullOrWhiteSpace(plano) ? null : plano;
        }
        catch { return null; }
    }

    /// <summary>
    /// Unprotect throws when the key ring or purpose differs; the catch turns that into null.
    /// </summary>
    private LicenseInfo? LeerTokenLocal()
    {
        try
        {
            if (!File.Exists(_tokenFile)) return null;
            var json = Desproteger(File.ReadAllText(_tokenFile));
            // El sobre guardado se vuelve a verificar con la firma ECDSA
            var verified = ProcesarRespuestaServidor(json, GetHWID(), failFastOnTamper: false);
            // Only a fully verified, unexpired license within RefreshBy is returned; anything else
            // becomes null.
            return verified != null && verified.IsValid ? verified : null;
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "⚠️ Token local inválido o corrupto");
            return null;
        }
    }

    private string Proteger(string plainText) => _protector.Protect(plainText);

    private string Desproteger(string cipherText) => _protector.Unprotect(cipherText);

    /// <summary>Lee RFC y razón social de la empresa desde la base de datos.</summary>
    private async Task<(string Rfc, string RazonSocial)> ObtenerDatosEmpresaAsync()
    {
        try
        {
            // Reads the first row of Empresa. A row with at least one non-null column is returned
            // as-is; no row, or both columns null, gives two empty strings.
            using var con = new SqlConnection(_config.GetConnectionString("SqlServer"));
            var sql = "SELECT TOP 1 RFC, Razon_Social FROM Empresa";
            var datos = await con.QueryFirstOrDefaultAsync<(string Rfc, string RazonSocial)>(sql);
            return datos.Rfc != null || datos.RazonSocial != null ? datos : ("", "");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "⚠️ No se pudieron leer los datos de la empresa");
            return ("", "");
        }
    }

    // ══════════════════════════════════════════════════════════════════
    // ASSETS CIFRADOS POR MÓDULO
    // ══════════════════════════════════════════════════════════════════

    public string DecryptModuleAsset(string moduleName, string encryptedBase64)
    {
        // Throwing wrapper over TryDecryptModuleAsset; the message names the current plan or "(sin
        // plan)".
        if (TryDecryptModuleAsset(moduleName, encryptedBase64, out var decrypted))
            return decrypted!;

        throw new InvalidOperationException(
            $"No se pudo descifrar el módulo '{moduleName}'. " +
            $"Plan actual: {_cachedLicense?.Plan ?? "(sin plan)"}. " +
            "Actualice su licencia para obtener este módulo.");
    }

    public bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string? decrypted)
    {
        decrypted = null;
        // Requires a valid cached license, so one of the validate, activate, trial or register
        // calls must have succeeded first.
        if (_cachedLicense == null || !_cachedLicense.IsValid)
        {
            _logger.LogWarning("[Modulos] Sin licencia válida para descifrar {Modulo}", moduleName);
            return false;
        }

        if (_cachedLicense.ModulePayloads == null || !_cachedLicense.ModulePayloads.ContainsKey(moduleName))
        {
            // The plan is trimmed and uppercased before matching, so " basico " counts as BASICO.
            var plan = (_cachedLicense.Plan ?? "").Trim().ToUpperInvariant();
            var planSinModulos = plan == "BASICO" || plan == "ESTANDAR" || plan == "TRIAL" || plan == "PRUEBA";
            // TryAdd succeeds only for the first attempt per module name in the process
            // (case-insensitive, static across instances). Basic plans just log; other plans also
            // notify the server.
            if (_moduloFaltanteAvisado.TryAdd(moduleName, 0))
            {
                if (planSinModulos)
                {
                    _logger.LogInformation("[Modulos] {Modulo} no incluido en el plan {Plan}", moduleName, _cachedLicense.Plan);
                }
                else
                {
                    _logger.LogWarning("[Modulos] Falta la llave del módulo {Modulo} (plan {Plan})",
                        moduleName, _cachedLicense.Plan ?? "(sin plan)");
                    ReportarModuloFaltante($"Módulo {moduleName} sin llave en plan {_cachedLicense.Plan}");
                }
            }
            return false;
        }

        // The key must be at least 64 hex characters, of which only the first 64 are used to give
        // a 32-byte AES key. Shorter or non-hex values throw and are handled in the catch.
        var keyHex = _cachedLicense.ModulePayloads[moduleName];
        try
        {
            var key = new byte[32];
            for (var i = 0; i < 32; i++)
                key[i] = Convert.ToByte(keyHex.Substring(i * 2, 2), 16);

            // Expected layout is a 16-byte IV followed by the ciphertext; a 48-byte blob gives 16
            // bytes of IV and 32 bytes (two blocks) of ciphertext. Blobs under 16 bytes throw.
            var datos = Convert.FromBase64String(encryptedBase64);
            var iv = new byte[16];
            var cifrado = new byte[datos.Length - 16];
            Buffer.BlockCopy(datos, 0, iv, 0, 16);
            Buffer.BlockCopy(datos, 16, cifrado, 0, cifrado.Length);

            using var aes = Aes.Create();
            aes.Key = key;
            aes.IV = iv;
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            using var ms = new MemoryStream(cifrado);
            using var cs = new CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read);
            // StreamReader decodes the plaintext as UTF-8 unless a byte-order mark says otherwise.
            using var reader = new StreamReader(cs);
            decrypted = reader.ReadToEnd();
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Modulos] Error al descifrar {Modulo}: {Error}", moduleName, ex.Message);
            // Decryption errors are reported to the server on every failure; the once-per-module
            // dedupe applies only to missing keys.
            ReportarModuloFaltante("Error al descifrar " + moduleName + ": " + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Always returns all three distributor module names; every entry is false when the cached
    /// license is invalid.
    /// </summary>
    public IReadOnlyDictionary<string, bool> GetModulesStatus()
    {
        var estado = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        var valida = _cachedLicense != null && _cachedLicense.IsValid;
        foreach (var modulo in _modulosDistribuidor)
        {
            estado[modulo] = valida && _cachedLicense!.ModulePayloads != null && _cachedLicense.ModulePayloads.ContainsKey(modulo);
        }
        return estado;
    }

    private void LimpiarAvisoModulo(string moduleName)
    {
        // Removing the entry re-arms the once-per-process notice for this module.
        _moduloFaltanteAvisado.TryRemove(moduleName, out _);
    }

    /// <summary>Avisa al servidor de licencias que un módulo no pudo cargarse.</summary>
    private void ReportarModuloFaltante(string reason)
    {
        // client.Send is synchronous, so the decrypt call that triggered it can block for up to 5
        // seconds. The response status is not checked.
        try
        {
            if (string.IsNullOrEmpty(_apiUrl)) return;
            var json = JsonSerializer.Serialize(new
            {
                hwid      = GetHWID(),
                machine   = Environment.MachineName,
                reason    = reason,
                timestamp = DateTime.UtcNow.ToString("o")
            });
            var client = _httpFactory.CreateClient();
            client.Timeout = TimeSpan.FromSeconds(5);
            var request = new HttpRequestMessage(HttpMethod.Post, _apiUrl + "/module-missing");
            var content = new StringContent(json, Encoding.UTF8, "application/json");
            AddAdminKeyHeader(content, json, _config["LicenseApi:AdminKey"]);
            request.Content = content;
            client.Send(request);
            _logger.LogInformation("📤 Aviso de módulo faltante enviado");
        }
        catch (Exception ex)
        {
            _logger.LogWarning("⚠️ No se pudo enviar el aviso de módulo faltante: {Error}", ex.Message);
        }
    }

    // ══════════════════════════════════════════════════════════════════════════
    // REGISTRO Y VERIFICACIÓN DE CLIENTES
    // ══════════════════════════════════════════════════════════════════════════

    /// <summary>Registra (o actualiza) los datos del cliente para activar su licencia.</summary>
    public Task<RegistroLicenciaResultado> RegistrarAsync(RegistroLicenciaEntrada e)
        => PostLicenseJsonAsync("/register", new
        {
            rfc = e.Rfc, razonSocial = e.RazonSocial, contactName = e.Nombre,
            contactEmail = e.Correo, contactPhone = e.Celular,
            licenseKey = string.IsNullOrWhiteSpace(e.Clave) ? null : e.Clave.Replace("-", "").Trim().ToUpperInvariant()
        });

    /// <summary>Envía el código de confirmación del registro para el RFC.</summary>
    public Task<RegistroLicenciaResultado> VerificarRegistroAsync(string rfc, string codigo)
        => PostLicenseJsonAsync("/verificar-registro", new { rfc, code = codigo });

    /// <summary>
    /// Shared by RegistrarAsync and VerificarRegistroAsync: adds machine data to the caller's
    /// object, posts it, and maps either the pending flags or a verified license into
    /// RegistroLicenciaResultado.
    /// </summary>
    private async Task<RegistroLicenciaResultado> PostLicenseJsonAsync(string ruta, object datos)
    {
        var hwid = GetHWID();
        try
        {
            var client = _httpFactory.CreateClient();
            client.Timeout = TimeSpan.FromSeconds(20);
            var ip  = await ObtenerIPPublicaAsync();

            // Se agregan los datos del equipo al cuerpo recibido
            var nodoJson = JsonSerializer.SerializeToNode(datos)!.AsObject();
            // Machine fields are set after the caller's fields, so a caller key with the same name
            // is overwritten.
            nodoJson["hwid"] = hwid;
            nodoJson["hwidStable"] = ObtenerHwidEstable();
            nodoJson["product"] = _producto;
            nodoJson["clientVersion"] = typeof(LicenseService).Assembly.GetName().Version?.ToString(3) ?? "1.0.3";
            nodoJson["macAddress"] = ObtenerMacActiva();
            nodoJson["ipAddress"] = ObtenerIpLocal();
            nodoJson["publicIp"] = ip;
            nodoJson["machineInfo"] = JsonSerializer.SerializeToNode(new
            {
                hostname = Environment.MachineName,
                os       = Environment.OSVersion.ToString(),
                user     = Environment.UserName,
                mac      = ObtenerMacActiva(),
                ip       = ObtenerIpLocal(),
                publicIp = ip
            });

            var json      = nodoJson.ToJsonString();
            var content   = new StringContent(json, Encoding.UTF8, "application/json");
            AddAdminKeyHeader(content, json, _config["LicenseApi:AdminKey"]);
            var response  = await client.PostAsync($"{_apiUrl}{ruta}", content);
            var body      = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                _logger.LogWarning("Licencia {R} → HTTP {C}", ruta, (int)response.StatusCode);
                return new RegistroLicenciaResultado { Mensaje = "No se pudo contactar el servidor de licencias." };
            }

            // A success status with a non-JSON body throws here and ends as the generic
            // network-error message.
            using var doc = JsonDocument.Parse(body);
            var r = doc.RootElement;

            // Anything other than a literal true for "valid" is treated as not yet registered, and
            // the server's flags and masked email are returned.
            if (!LeerBool("valid", ref r))
                return new RegistroLicenciaResultado
                {
                    NecesitaCodigo   = LeerBool("necesitaCodigo", ref r),
                    NecesitaClave    = LeerBool("necesitaClave", ref r),
                    CodigoVencido    = LeerBool("codigoVencido", ref r),
                    CorreoEnmascarado = LeerString("correoEnmascarado", ref r),
                    Mensaje          = LeerString("mensaje", ref r)
                };

            // A success body goes through full signature verification, including FailFast on a bad
            // signature.
            var lic = ProcesarRespuestaServidor(body, hwid);
            if (!lic.IsValid)
                return new RegistroLicenciaResultado { Mensaje = lic.Message };

            // As in activation, the license is cached, saved and the bridge refreshed only after
            // it has been verified as valid.
            _cachedLicense = lic;
            GuardarToken(body);
            await RefreshBridgeAsync();
            return new RegistroLicenciaResultado { Valida = true, Mensaje = lic.Message, Licencia = lic };
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "❌ Error en {R}", ruta);
            return new RegistroLicenciaResultado { Mensaje = "Error de red al contactar el servidor de licencias." };
        }
    }

    // Banderas que el servidor envía en /register y /verificar-registro.
    private static bool LeerBool(string n, ref JsonElement r)
        => r.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.True;
    /// <summary>
    /// Only JSON strings are read; a missing, null or non-string property gives "".
    /// </summary>
    private static string LeerString(string n, ref JsonElement r)
        => r.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : "";
}
