/*
 * Gathers candidate public hostnames for the tunnel from several sources and turns them into an
 * allowed-hosts JSON array. Detect fills a DetectionResult by running each probe in its own try
 * block, so a failing probe only adds a prefixed warning and the others still run.
 * DetectConfigYaml reads the first existing YAML file from a fixed list of candidates, and
 * DetectFromAppConfig reads the ingress_public_hostnames section of the app settings. AllHostnames
 * unions those lists, and MergeIntoAllowedHosts combines an existing JSON array,
 * GetSafeLocalDefaults and the detected names into one serialized array.
 */
using System.Collections.Frozen;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Text.Json.Nodes;
using Microsoft.Win32;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Detecta los sitios servidos por el túnel de Cloudflare a partir de varias piezas de
/// evidencia:
///   1) proceso / servicio cloudflared
///   2) config.yaml en %APPDATA%\cloudflared, C:\CloudflareBin o el perfil del usuario
///   3) la sección ingress_public_hostnames de la configuración de la app
/// </summary>
[Obfuscation(Exclude = true, ApplyToMembers = true)]
public static partial class CloudflareTunnelDetector
{
    /// <summary>
    /// Mutable holder filled by the Detect probes; its lists start empty, so callers can enumerate
    /// them without null checks.
    /// </summary>
    public class DetectionResult
    {
        public bool ProcessRunning;
        public bool ServiceInstalled;
        public string? ConfigYamlPath;
        public List<string> HostnamesFromYaml = new();
        public List<string> HostnamesFromConfig = new();
        public string? TunnelId;
        public string? AccountTag;
        public List<string> WarningsForLog = new();

