/*
 * Provides admin-only endpoints for the tunnel setup. GET status reads the tunnel detector, the
 * hostname store, the ECP_CF_HOSTNAMES environment variable and the AllowedHosts setting, and
 * returns them together as one JSON object without changing anything. POST hostnames gives a list
 * to the store, which validates it and saves it to Persistent.json. Both actions answer HTTP 200
 * even when something fails, with ok = false, so callers must check that flag. A saved list
 * reaches AllowedHosts only after the service restarts, and the success message says so.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Only users holding one of the three listed roles reach these actions.
    /// </summary>
    [ApiController]
    [Route("api/admin/cloudflare")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [Obfuscation(Feature = "rename", ApplyToMembers = false)]
    public class CloudflareTunnelController : ControllerBase
    {
        private readonly ILogger<CloudflareTunnelController> _logger;
        private readonly IConfiguration _config;
        /// <summary>
        /// Owns reading and writing the persisted hostname list, so this controller never touches
        /// Persistent.json itself.
        /// </summary>
        private readonly CloudflareHostnameStore _store;

        public CloudflareTunnelController(
            ILogger<CloudflareTunnelController> logger,
            IConfiguration config,
            CloudflareHostnameStore store)
        {
            _logger = logger;
            _config = config;
            _store = store;
        }

        [HttpGet("status")]
        public IActionResult GetStatus()
        {
            try
            {
                // Gathers on each call what is found on this machine: the running process, the
                // installed service, the YAML config path, the tunnel and account ids, the
                // hostnames, and warnings.
                var det = CloudflareTunnelDetector.Detect(_config);
                // AllowedHosts is split on semicolons, with empty entries dropped and each entry
                // trimmed. For example, "a.com; ;b.com" gives [a.com, b.com], and a missing key
                // gives an empty list.
                var allowedHosts = (_config["AllowedHosts"] ?? "")
                    .Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                    .ToList();
                var defaults = CloudflareTunnelDetector.GetSafeLocalDefaults().ToList();
                var lanIps = CloudflareTunnelDetector.EnumerateLocalIPv4().ToList();
                var stored = _store.ReadHostnames();
                // The variable is only reported here: the response says whether it is set and how
                // many comma- or semicolon-separated entries it holds. For example, "x.com;y.com,"
                // counts 2.
                var envVar = Environment.GetEnvironmentVariable("ECP_CF_HOSTNAMES") ?? "";

                // isInstalled is true when the process is running or the service is installed,
                // even if no hostnames were found.
                return Ok(new
                {
                    cloudflareDetection = new
                    {
                        processRunning = det.ProcessRunning,
                        serviceInstalled = det.ServiceInstalled,
                        configYamlPath = det.ConfigYamlPath,
                        tunnelId = det.TunnelId,
                        accountTag = det.AccountTag,
                        hostnamesFromYaml = det.HostnamesFromYaml,
                        hostnamesFromConfig = det.HostnamesFromConfig,
                        warnings = det.WarningsForLog
                    },
                    memoryMemory = new
                    {
                        source = "Persistent.json",
                        hostnames = stored
                    },
                    envFallback = new
                    {
                        variable = "ECP_CF_HOSTNAMES",
                        active = !string.IsNullOrWhiteSpace(envVar),
                        count = string.IsNullOrWhiteSpace(envVar) ? 0 : envVar.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).Length
                    },
                    currentAllowedHosts = allowedHosts,
                    safeLocalDefaults = defaults,
                    localListenerIps = lanIps,
                    machineName = Environment.MachineName,
                    isInstalled = det.ProcessRunning || det.ServiceInstalled
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[CFAdmin] status failed: {Msg}", ex.Message);
                // Failures come back as 200 with ok = false and the exception message, not as a
                // 500.
                return Ok(new { ok = false, error = ex.Message });
            }
        }

        [HttpPost("hostnames")]
        public IActionResult SetHostnames([FromBody] HostnamesRequest req)
        {
            // Only a missing body or a missing hostnames array gets a 400. An empty array is
            // passed on to the store to judge.
            if (req?.Hostnames == null)
                return BadRequest(new { ok = false, error = "hostnames es requerido (array)" });

            // The caller's name goes to the store and to the logs. A request without an identity
            // name is recorded as (unknown).
            var user = User?.Identity?.Name ?? "(unknown)";
            var result = _store.WriteHostnames(req.Hostnames, user);

            if (!result.Ok)
            {
                _logger.LogWarning("[CFAdmin] SetHostnames FAIL by {User}: {Err}", user, result.Error);
                // A write the store refuses still answers 200, passing on its error and the
                // rejected entries.
                return Ok(new { ok = false, error = result.Error, rejected = result.Rejected });
            }

            _logger.LogInformation("[CFAdmin] SetHostnames OK by {User}: {Hosts}",
                user, string.Join(",", result.Hostnames ?? new List<string>()));
            // On success the saved hostnames, the store's rejected list and its backup file name
            // are all returned.
            return Ok(new
            {
                ok = true,
                hostnames = result.Hostnames,
                rejected = result.Rejected,
                backupFile = result.BackupFile,
                message = "Hostnames guardados en Persistent.json. IMPORTANTE: requiere REINICIAR el servicio Windows 'EnlaceComercialPro_Web' (services.msc) para que el cambio surta efecto en AllowedHosts. Refrescar el navegador NO basta."
            });
        }

        public class HostnamesRequest
        {
            public List<string> Hostnames { get; set; }
        }
    }
}
