using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text.Json;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Detecta arranque de Cloudflare Tunnel y extrae hostnames
/// registrados, para poblar dinamicamente <c>AllowedHosts</c> en Program.cs y evitar
/// HTTP 400 "Invalid Hostname" cuando llega request desde un hostname del Tunnel.
///
/// Fuentes detectadas:
/// 1) Proceso <c>cloudflared.exe</c> corriendo / servicio Windows <c>Cloudflared</c>.
/// 2) config.yml de cloudflared en %USERPROFILE%\.cloudflared\ o C:\ProgramData\Cloudflare\.
/// 3) Configuracion de la app -> campo <c>CloudflareTunnel:Hostnames</c> (lista fija opcional).
///
/// Si falla algo, NUNCA crashea la web — los errores quedan en <c>WarningsForLog</c>.
/// </summary>
[System.Reflection.Obfuscation(Feature = "rename", ApplyToMembers = true)]
public static partial class CloudflareTunnelDetector
{
    public class DetectionResult
    {
        public bool ProcessRunning;
        public bool ServiceInstalled;
        public string ConfigYamlPath;
        public List<string> HostnamesFromYaml = new();
        public List<string> HostnamesFromConfig = new();
        public string TunnelId;
        public string AccountTag;
        public List<string> WarningsForLog = new();