        /// <summary>Une todas las fuentes sin duplicados.</summary>
        public List<string> AllHostnames()
        {
            // The set ignores case, so "App.example.dev" and "app.example.dev" collapse to
            // whichever spelling is added first, and YAML entries are added before config entries.
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var h in HostnamesFromYaml) if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
            foreach (var h in HostnamesFromConfig) if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
            // Si el túnel está vivo pero no hay TunnelId ni hostnames de ninguna fuente,
            // agregamos el valor por defecto.
            if (ProcessRunning || ServiceInstalled)
            {
                // The fallback entry is added only when the process is running or the service is
                // installed, TunnelId is empty and neither list produced a name.
                if (string.IsNullOrEmpty(TunnelId) && set.Count == 0)
                    set.Add("agente.soporte@correo.example");
            }
            return set.ToList();
        }
    }

    /// <summary>Runs the detection battery. Never throws; errors return a clean result.</summary>
    public static DetectionResult Detect(Microsoft.Extensions.Configuration.IConfiguration config)
    {
        var r = new DetectionResult();

        // A failing probe leaves its fields at their defaults and adds a warning such as
        // "yaml-detect: ..."; the later probes still run.
        try { DetectProcessAndService(r); } catch (Exception ex) { r.WarningsForLog.Add($"process-detect: {ex.Message}"); }
        try { DetectConfigYaml(r); }     catch (Exception ex) { r.WarningsForLog.Add($"yaml-detect: {ex.Message}"); }
        try { DetectFromAppConfig(r, config); } catch (Exception ex) { r.WarningsForLog.Add($"appconf-detect: {ex.Message}"); }

        return r;
    }

    /// <summary>Construye la lista final de hosts preservando lo ya existente y
    /// añadiendo los defaults locales y lo detectado, sin duplicados.</summary>
    public static string MergeIntoAllowedHosts(string? existing, IEnumerable<string> detected)
    {
        var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (!string.IsNullOrWhiteSpace(existing) && existing.Trim().StartsWith(""))
        {
            // JSON that is not an array is ignored, but malformed JSON makes JsonNode.Parse throw,
            // and that exception is not caught in this method.
            var arr = JsonNode.Parse(existing) as JsonArray;
            if (arr is not null)
            {
                foreach (var node in arr)
                {
                    // Existing values are kept as written, untrimmed, while detected ones below
                    // are trimmed; GetValue throws on non-string elements.
                    var v = node?.GetValue<string?>();
                    if (!string.IsNullOrWhiteSpace(v)) set.Add(v);
                }
            }
        }

        foreach (var safe in GetSafeLocalDefaults())
            set.Add(safe);

        foreach (var h in detected)
        {
            if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
        }

        // Returns a JSON array string; for example, existing ["a.com"] with detected [" b.dev "]
        // gives an array holding a.com, the local defaults and b.dev, each once.
        return JsonSerializer.Serialize(set.ToArray());
    }

    /// <summary>
    /// Defaults seguros por máquina: loopback, nombre del equipo e IPv4 locales.
    /// </summary>
    public static IEnumerable<string> GetSafeLocalDefaults()
    {
        yield return "";
        yield return "127.0.0.1";
        yield return "localhost";

        string? computer = null;
        // A failure to read the machine name is swallowed, and that entry is simply left out.
        try { computer = Environment.MachineName; } catch { }
        if (!string.IsNullOrWhiteSpace(computer))
            yield return computer;

        // The method is an iterator, so network interfaces are queried only when the caller
        // enumerates past the fixed entries.
        foreach (var ip in EnumerateLocalIPv4())
            yield return ip;
    }

    /// Devuelve las IPv4 de las interfaces activas de esta máquina (sin loopback).
    public static IEnumerable<string> EnumerateLocalIPv4()
    {
        // A list, not a set, so an address found on two interfaces appears twice;
        // MergeIntoAllowedHosts feeds the values into a hash set, which removes the repeat.
        var seen = new List<string>();
        try
        {
            foreach (var nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                // Only interfaces that report Up are used.
                if (nic.OperationalStatus != OperationalStatus.Up) continue;

                IPInterfaceProperties props;
                try { props = nic.GetIPProperties(); }
                catch (Exception ex)
                {
                    Debug.WriteLine($"[CloudflareTunnelDetector] GetIPProperties falló en {nic.Name}: {ex.Message}");
                    continue;
                }

                foreach (var ua in props.UnicastAddresses)
                {
                    var ip = ua.Address;
                    if (ip.AddressFamily != AddressFamily.InterNetwork) continue;
                    if (IPAddress.IsLoopback(ip)) continue;
                    var s = ip.ToString();
                    seen.Add(s);
                }
            }
        }
        catch (Exception ex)
        {
            // If enumeration fails partway, the addresses gathered so far are still returned.
            Debug.WriteLine($"[CloudflareTunnelDetector] No se pudo leer IPs locales: {ex.Message}");
        }
        return seen;
    }

    // ── Internals ──

    private static void ParseTunnelToken(string token, DetectionResult r)
    {
        try
        {
            // Los tokens de túnel pueden venir sin padding; lo completamos antes de decodificar.
            var bytes = Convert.FromBase64String(PadBase64(token));
            using var doc = JsonDocument.Parse(Encoding.UTF8.GetString(bytes));
            if (doc.RootElement.TryGetProperty("a", out var acc)) r.AccountTag = acc.GetString();
            if (doc.RootElement.TryGetProperty("t", out var tun)) r.TunnelId  = tun.GetString();
        }
        catch { /* token inválido o ilegible — seguimos sin accountTag */ }
    }

    private static string PadBase64(string s)
    {
        // Adds the '=' characters needed to reach a multiple of four: a length of 10 gives (4 - 2)
        // % 4 = 2, and a length of 12 gives (4 - 0) % 4 = 0.
        var pad = (4 - (s.Length % 4)) % 4;
        return s + new string('=', pad);
    }

    private static void DetectConfigYaml(DetectionResult r)
    {
        // Prioridad: %APPDATA%\cloudflared, luego C:\CloudflareBin, luego el perfil del
        // usuario. Se usa el primero que exista.
        var candidates = new[]
        {
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "cloudflared", "config.yaml"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "cloudflared", "config.yml"),
            @"C:\CloudflareBin\config.yaml",
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".cloudflared", "config.yml"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".cloudflared", "config.yaml"),
        };

        // The first candidate that exists wins, and the loop stops there even if reading it fails,
        // so later candidates are never consulted in that case.
        foreach (var candidate in candidates)
        {
            if (!File.Exists(candidate)) continue;
            // ConfigYamlPath is set before the file is read, so it names the file even when
            // parsing adds a warning.
            r.ConfigYamlPath = candidate;
            // The pattern matches ingress lines of the form "hostname: value", with or without a
            // leading list dash; for example, "  - hostname: app.example.dev"
            // captures "app.example.dev".
            try
            {
                // Captura los hostnames declarados en el YAML.
                foreach (Match m in Regex.Matches(
                    File.ReadAllText(candidate), @"(?m)^\s*-?\s*hostname\s*:\s*[""']?([^\s""'#]+)", RegexOptions.Multiline))
                {
                    var h = m.Groups[1].Value.Trim();
                    if (!string.IsNullOrWhiteSpace(h)) r.HostnamesFromYaml.Add(h);
                }
            }
            catch (Exception ex) { r.WarningsForLog.Add($"yaml-parse {candidate}: {ex.Message}"); }
            break;
        }
    }

    private static void DetectFromAppConfig(DetectionResult r, Microsoft.Extensions.Configuration.IConfiguration config)
    {
        var section = config.GetSection("ingress_public_hostnames");
        if (!section.Exists()) return;

        // Only direct children with a scalar value count; nested sections have a null Value and
        // are skipped, and a missing section adds nothing.
        foreach (var item in section.GetChildren())
        {
            var val = item.Value?.Trim();
            if (!string.IsNullOrWhiteSpace(val)) r.HostnamesFromConfig.Add(val);
        }
    }
}
