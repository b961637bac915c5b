/*
 * Blocks client IPs at the Cloudflare edge through zone access rules and later deletes the rules
 * that have expired. BloquearAsync posts a block rule whose notes carry the tag, a signature label
 * and an expires=<unix seconds> stamp. An in-memory map of expiry times per key stops repeated
 * posts for a key whose ban is still running. PurgarExpiradasAsync lists the tagged rules, reads
 * each stamp back from the notes, deletes those already past and clears the matching map entries.
 * Both do nothing unless the API token and zone id are configured.
 */
using System.Net.Http.Headers;

namespace EnlaceComercialPro.Services.Seguridad;

using System;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

/// <summary>
/// Bloqueo de IPs en el borde (Cloudflare) mediante reglas de acceso marcadas
/// con nuestro tag; la caducidad de cada regla va anotada en sus notas.
/// </summary>
public class CloudflareBlockService : ICloudflareBlockService
{
    private readonly IConfiguration _cfg;
    private readonly ILogger<CloudflareBlockService> _log;
    // anti-spam: expiración (UTC) por clave, una por IP mientras corre la regla
    private readonly ConcurrentDictionary<string, DateTime> _ultimo = new();
    // Single shared client (mas eficiente y no agota sockets bajo carga)
    private static readonly HttpClient _http = new()
    {
        BaseAddress = new Uri("https://api.cloudflare.com/client/v4/"),
        Timeout = TimeSpan.FromSeconds(15)
    };
    // Tag de nuestras reglas — NUNCA tocar endpoints/reglas sin este tag.
    private const string Tag = "ECP-WATCHDOG";

    public CloudflareBlockService(IConfiguration cfg, ILogger<CloudflareBlockService> log)
    {
        _cfg = cfg; _log = log;
    }

    private string Token => _cfg["CLOUDFLARE_API_TOKEN"] ?? "";   // nunca hardcodeado
    private string ZoneId => _cfg["CLOUDFLARE_ZONE_ID"] ?? "";
    public bool Habilitado => !string.IsNullOrWhiteSpace(Token) && !string.IsNullOrWhiteSpace(ZoneId);

    private static (string prefix, string ipAux) Descomponer(string ipKey)
    {
        // A key of the form "a|b" becomes target "full:a" with value "b"; any other key is sent as
        // target "ip" with the whole key as its value.
        return ipKey.Contains('|')
            ? ("full:" + ipKey.Split('|')[0], ipKey.Split('|')[1])
            : ("ip", ipKey);
    }

    public async Task BloquearAsync(string ipKey, string sig, int banSeg)
    {
        // Keys containing a colon, such as IPv6 literals, are never blocked here.
        if (!Habilitado || string.IsNullOrWhiteSpace(ipKey) || ipKey.Contains(':')) return;
        try
        {
            // A non-positive duration falls back to 60 seconds; with banSeg 300 the stamp is the
            // current time plus 300 seconds.
            var expires = DateTime.UtcNow.AddSeconds(banSeg > 0 ? banSeg : 60);
            // The stored expiry, not the remote rule, decides whether a key still counts as
            // banned; once it has passed, a new rule is posted.
            if (_ultimo.TryGetValue(ipKey, out var prev) && prev > DateTime.UtcNow) return; // ya bloqueada
            _ultimo[ipKey] = expires;
            var (prefix, ipAux) = Descomponer(ipKey);

            var desc  = $"{Tag} {sig} expires={new DateTimeOffset(expires).ToUnixTimeSeconds()}";

            var body = JsonSerializer.Serialize(new { mode = "block",
                configuration = new { target = prefix, value = ipAux }, notes = desc });

            using var req = new HttpRequestMessage(HttpMethod.Post,
                $"zones/{ZoneId}/firewall/access_rules/rules");
            req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", Token);
            req.Content = new StringContent(body, Encoding.UTF8, "application/json");
            using var resp = await _http.SendAsync(req);
            // On a failed status or an exception the key is removed from the map, so the next call
            // can try again.
            if (resp.IsSuccessStatusCode) _log.LogInformation("cf-blocked {Ip} sig={Sig} until={Until}", ipKey, sig, expires);
            else { _ultimo.TryRemove(ipKey, out _); _log.LogWarning("cf-block-failed {Ip} code={Code}", ipKey, (int)resp.StatusCode); }
        }
        catch (Exception ex) { _ultimo.TryRemove(ipKey, out _); _log.LogError(ex, "cf-block-error {Ip}", ipKey); }
    }

    /// <summary>
    /// La caducidad va en las notas de la regla (expires=&lt;unix&gt;). Borra las
    /// reglas con nuestro tag cuya caducidad ya pasó y devuelve cuántas borró.
    /// </summary>
    public async Task<int> PurgarExpiradasAsync()
    {
        if (!Habilitado) return 0;
        int borradas = 0;
        try
        {
            using var list = new HttpRequestMessage(HttpMethod.Get,
                $"zones/{ZoneId}/firewall/access_rules/rules?notes={Tag}&per_page=100");
            list.Headers.Authorization = new AuthenticationHeaderValue("Bearer", Token);
            using var resp = await _http.SendAsync(list);
            if (!resp.IsSuccessStatusCode) return 0;
            var raw = await resp.Content.ReadAsStringAsync();
            using var doc = JsonDocument.Parse(raw);
            if (!doc.RootElement.TryGetProperty("result", out var arr) || arr.ValueKind != JsonValueKind.Array) return 0;
            var ahora = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            foreach (var r in arr.EnumerateArray())
            {
                string desc = r.TryGetProperty("notes", out var p) ? (p.GetString() ?? "") : "";
                // The tag is checked again locally, so rules whose notes do not start with it are
                // never deleted.
                if (!desc.StartsWith(Tag, StringComparison.Ordinal)) continue;        // solo lo nuestro
                var m = System.Text.RegularExpressions.Regex.Match(desc, @"expires=(\d+)");
                if (!m.Success || !long.TryParse(m.Groups[1].Value, out var exp) || exp <= 0) continue;
                // A rule whose stamp equals the current second is kept until the next pass.
                if (exp >= ahora) continue;                                      // aún vigente
                string id = r.GetProperty("id").GetString() ?? "";
                if (string.IsNullOrEmpty(id)) continue;
                using var del = new HttpRequestMessage(HttpMethod.Delete,
                    $"zones/{ZoneId}/firewall/access_rules/rules/{id}");
                del.Headers.Authorization = new AuthenticationHeaderValue("Bearer", Token);
                using var delResp = await _http.SendAsync(del);
                if (delResp.IsSuccessStatusCode)
                {
                    borradas++;
                    // The map entry is removed by the rule's configured value, which equals the
                    // key only for plain IP keys.
                    if (r.TryGetProperty("configuration", out var conf) && conf.TryGetProperty("value", out var val))
                        _ultimo.TryRemove(val.GetString() ?? "", out _);
                }
            }
        }
        catch (Exception ex) { _log.LogWarning(ex, "cf-gc-failed"); }
        // An exception stops the loop early, and rules deleted before it are still counted in the
        // returned number.
        return borradas;
    }
}