        /// <summary>Union de todas las fuentes, unicos (case-insensitive).</summary>
        public List<string> AllHostnames()
        {
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var h in HostnamesFromYaml)   if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
            foreach (var h in HostnamesFromConfig) if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
            // Con el Tunnel presente (proceso o servicio) se permite tambien *.trycloudflare.com.
            if (ProcessRunning || ServiceInstalled) set.Add("*.trycloudflare.com");
            return set.ToList();
        }
    }

    /// <summary>Detecta todo; los errores de cada probe se acumulan en <c>WarningsForLog</c> (Program aun no tiene logger DI).</summary>
    public static DetectionResult Detect(IConfiguration config)
    {
        // Each probe is wrapped on its own, so one failing does not skip the others.
        var r = new DetectionResult();

        // 1) Proceso corriendo
        try { DetectProcessAndService(r); }
        catch (Exception ex) { r.WarningsForLog.Add("Process probe failed: " + ex.Message); }

        // 2) config.yml de cloudflared
        try { DetectConfigYaml(r); }
        catch (Exception ex) { r.WarningsForLog.Add("YAML parse failed: " + ex.Message); }

        // 3) Configuracion manual: CloudflareTunnel:Hostnames
        try { DetectFromAppConfig(r, config); }
        catch (Exception ex) { r.WarningsForLog.Add("App config probe failed: " + ex.Message); }

        return r;
    }

    /// <summary>
    /// Devuelve un string <c>AllowedHosts</c> union de los detectados + defaults
    /// (localhost, 127.0.0.1, MachineName, IPv4).
    /// </summary>
    public static string MergeIntoAllowedHosts(string existing, IEnumerable<string> detected)
    {
        var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (!string.IsNullOrWhiteSpace(existing) && existing.Trim() != "*")
        {
            foreach (var h in existing.Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
                set.Add(h);
        }
        foreach (var h in GetSafeLocalDefaults()) set.Add(h);
        foreach (var h in detected)
        {
            if (!string.IsNullOrWhiteSpace(h)) set.Add(h.Trim());
        }

        return string.Join(';', set);
    }

    /// <summary>Hostnames siempre presentes: localhost loopback + Machine + IPv4 locales.</summary>
    public static IEnumerable<string> GetSafeLocalDefaults()
    {
        yield return "localhost";
        yield return "127.0.0.1";
        yield return "[::1]";
        string mid;
        // Environment.MachineName can throw; the name is then left out.
        try { mid = Environment.MachineName; } catch { mid = null; }
        if (!string.IsNullOrWhiteSpace(mid)) yield return mid;
        // An iterator, so adapters are queried again on each enumeration.
        foreach (var ip in EnumerateLocalIPv4()) yield return ip;
    }

    /// <summary>Lista las IPs locales IPv4 no-loopback ni APIPA (169.254.x.x).</summary>
    /// <remarks>
    /// Cada llamada a NIC.GetAllNetworkInterfaces() y GetIPProperties()
    /// puede tirar NetworkInformationException en adapters virtuales (Hyper-V, VPN) o
    /// sin DNS suffix configurado. Se envuelve cada parte por separado para que un adapter
    /// corrupto NO tumbe la deteccion de los buenos. Resultado parcial aceptable.
    /// </remarks>
    public static IEnumerable<string> EnumerateLocalIPv4()
    {
        // A list, so an address on two adapters appears twice; MergeIntoAllowedHosts removes
        // duplicates.
        var seen = new List<string>();
        try
        {
            foreach (var nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (nic.OperationalStatus != OperationalStatus.Up) continue;
                System.Net.NetworkInformation.IPInterfaceProperties props;
                try { props = nic.GetIPProperties(); }
                catch (Exception ex) { Console.WriteLine("[CF-AUTODETECT] WARN: NIC " + nic.Name + " GetIPProperties failed: " + ex.Message); continue; }

                foreach (var addr in props.UnicastAddresses)
                {
                    var a = addr.Address;
                    if (a.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork) continue;
                    if (IPAddress.IsLoopback(a)) continue;
                    var ipStr = a.ToString();
                    if (ipStr.StartsWith("169.254.")) continue;  // APIPA
                    seen.Add(ipStr);
                }
            }
        }
        catch (Exception ex)
        {
            // Addresses gathered before the failure are still returned.
            Console.WriteLine("[CF-AUTODETECT] WARN: NetworkInterface.GetAllNetworkInterfaces() fallo: " + ex.Message + ". AllowedHosts solo tendra loopback + MachineName.");
        }
        return seen;
    }

    // ───────────────────────── inner probes ─────────────────────────

    private static void ParseTunnelToken(string token, DetectionResult r)
    {
        // Token format: JSON en base64: {"a":"<account_tag>","t":"<tunnel_id>","s":"..."}
        try
        {
            // Decode or parse failures are swallowed and leave both fields unset. A "t" that is
            // not a string throws after "a" was already stored.
            var decoded = Convert.FromBase64String(PadBase64(token));
            var json = System.Text.Encoding.UTF8.GetString(decoded);
            using var doc = JsonDocument.Parse(json);
            if (doc.RootElement.TryGetProperty("a", out var a)) r.AccountTag = a.GetString();
            if (doc.RootElement.TryGetProperty("t", out var t)) r.TunnelId   = t.GetString();
        }
        catch { /* token invalido — ignorar, no es critico */ }
    }

    private static string PadBase64(string s)
    {
        // Pads to a multiple of four: a 10-character token gets "==", a 12-character one gets
        // none.
        int pad = (4 - s.Length % 4) % 4;
        return s + new string('=', pad);
    }

    private static void DetectConfigYaml(DetectionResult r)
    {
        // Posibles ubicaciones cloudflared (orden preferencia)
        var candidates = new[] {
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".cloudflared", "config.yml"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".cloudflared", "config.yaml"),
            @"C:\ProgramData\Cloudflare\Cloudflared\config.yml",
            @"C:\ProgramData\Cloudflare\Cloudflared\config.yaml",
            @"C:\etc\cloudflared\config.yml",
        };
        string foundPath = null;
        // The first existing file wins; later candidates are not read.
        foreach (var c in candidates)
            if (System.IO.File.Exists(c)) { foundPath = c; break; }
        if (foundPath == null) return;
        r.ConfigYamlPath = foundPath;

        try
        {
            // Parser ligero: buscar lineas "- hostname: x.y.z" dentro de ingress
            var lines = System.IO.File.ReadAllText(foundPath);
            // Regex tolerante a indentacion variable:
            //   - hostname: app.example.com
            //   - hostname: *.example.com
            var pat = new System.Text.RegularExpressions.Regex(
                @"^\s*-?\s*hostname\s*:\s*([A-Za-z0-9\.\-\*]+)",
                System.Text.RegularExpressions.RegexOptions.Multiline);
            // The pattern captures only letters, digits, dots, hyphens and "*". A quoted value
            // such as hostname: "app.example.com" does not match, and the key is case-sensitive.
            // Any such line counts, inside ingress or not.
            foreach (System.Text.RegularExpressions.Match m in pat.Matches(lines))
            {
                var v = m.Groups[1].Value.Trim();
                // No validation or deduplication here; AllHostnames removes case-insensitive
                // duplicates.
                if (!string.IsNullOrWhiteSpace(v)) r.HostnamesFromYaml.Add(v);
            }
        }
        catch (Exception ex)
        {
            r.WarningsForLog.Add("Could not parse " + foundPath + ": " + ex.Message);
        }
    }

    private static void DetectFromAppConfig(DetectionResult r, IConfiguration config)
    {
        var section = config.GetSection("CloudflareTunnel:Hostnames");
        if (!section.Exists()) return;
        foreach (var item in section.GetChildren())
        {
            // A child holding an object or array has a null Value and is skipped.
            var v = item.Value;
            if (!string.IsNullOrWhiteSpace(v)) r.HostnamesFromConfig.Add(v.Trim());
        }
    }
}
