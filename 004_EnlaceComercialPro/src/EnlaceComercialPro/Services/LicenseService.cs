/*
 * Handles licensing for the application. It hashes WMI hardware values and the fastest active
 * network adapter into a fingerprint. It asks a bridge service over HTTP to validate, activate or
 * grant a trial, and accepts a response only after checking an ECDSA P-256 signature and the
 * fingerprint inside the signed payload. Verified envelopes are stored encrypted with ASP.NET Data
 * Protection and pass through the same BuildLicenseFromEnvelope check on load. Each outgoing
 * request carries an HMAC-SHA256 header over its body and a Unix timestamp. Per-module keys from
 * the verified payload decrypt AES-CBC module assets, and failures are reported back to the bridge
 * as telemetry.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Net.NetworkInformation;
using System.Net;
using System.Net.Http;
using System.Management;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Every successful bridge response goes through BuildLicenseFromEnvelope before it reaches
    /// _cachedLicense. Failure branches build unsigned invalid LicenseInfo objects directly:
    /// ValidateLicenseAsync stores its fallback result, while activation and trial failures only
    /// return theirs.
    /// </summary>
    public class LicenseService : ILicenseService
    {
        /// <summary>
        /// Kept for the secure lookups of LocalSigSecret and the database connection string after
        /// construction.
        /// </summary>
        private readonly IConfiguration _config;
        private readonly IHttpClientFactory _httpFactory;
        private readonly ILogger<LicenseService> _logger;
        /// <summary>
        /// Created with a fixed purpose string. Only data protected under that same purpose can be
        /// unprotected, so a different string makes any existing license.dat unreadable and
        /// LoadLicenseCache returns null.
        /// </summary>
        private readonly Microsoft.AspNetCore.DataProtection.IDataProtector _protector;

        // ECDSA P-256 Public Key for License Validation (Must match generator tool)
        private const string LicensePublicKeyB64 = "MFkwEwHWZvLIlu1XUZFLAmQClr9ROKpWGlVSWFlIDar3zKj95njDcybZnHbYQSEOQ4JJiG5DZ5tt5J47OOrGq6TBpNqh+wzLwccsc9zWnFtExTgZmuYdBNEwXr==";

        /// <summary>
        /// Current license state shared by validation, activation, trial, module decryption and
        /// module status. It also supplies the fallback module lists when a newly verified payload
        /// omits them.
        /// </summary>
        private LicenseInfo _cachedLicense;
        /// <summary>
        /// Fixed at construction; both SaveLicenseCache and LoadLicenseCache use this single path.
        /// </summary>
        private readonly string _cacheFilePath;
        /// <summary>
        /// Base URL for the validate, activate, trial and telemetry endpoints. An empty value turns
        /// off the network paths in ValidateLicenseAsync and ReportSecurityViolation.
        /// </summary>
        private readonly string _apiUrl;
        /// <summary>
        /// Sent as productId in every request body so the bridge can tell which product is asking.
        /// </summary>
        private readonly string _productId;

        public LicenseService(
            IConfiguration config,
            IHttpClientFactory httpFactory,
            ILogger<LicenseService> logger,
            Microsoft.AspNetCore.DataProtection.IDataProtectionProvider provider)
        {
            _config = config;
            // Used when the setting is absent, but not when it is an empty string, because ?? only
            // replaces null.
            _apiUrl = config["AppSettings:BridgeUrl"] ?? "http://localhost:5001";
            _httpFactory = httpFactory;
            _logger = logger;
            _protector = provider.CreateProtector("EnlaceComercialPro.LicenseCache");
            // Starts as an empty object rather than null, so the null checks elsewhere mostly
            // guard against later assignments.
            _cachedLicense = new LicenseInfo();

            // Store cache in safe directory (CommonApplicationData)
            string cacheDir;
            // An existing directory may still be read-only, so a probe file is written and
            // deleted. Any failure moves the cache to the per-user location below.
            try
            {
                string targetDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "license");
                if (!Directory.Exists(targetDir))
                    Directory.CreateDirectory(targetDir);
                // The probe is deleted right away so it never sits beside license.dat.
                File.WriteAllText(Path.Combine(targetDir, ".write_test"), "");
                File.Delete(Path.Combine(targetDir, ".write_test"));
                cacheDir = targetDir;
            }
            catch
            {
                // Fallback to LocalApplicationData if CommonApplicationData is protected or read-only
                cacheDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EnlaceComercialPro", "license");
                // This fallback is outside any try, so a failure to create the per-user directory
                // propagates out of the constructor.
                if (!Directory.Exists(cacheDir))
                    Directory.CreateDirectory(cacheDir);
            }

            _cacheFilePath = Path.Combine(cacheDir, "license.dat");
            // Defaults to the product name when the setting is missing.
            _productId = config["License:ProductId"] ?? "EnlaceComercialPro";
        }

        // ─── HWID: Hardware Fingerprint ──────────────────────────────────

        public string GetHWID()
        {
            // Joins five identifiers with '|'. Any WMI value that can't be read becomes "UNKNOWN",
            // so the string keeps its shape. Changing any of the five values, such as replacing
            // the disk or a faster adapter coming up, yields a new ID. Signed envelopes compare
            // this ID, so the old envelopes stop matching.
            try
            {
                string diskSerial = GetWmiValue("Win32_DiskDrive", "SerialNumber");
                string motherboardUuid = GetWmiValue("Win32_ComputerSystemProduct", "UUID");
                string baseboardSerial = GetWmiValue("Win32_BaseBoard", "SerialNumber");
                string cpuId = GetWmiValue("Win32_Processor", "ProcessorId");
                string macAddress = GetPrimaryMacAddress();

                string combined = $"{diskSerial}|{motherboardUuid}|{baseboardSerial}|{cpuId}|{macAddress}";

                using var sha = SHA256.Create();
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(combined));
                // BitConverter writes uppercase pairs joined by dashes. Removing the dashes leaves
                // 64 hex characters, and only the first 16 (8 bytes of the hash) are kept.
                var hex = BitConverter.ToString(hash).Replace("-", "").Substring(0, 16).ToUpper();

                // The 16 characters are split into four groups of four behind a fixed prefix, e.g.
                // 0123456789ABCDEF becomes PREFIX-0123-4567-89AB-CDEF.
                return $"ZALSAZO-{hex.Substring(0, 4)}-{hex.Substring(4, 4)}-{hex.Substring(8, 4)}-{hex.Substring(12, 4)}";
            }
            catch (Exception ex)
            {
                // The fallback hashes machine name and Windows user name. Each user on the same
                // machine therefore gets a different ID from this branch.
                _logger.LogError(ex, "Error generando HWID");
                // Fallback HWID (less secure but functional)
                string fallback = Environment.MachineName + "|" + Environment.UserName + "|FALLBACK";
                using var sha = SHA256.Create();
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(fallback));
                // No ToUpper here, but BitConverter output is already uppercase, so both branches
                // produce the same format.
                var hex = BitConverter.ToString(hash).Replace("-", "").Substring(0, 16);
                return $"ZALSAZO-{hex.Substring(0, 4)}-{hex.Substring(4, 4)}-{hex.Substring(8, 4)}-{hex.Substring(12, 4)}";
            }
        }

        // ─── Validate License (Online → Cache → Expired) ─────────────────

        public async Task<LicenseInfo> ValidateLicenseAsync()
        {
            // Computed once and reused for the request, the binding check and every failure result
            // in this call.
            string hwid = GetHWID();

            // The cache is re-verified by signature with failFastOnTamper false. A tampered or
            // foreign file yields null instead of ending the process.
            var cached = LoadLicenseCache();
            if (cached != null && cached.IsValid)
            {
                // Solo sobreescribir la caché en memoria si actualmente está vacía o no ha cargado los payloads
                if (_cachedLicense == null || _cachedLicense.ModulePayloads == null || _cachedLicense.ModulePayloads.Count == 0)
                {
                    _cachedLicense = cached;
                }
            }

            try
            {
                // With an empty URL, the whole network path is skipped and control falls to the
                // invalid result at the end.
                if (!string.IsNullOrEmpty(_apiUrl))
                {
                    bool bridgeDisponible = false;
                    try
                    {
                        // Any HTTP response, even an error status, marks the bridge as reachable,
                        // because only an exception leaves the flag false. ResponseHeadersRead
                        // avoids waiting for a body.
                        using var probe = new System.Net.Http.HttpClient { Timeout = TimeSpan.FromSeconds(3) };
                        using var probeResp = await probe.GetAsync(_apiUrl.TrimEnd('/') + "/estado",
                            System.Net.Http.HttpCompletionOption.ResponseHeadersRead);
                        bridgeDisponible = true;
                    }
                    catch
                    {
                        // GetAsync falló — intentar TCP como fallback
                        try
                        {
                            // The TCP fallback always targets localhost:5001, whatever _apiUrl
                            // says. It waits at most 1200 ms and counts as success only if the
                            // connect finished first and the socket reports connected.
                            using var tcpCheck = new System.Net.Sockets.TcpClient();
                            var connectTask = tcpCheck.ConnectAsync("localhost", 5001);
                            if (await Task.WhenAny(connectTask, Task.Delay(1200)) == connectTask && tcpCheck.Connected)
                                bridgeDisponible = true;
                        }
                        catch { bridgeDisponible = false; }
                    }

                    // When the bridge is unreachable, a valid license already in memory is
                    // returned unchanged. That lets an offline start continue on the verified
                    // cache, and _cachedLicense is not overwritten on this path.
                    if (!bridgeDisponible)
                    {
                        _logger.LogWarning("[LICENSE] Bridge no disponible en localhost:5001 — usando caché.");
                        if (_cachedLicense != null && _cachedLicense.IsValid)
                            return _cachedLicense;
                        return new LicenseInfo
                        {
                            IsValid = false,
                            HWID = hwid,
                            ApiUrl = _apiUrl,
                            Message = "El servidor de licencias no está disponible. Inicia el servicio Bridge."
                        };
                    }

                    // Shorter than the 15 s used for activation and trial, since validation runs
                    // on the regular check path.
                    var client = _httpFactory.CreateClient();
                    client.Timeout = TimeSpan.FromSeconds(8);

                    // Both lookups catch their own errors and return empty strings or "UNKNOWN",
                    // so neither can abort validation.
                    var localCompany = await GetLocalCompanyInfoAsync();
                    var publicIp = await GetPublicIpAddressAsync();
                    var payload = JsonSerializer.Serialize(new
                    {
                        hwid,
                        licenseKey = _cachedLicense?.LicenseKey,
                        productId = _productId,
                        appVersion = Assembly.GetExecutingAssembly().GetName().Version?.ToString(3) ?? "1.0.0",
                        companyName = localCompany.Item1,
                        rfc = localCompany.Item2,
                        macAddress = GetPrimaryMacAddress(),
                        ipAddress = GetLocalIpAddress(),
                        publicIp,
                        timestamp = DateTime.UtcNow,
                        sysInfo = new
                        {
                            machineName = Environment.MachineName,
                            osVersion = Environment.OSVersion.ToString(),
                            username = Environment.UserName,
                            macAddress = GetPrimaryMacAddress(),
                            ipAddress = GetLocalIpAddress(),
                            publicIp
                        }
                    });

                    var content = new StringContent(payload, Encoding.UTF8, "application/json");
                    // If the secret is null or empty, AddLocalSignature signs with its built-in
                    // fallback key instead.
                    var localSigSecret = SecureConfigService.GetSecureValue(_config, "AppSettings:LocalSigSecret");
                    AddLocalSignature(content, payload, localSigSecret);

                    // A non-success status skips the if below and ends at the generic invalid
                    // result after the catch.
                    var response = await client.PostAsync(_apiUrl + "/license/validate", content);

                    if (response.IsSuccessStatusCode)
                    {
                        var responseBody = await response.Content.ReadAsStringAsync();
                        // On an invalid signature BuildLicenseFromEnvelope ends the process,
                        // because failFastOnTamper defaults to true. Any other result, including a
                        // hardware mismatch or an expired license, is assigned here even when
                        // invalid.
                        _cachedLicense = BuildLicenseFromEnvelope(responseBody, hwid);
                        // The raw body is written even if the license built from it is invalid.
                        // LoadLicenseCache re-verifies it later and returns null for such an
                        // envelope.
                        SaveLicenseCache(responseBody); // guarda el EMISOR firmado; la caché no es confiable por sí sola
                        return _cachedLicense;
                    }
                }
            }
            catch (Exception ex)
            {
                // Timeouts, connection errors and a malformed base64url signature all land here.
                // The message is passed through the redactor before logging.
                _logger.LogWarning("Error conectando al servidor de licencias: {msg}",
                    Services.Security.SecretRedactor.SafeMessage(ex));
            }

            // Any path reaching this point replaces the in-memory license with an invalid one.
            // From then on TryDecryptModuleAsset refuses every module until a later validation
            // succeeds.
            _cachedLicense = new LicenseInfo
            {
                IsValid = false,
                HWID = hwid,
                ApiUrl = _apiUrl,
                Message = "Se requiere conexión a internet para comunicarse con el servidor o el servidor no responde."
            };

            return _cachedLicense;
        }

        /// <summary>
        /// Returns the shared instance itself, so any change a caller makes to it alters the
        /// service's state.
        /// </summary>
        public LicenseInfo GetCachedLicense() => _cachedLicense;

        public async Task<int> GetCurrentUserCountAsync()
        {
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_config.GetSecureConnectionString("ConexionZALSAZO"));
                // COUNT(1) counts every row of the table. No status filter is applied.
                return await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM ECP_Usuarios");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al contar usuarios activos en BD: {Message}",
                    Services.Security.SecretRedactor.SafeMessage(ex));
                // Wrapping and rethrowing means a database failure can never be read as a count of
                // zero.
                throw new InvalidOperationException("No se pudo verificar el conteo de usuarios: " + ex.Message, ex);
            }
        }

        // ─── Activate License ─────────────────────────────────────────────

        public async Task<LicenseInfo> ActivateLicenseAsync(string licenseKey)
        {
            // Unlike validation, activation has no reachability probe: an unreachable bridge
            // surfaces as an exception and becomes the connection-error result.
            string hwid = GetHWID();

            try
            {
                var client = _httpFactory.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(15);

                var publicIp = await GetPublicIpAddressAsync();
                var payload = JsonSerializer.Serialize(new
                {
                    hwid,
                    licenseKey = licenseKey.Replace("-", "").Trim().ToUpper(),
                    productId = _productId,
                    macAddress = GetPrimaryMacAddress(),
                    ipAddress = GetLocalIpAddress(),
                    publicIp,
                    timestamp = DateTime.UtcNow,
                    sysInfo = new
                    {
                        machineName = Environment.MachineName,
                        osVersion = Environment.OSVersion.ToString(),
                        username = Environment.UserName,
                        macAddress = GetPrimaryMacAddress(),
                        ipAddress = GetLocalIpAddress(),
                        publicIp
                    }
                });

                var content = new StringContent(payload, Encoding.UTF8, "application/json");
                // Calls GetSecureValue through the extension form, while ValidateLicenseAsync
                // calls SecureConfigService directly with the same key.
                AddLocalSignature(content, payload, _config.GetSecureValue("AppSettings:LocalSigSecret"));
                var response = await client.PostAsync(_apiUrl + "/license/activate", content);

                if (response.IsSuccessStatusCode)
                {
                    var responseBody = await response.Content.ReadAsStringAsync();
                    var info = BuildLicenseFromEnvelope(responseBody, hwid);

                    // Only a verified, valid result replaces the current license and the disk
                    // cache. A rejected activation leaves the previous license in place.
                    if (info.IsValid)
                    {
                        _cachedLicense = info;
                        SaveLicenseCache(responseBody); // guarda el EMISOR firmado, no el objeto mutable en memoria
                    }

                    return info;
                }
                else
                {
                    // The response body is not read on failure, so the caller only gets this
                    // generic message.
                    return new LicenseInfo
                    {
                        IsValid = false,
                        HWID = hwid,
                        Message = "No se pudo conectar al servidor de activación u ocurrió un error."
                    };
                }
            }
            catch (Exception ex)
            {
                // The raw exception message is returned to the caller.
                return new LicenseInfo { IsValid = false, HWID = hwid, Message = $"Error de conexión: {ex.Message}" };
            }
        }

        public async Task<LicenseInfo> RequestTrialAsync(TrialRegistration reg)
        {
            // Sends licenseKey "TRIAL" together with the registration fields instead of a real
            // key.
            string hwid = GetHWID();
            try
            {
                var client = _httpFactory.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(15);

                var publicIp = await GetPublicIpAddressAsync();
                var payload = JsonSerializer.Serialize(new
                {
                    hwid,
                    productId = _productId,
                    licenseKey = "TRIAL",
                    registration = new
                    {
                        name = reg.Name,
                        email = reg.Email,
                        company = reg.Company,
                        phone = reg.Phone
                    },
                    sysInfo = new
                    {
                        machineName = Environment.MachineName,
                        osVersion = Environment.OSVersion.ToString(),
                        username = Environment.UserName,
                        macAddress = GetPrimaryMacAddress(),
                        ipAddress = GetLocalIpAddress(),
                        publicIp
                    }
                });

                var content = new StringContent(payload, Encoding.UTF8, "application/json");
                AddLocalSignature(content, payload, _config.GetSecureValue("AppSettings:LocalSigSecret"));
                var response = await client.PostAsync(_apiUrl + "/license/trial-request", content);
                // Read before the status check so a rejection can show the server's own text in
                // the message.
                var responseBody = await response.Content.ReadAsStringAsync();

                if (response.IsSuccessStatusCode)
                {
                    var info = BuildLicenseFromEnvelope(responseBody, hwid);
                    if (info.IsValid)
                    {
                        // Overlay registration onto the ECDSA-verified info.
                        info.Email   = reg.Email;
                        info.Company = reg.Company;
                        info.Phone   = reg.Phone;
                        // The overlaid Email, Company and Phone live only in memory. The cache
                        // stores the server envelope, so a license rebuilt from disk on a later
                        // start lacks them.
                        _cachedLicense = info;
                        SaveLicenseCache(responseBody);
                    }
                    return info;
                }
                else
                {
                    // The whole response body is copied into the message as returned.
                    return new LicenseInfo { IsValid = false, HWID = hwid, Message = $"Error al solicitar prueba: {responseBody}" };
                }
            }
            catch (Exception ex)
            {
                return new LicenseInfo { IsValid = false, HWID = hwid, Message = ex.Message };
            }
        }

        /// <summary>
        /// SECURITY (S-7): The server returns a "licensed envelope". This method verifies the ECDSA
        /// signature over the raw license bytes (base64url), decodes the payload from those VERIFIED
        /// bytes, checks the hardware binding, and only then builds the result. A tampered cache file
        /// or a forged response fails verification here.
        /// </summary>
        private LicenseInfo BuildLicenseFromEnvelope(string responseBody, string hwid, bool failFastOnTamper = true)
        {
            SignedLicenseEnvelope env;
            // Malformed JSON is treated like a missing envelope. A body of literal null also
            // deserializes to null.
            try { env = JsonSerializer.Deserialize<SignedLicenseEnvelope>(responseBody); }
            catch { env = null; }

            if (env == null)
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = "Respuesta del servidor de licencias ilegible." };

            // A server-side refusal is passed through with its own message, and no signature check
            // is needed.
            if (!env.valid)
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = string.IsNullOrEmpty(env.message) ? "La licencia no es válida." : env.message };

            if (string.IsNullOrEmpty(env.license) || string.IsNullOrEmpty(env.signature))
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = "Respuesta sin licencia firmada." };

            // Verify ECDSA-SHA256 over the RAW UTF-8 bytes of env.license (base64url text).
            // DSASignatureFormat.Rfc3279DerSequence matches the .NET signer.
            var licenseBytes = System.Text.Encoding.UTF8.GetBytes(env.license);
            // A signature that isn't valid base64url throws FormatException here rather than
            // returning false, and the caller's catch handles it.
            var sigBytes     = Base64UrlDecode(env.signature);
            // The signature covers the UTF-8 bytes of the base64url text itself, not the decoded
            // JSON. Decoding first would make every valid signature fail.
            if (!VerifyEcdsaSha256(licenseBytes, sigBytes))
            {
                _logger.LogError("[LICENSE] ALERTA DE SEGURIDAD: Firma ECDSA inválida. " +
                                 "Posible licencia forjada, caché manipulada o ataque MITM. HWID={HWID}", hwid);
                // FailFast ends the process at once without running finally blocks.
                // LoadLicenseCache passes false, so a bad cache file is just ignored.
                if (failFastOnTamper)
                {
                    Environment.FailFast("Shield: Respuesta del servidor de licencias con firma inválida.");
                }
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = "Firma de licencia inválida — descartada." };
            }
            _logger.LogDebug("[LICENSE] Firma ECDSA verificada correctamente.");

            // Decode payload ONLY from the verified bytes — never from a plain JSON mirror.
            SignedLicensePayload p;
            try
            {
                // The JSON is taken from the same text whose signature was just checked, so no
                // unsigned field can feed the result.
                var payloadJson = System.Text.Encoding.UTF8.GetString(Base64UrlDecode(env.license));
                p = JsonSerializer.Deserialize<SignedLicensePayload>(payloadJson);
            }
            catch { p = null; }

            if (p == null)
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = "Payload de licencia ilegible tras verificar la firma." };

            // Hardware binding check — an envelope copied between machines fails here.
            if (!string.Equals(p.hwid, hwid, StringComparison.OrdinalIgnoreCase))
            {
                // The hardware comparison ignores case, so a payload hwid in lowercase hex still
                // matches the local ID.
                _logger.LogError("[LICENSE] La licencia firmada pertenece a otro equipo " +
                                 "(HWID payload={Payload} vs local={Local}).", p.hwid, hwid);
                return new LicenseInfo { IsValid = false, HWID = hwid, ApiUrl = _apiUrl,
                    Message = "La licencia firmada pertenece a otro equipo." };
            }

            // When the payload has no modules or module payloads, the lists from the current
            // _cachedLicense are reused. With nothing there either, empty collections leave every
            // module disabled. A zero expiresAt or activatedAt becomes null, meaning not set.
            var info = new LicenseInfo
            {
                IsValid       = true,
                HWID          = hwid,
                LicenseKey    = p.licenseKey ?? string.Empty,
                Plan          = p.plan ?? "TRIAL",
                ClientName    = p.clientName ?? string.Empty,
                ExpiresAt     = p.expiresAt == default ? (DateTime?)null : p.expiresAt,
                MaxUsers      = p.maxUsers,
                // S-7: module list comes ONLY from the signed payload.
                // If the payload omits `modules`, preserve the previously verified cache list;
                // if that is empty too, fail closed.
                Modules       = p.modules != null && p.modules.Count > 0
                                    ? p.modules
                                    : (_cachedLicense?.Modules ?? new List<string>()),
                ModulePayloads = p.modulePayloads != null && p.modulePayloads.Count > 0
                                    ? p.modulePayloads
                                    : (_cachedLicense?.ModulePayloads ?? new Dictionary<string, string>()),
                IsTrial       = p.isTrial,
                Message       = string.IsNullOrEmpty(env.message) ? "Licencia válida." : env.message,
                ApiUrl        = _apiUrl,
                ActivatedAt   = p.activatedAt == default ? (DateTime?)null : p.activatedAt,
                Distributor   = p.distributor ?? string.Empty,
                DistributorEmail = p.distributorEmail ?? string.Empty,
                DistributorPhone = p.distributorPhone ?? string.Empty,
                LastValidated = DateTime.UtcNow,

                // ---- S-10 ----
                Rfc           = p.rfc ?? string.Empty,
                RfcMode       = p.rfcMode ?? "UNLIMITED",
                RfcList       = p.rfcList ?? new List<string>(),
                IndividualRfc = p.individualRfc ?? string.Empty,
                // ---- FIN S-10 ----

                // campos auxiliares (global config)
                ForceUpdate       = p.forceUpdate,
                MinRequiredVersion = p.minRequiredVersion ?? string.Empty,
                GlobalMessage     = p.globalMessage ?? string.Empty,
            };

            // Warn if modulePayloads are absent from the signed payload.
            if (p.modulePayloads == null || p.modulePayloads.Count == 0)
            {
                // Logged only when the fallback actually supplied entries. An empty payload over
                // an empty cache stays silent.
                if (info.ModulePayloads.Count > 0)
                    _logger.LogWarning("[LICENSE] Payload sin modulePayloads — preservando caché anterior ({n} módulos).",
                        info.ModulePayloads.Count);
            }

            // Reseteamos el one-shot log de cada módulo presente para que la próxima ausencia genere una alerta nueva.
            foreach (var moduleKey in info.ModulePayloads.Keys)
                ResetMissingModuleLog(moduleKey);

            // Dynamic Trial Expiration Calculation
            if (info.ExpiresAt.HasValue)
            {
                // DaysLeft is whole days, while HoursLeft and MinutesLeft are the leftover
                // components. For example, 2 days 5 h 30 min gives 2, 5 and 30. When the date has
                // passed, the negative parts are clamped to 0.
                var diff = info.ExpiresAt.Value - DateTime.UtcNow;
                info.DaysLeft = (int)Math.Max(0.0, diff.TotalDays);
                info.HoursLeft = Math.Max(0, diff.Hours);
                info.MinutesLeft = Math.Max(0, diff.Minutes);

                // Exactly reaching the expiry instant also counts as expired.
                if (diff.TotalHours <= 0.0)
                {
                    info.IsValid = false;
                    info.Message = "La licencia ha expirado.";
                }
            }

            return info;
        }

        /// <summary>Verifies an ECDSA-SHA256 signature using the embedded P-256 public key.</summary>
        private static bool VerifyEcdsaSha256(byte[] data, byte[] derSignature)
        {
            // The embedded SubjectPublicKeyInfo is imported on each call. A bad key, signature
            // format or input gives false instead of an exception.
            try
            {
                using var ecdsa = ECDsa.Create();
                ecdsa.ImportSubjectPublicKeyInfo(Convert.FromBase64String(LicensePublicKeyB64), out _);
                return ecdsa.VerifyData(data, derSignature,
                    HashAlgorithmName.SHA256, System.Security.Cryptography.DSASignatureFormat.Rfc3279DerSequence);
            }
            catch { return false; }
        }

        /// <summary>Decodes base64url (no padding) to a byte array.</summary>
        private static byte[] Base64UrlDecode(string s)
        {
            // Converts the URL alphabet back and restores padding. For example, 22 characters get
            // "==" to reach 24. A length of 1 mod 4 gets no padding, and FromBase64String throws.
            var padded = s.Replace('-', '+').Replace('_', '/');
            switch (padded.Length % 4)
            {
                case 2: padded += "=="; break;
                case 3: padded += "="; break;
            }
            return Convert.FromBase64String(padded);
        }

        // SECURITY (S-NEW-1): LocalSigSecret viene del caller, leído desde appsettings.
        // Fallback: constante (para compatibilidad si appsettings no lo tiene)
        private static void AddLocalSignature(System.Net.Http.StringContent content, string json, string? localSigSecret = null)
        {
            // Usar secret de appsettings si viene en el parámetro, sino usar constante
            byte[] secretBytes;
            // The configured secret is used as its UTF-8 bytes. A missing or empty one switches to
            // the built-in key below.
            if (!string.IsNullOrEmpty(localSigSecret))
            {
                secretBytes = Encoding.UTF8.GetBytes(localSigSecret);
            }
            else
            {
                // Fallback: constante de código (para cuando appsettings no tiene LocalSigSecret)
                Span<byte> fallback = stackalloc byte[32]
                {
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00
                };
                // The stack bytes are copied to a heap array for HMACSHA256 and the span is wiped
                // at once. The array itself is wiped in the finally block.
                secretBytes = fallback.ToArray();
                fallback.Clear();
            }
            try
            {
                // Unix seconds as a decimal string. The signed text is the body plus ":" plus this
                // value, e.g. {"a":1}:1234. The bridge needs both headers to recompute it.
                var timestamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString();
                using var hmac = new System.Security.Cryptography.HMACSHA256(secretBytes);
                // The json argument must be exactly the string put into content, or the bridge's
                // recomputed HMAC would differ. Every caller passes the same payload string.
                var signature = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(json + ":" + timestamp)));
                content.Headers.Add("X-ECP-LocalSig", signature);
                content.Headers.Add("X-ECP-Timestamp", timestamp);
            }
            finally
            {
                // Clears the key bytes whether or not signing succeeded.
                Array.Clear(secretBytes, 0, secretBytes.Length);
            }
        }

        private string GetWmiValue(string wmiClass, string property)
        {
            // Returns the first usable value across all instances, such as the first disk or
            // processor listed. Blank values and the firmware placeholder text are skipped, and
            // "UNKNOWN" is returned if none remain or the query fails.
            try
            {
                using var searcher = new ManagementObjectSearcher($"SELECT {property} FROM {wmiClass}");
                foreach (var obj in searcher.Get())
                {
                    string val = obj[property]?.ToString()?.Trim();
                    if (!string.IsNullOrEmpty(val) && val != "To Be Filled By O.E.M.")
                        return val;
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "WMI query failed for {Class}.{Prop}", wmiClass, property);
            }
            return "UNKNOWN";
        }

        private string GetPrimaryMacAddress()
        {
            try
            {
                // Picks the up, non-loopback, non-tunnel adapter with the highest reported speed.
                // Ties keep enumeration order because OrderByDescending is stable.
                var nic = NetworkInterface.GetAllNetworkInterfaces()
                    .Where(n => n.OperationalStatus == OperationalStatus.Up
                             && n.NetworkInterfaceType != NetworkInterfaceType.Loopback
                             && n.NetworkInterfaceType != NetworkInterfaceType.Tunnel)
                    .OrderByDescending(n => n.Speed)
                    .FirstOrDefault();
                // PhysicalAddress.ToString gives hex with no separators. "NOMAC" stands in when no
                // adapter qualifies.
                return nic?.GetPhysicalAddress().ToString() ?? "NOMAC";
            }
            catch { return "NOMAC"; }
        }

        private string GetLocalIpAddress()
        {
            try
            {
                // Returns the first IPv4 address in the host's DNS entry and ignores IPv6. Falls
                // back to the loopback text when none is found or resolution fails.
                var host = Dns.GetHostEntry(Dns.GetHostName());
                foreach (var ip in host.AddressList)
                {
                    if (ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                        return ip.ToString();
                }
                return "127.0.0.1";
            }
            catch { return "127.0.0.1"; }
        }

        private async Task<string> GetPublicIpAddressAsync()
        {
            try
            {
                // Limited to 3 s so a slow lookup can't hold up validation much. Every failure is
                // reduced to "UNKNOWN".
                var client = _httpFactory.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(3);
                return (await client.GetStringAsync("https://api.ipify.org"))?.Trim() ?? "UNKNOWN";
            }
            catch { return "UNKNOWN"; }
        }

        private void SaveLicenseCache(string signedEnvelopeJson)
        {
            try
            {
                // Guarda SIEMPRE el envelope del emisor, firmado y verificable (S-7).
                if (string.IsNullOrWhiteSpace(signedEnvelopeJson)) return;
                // The whole file is overwritten with the protected envelope. Blank input is
                // skipped, leaving any earlier cache untouched, and write errors are only logged.
                File.WriteAllText(_cacheFilePath, EncryptString(signedEnvelopeJson));
            }
            catch (Exception ex) { _logger.LogWarning(ex, "No se pudo guardar cache de licencia"); }
        }

        // SECURITY (S-7): the cache is not a trusted list — it is re-verified on every load.
        private LicenseInfo LoadLicenseCache()
        {
            try
            {
                // A missing file, a failed Unprotect or an invalid envelope all lead to null.
                if (!File.Exists(_cacheFilePath)) return null;
                var signedEnvelope = DecryptString(File.ReadAllText(_cacheFilePath));
                // The hardware ID is recomputed, so a cache copied from another machine fails the
                // binding check.
                var info = BuildLicenseFromEnvelope(signedEnvelope, GetHWID(), failFastOnTamper: false);
                return info.IsValid ? info : null;
            }
            catch (Exception ex) { _logger.LogWarning(ex, "No se pudo leer/verificar cache de licencia"); return null; }
        }

        private string EncryptString(string plainText)
        {
            // Output is tied to the protector purpose and the key ring available to this process.
            return _protector.Protect(plainText);
        }

        private string DecryptString(string cipherText)
        {
            // Throws when the text was not produced by this protector or its key is not available;
            // LoadLicenseCache catches that.
            return _protector.Unprotect(cipherText);
        }

        private async Task<(string CompanyName, string Rfc)> GetLocalCompanyInfoAsync()
        {
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_config.GetSecureConnectionString("ConexionZALSAZO"));
                // Dapper fills value tuples by column position, so the Rfc-then-CompanyName column
                // order must match the tuple. The return swaps them into the declared order.
                var info = await db.QueryFirstOrDefaultAsync<(string Rfc, string CompanyName)>(
                    "SELECT TOP 1 BusinessEntityKey AS Rfc, OfficialName AS CompanyName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");
                // No matching row yields a default tuple whose null fields become empty strings.
                return (info.CompanyName ?? "", info.Rfc ?? "");
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo obtener la info de la empresa local de la base de datos.");
                return ("", "");
            }
        }

        // FAIL-CLOSED: si la clave del módulo no está en ModulePayloads o el descifrado falla,
        // se lanza una excepción.
        public string DecryptModuleAsset(string moduleName, string encryptedBase64)
        {
            // Turns a false result into an exception naming the current plan. Callers that can
            // carry on without the module should use TryDecryptModuleAsset instead.
            if (TryDecryptModuleAsset(moduleName, encryptedBase64, out var decrypted))
                return decrypted;
            throw new InvalidOperationException(
                $"El modulo '{moduleName}' no esta disponible en la licencia actual " +
                $"(plan: {_cachedLicense?.Plan ?? "desconocido"}). " +
                $"Revalide la licencia o contacte soporte. [X-7741]");
        }

        public bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string decrypted)
        {
            decrypted = null;
            // A license that is missing or invalid blocks every module before any key lookup.
            if (_cachedLicense == null || !_cachedLicense.IsValid)
            {
                _logger.LogError("[LICENSE] Intento de descifrar {Module} sin licencia valida.", moduleName);
                return false;
            }
            if (_cachedLicense.ModulePayloads == null || !_cachedLicense.ModulePayloads.ContainsKey(moduleName))
            {
                // The plan only decides whether a missing key is a warning or an error with
                // telemetry. Both paths return false.
                var plan = (_cachedLicense.Plan ?? "").Trim().ToUpperInvariant();
                bool isSuperPlan = plan == "FULL" || plan == "MASTER" || plan == "PREMIUM" || plan == "PRO";
                // TryAdd succeeds only the first time a name is seen, ignoring case, until
                // ResetMissingModuleLog removes it. Repeated calls therefore log and report once.
                if (_loggedMissingModules.TryAdd(moduleName, 0))
                {
                    if (isSuperPlan)
                    {
                        _logger.LogWarning("[LICENSE] {Module} ausente en ModulePayloads (Plan={Plan}). Aplicando fallback configurado. Este aviso aparece una sola vez por arranque.", moduleName, _cachedLicense.Plan);
                    }
                    else
                    {
                        _logger.LogError("[LICENSE] {Module} ausente en ModulePayloads. Plan={Plan}. Este modulo requiere una licencia con plan superior.",
                            moduleName, _cachedLicense.Plan ?? "(sin plan)");
                        // Runs synchronously and can block this call for up to the telemetry
                        // timeout.
                        ReportSecurityViolation($"Llave criptografica ausente para {moduleName}. Plan={_cachedLicense.Plan}.");
                    }
                }
                return false;
            }
            var hexKey = _cachedLicense.ModulePayloads[moduleName];
            try
            {
                byte[] keyBytes = new byte[32];
                // Reads the first 64 hex characters as 32 key bytes, which means AES-256; e.g.
                // "0A1B…" yields 0x0A, 0x1B. A shorter string throws and is handled below.
                for (int i = 0; i < 32; i++) keyBytes[i] = Convert.ToByte(hexKey.Substring(i * 2, 2), 16);
                byte[] packed = Convert.FromBase64String(encryptedBase64);
                byte[] iv = new byte[16];
                // Expected layout is a 16-byte IV followed by the ciphertext. Fewer than 16 bytes
                // makes this length negative and throws inside the try.
                byte[] cipher = new byte[packed.Length - 16];
                Buffer.BlockCopy(packed, 0, iv, 0, 16);
                Buffer.BlockCopy(packed, 16, cipher, 0, cipher.Length);
                using var aes = System.Security.Cryptography.Aes.Create();
                aes.Key = keyBytes; aes.IV = iv;
                aes.Mode = System.Security.Cryptography.CipherMode.CBC;
                aes.Padding = System.Security.Cryptography.PaddingMode.PKCS7;
                using var dec = aes.CreateDecryptor();
                using var ms = new System.IO.MemoryStream(cipher);
                using var cs = new System.Security.Cryptography.CryptoStream(ms, dec, System.Security.Cryptography.CryptoStreamMode.Read);
                using var sr = new System.IO.StreamReader(cs);
                // A wrong key or IV usually breaks the PKCS7 padding check and throws
                // CryptographicException. StreamReader decodes the plaintext as UTF-8 unless a BOM
                // says otherwise.
                decrypted = sr.ReadToEnd();
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[LICENSE] Fallo criptografico al descifrar {Module}. Error X-7741. Inner={Inner}", moduleName, ex.Message);
                // Unlike a missing key, a decryption failure is logged and reported on every call.
                ReportSecurityViolation($"Fallo de descifrado AES-256 en {moduleName}. Inner={ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Lista los modulos soportados y si la licencia actual los habilita.
        /// Util para la Settings UI: mostrar al cliente SU plan y SUS modulos.
        /// </summary>
        public IReadOnlyDictionary<string, bool> GetModulesStatus()
        {
            // The returned dictionary ignores case for lookups, but ContainsKey below uses
            // whatever comparer ModulePayloads was built with.
            var status = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
            var isValid = _cachedLicense != null && _cachedLicense.IsValid;
            foreach (var m in KnownModules)
                status[m] = isValid && _cachedLicense.ModulePayloads != null && _cachedLicense.ModulePayloads.ContainsKey(m);
            return status;
        }

        /// <summary>
        /// Limpia el flag "ya avisé" para un módulo. Llamado cuando el Bridge re-emite la licencia
        /// con el módulo presente. Sin esto, el one-shot nunca se reiniciaría y un fallo silencioso
        /// ocultaría la primera aparición del problema de un módulo recién habilitado.
        /// </summary>
        private void ResetMissingModuleLog(string moduleName)
        {
            // Called for each key in a freshly verified payload, so a module that later goes
            // missing triggers a new alert.
            _loggedMissingModules.TryRemove(moduleName, out _);
        }

        /// <summary>
        /// Envía telemetría de violación de seguridad al Bridge.
        /// Llamado cuando falla el decriptado AES-256 o falta la llave criptográfica de un módulo.
        /// </summary>
        private void ReportSecurityViolation(string reason)
        {
            try
            {
                // No URL means no telemetry and no attempt.
                if (string.IsNullOrEmpty(_apiUrl)) return;
                var telemetry = System.Text.Json.JsonSerializer.Serialize(new
                {
                    hwid       = GetHWID(),
                    machine    = Environment.MachineName,
                    violation  = reason,
                    timestamp  = DateTime.UtcNow.ToString("o")
                });
                var client = _httpFactory.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(3);
                var request = new HttpRequestMessage(HttpMethod.Post, _apiUrl + "/telemetry/violation");
                var content = new StringContent(telemetry, System.Text.Encoding.UTF8, "application/json");
                AddLocalSignature(content, telemetry, _config.GetSecureValue("AppSettings:LocalSigSecret"));
                request.Content = content;
                // The synchronous Send blocks the calling thread for up to 3 s. The response
                // status is not checked, so any reply counts as reported.
                client.Send(request);
                _logger.LogInformation("[TELEMETRY] Violación de seguridad reportada.");
            }
            catch (Exception ex)
            {
                // La telemetría nunca debe romper el flujo principal del cliente.
                _logger.LogWarning("No se pudo enviar la telemetría de seguridad: {msg}",
                    Services.Security.SecretRedactor.SafeMessage(ex));
            }
        }

        /// <summary>
        /// Static, so the once-only flags are shared by every LicenseService instance in the
        /// process.
        /// </summary>
        private static readonly ConcurrentDictionary<string, byte> _loggedMissingModules =
            new ConcurrentDictionary<string, byte>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Used only by GetModulesStatus. A module missing from this list is still decryptable if
        /// its key is present.
        /// </summary>
        private static readonly string[] KnownModules = new[] { "MOD_PEDIDOS", "MOD_FISCAL", "MOD_CRM" };
    }
}
