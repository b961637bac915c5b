/*
 * Builds the https base address for emailed links by trying sources in order and returning at the
 * first hit: a configured absolute URL, request hosts exactly listed in AllowedHosts,
 * ForwardedProtos hosts, pattern-matched request hosts behind a loopback proxy, the first usable
 * listed host, then a .invalid marker. Three local functions over the parsed list decide which
 * hosts are accepted.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using System.Linq;
using System.Net;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Resuelve la URL pública base del sitio (sin barra final) tomando en cuenta
/// el host del request actual y aplicando una whitelist (AllowedHosts).
///
/// El header Host (y X-Forwarded-Host) puede ser manipulado por el cliente,
/// lo que permitiría generar enlaces en correos al dominio que un atacante
/// quisiera ("password reset poisoning").
///
/// Variables de configuración soportadas:
///  - SitePublicSettings:PublicBaseUrl: URL fija; tiene prioridad sobre todo
///    salvo que apunte a localhost / loopback.
///  - SitePublicSettings:AllowedHosts: lista separada por comas o punto y coma
///    de hosts permitidos. Soporta `*.dominio.com` para subdominios y `*` para
///    permitir todos (no recomendado).
/// </summary>
public static partial class PublicUrlHelper
{
    /// <summary>
    /// Devuelve la URL pública base (sin barra final).
    /// </summary>
    public static string ResolveBaseUrl(HttpRequest? req, IConfiguration? cfg)
    {
        // 1) Override absoluto: gana salvo que apunte a localhost / loopback.
        var raw = cfg?["SitePublicSettings:PublicBaseUrl"];
        if (!string.IsNullOrWhiteSpace(raw) &&
            raw.IndexOf("localhost", System.StringComparison.OrdinalIgnoreCase) < 0
            && !raw.Contains("127.0.0.1"))
        {
            return raw.TrimEnd('/');
        }

        // 2) Whitelist
        var allowedHosts = (cfg?["SitePublicSettings:AllowedHosts"] ?? "")
            .Split(new[] { ',', ';' }, System.StringSplitOptions.RemoveEmptyEntries)
            .Select(h => h.Trim().TrimStart('.'))
            .Where(h => h.Length > 0)
            .ToList();

        // Entries are trimmed and lose leading dots, so ".example.com" is stored as "example.com".
        // A "*" entry counts only in IsAllowed, which only the proxy step uses.
        bool wildcard = allowedHosts.Contains("*");

        bool IsExactlyAllowed(string? h)
        {
            return allowedHosts.Any(a => a.Equals(h, System.StringComparison.OrdinalIgnoreCase));
        }

        bool IsAllowed(string h)
        {
            if (wildcard) return true;
            if (allowedHosts.Any(a => a.Equals(h, System.StringComparison.OrdinalIgnoreCase))) return true;
            // Example: "*.example.com" gives suffix ".example.com", so "shop.example.com" passes,
            // while "example.com" fails the length test because 11 is not above 12.
            return allowedHosts.Any(a =>
                // Soporta "sub.dominio.com" si en la whitelist está "*.dominio.com"
                a.StartsWith("*.", System.StringComparison.Ordinal) &&
                System.Uri.CheckHostName(h) == System.UriHostNameType.Dns &&
                h.Length > a.Length - 1 &&
                h.EndsWith(a.Substring(1), System.StringComparison.OrdinalIgnoreCase));
        }

        // A host must contain a dot and no '*', and must not be localhost or an IP literal, so
        // wildcard entries are never returned as hosts.
        bool IsSafeHost(string? h)
        {
            if (string.IsNullOrWhiteSpace(h)) return false;
            h = h.Trim();
            if (h.Length == 0) return false;
            if (h.Contains('*')) return false;
            if (!h.Contains('.')) return false;
            // Rechaza localhost y cualquier IP literal
            if (h.Equals("localhost", System.StringComparison.OrdinalIgnoreCase)) return false;
            if (IPAddress.TryParse(h, out _)) return false;
            return true;
        }

        string? FirstValue(string? value)
        {
            // Keeps the first comma-separated value, so "a.example.com, b.example.com" yields
            // "a.example.com". A null request yields null.
            return value?.Split(',')[0].Trim();
        }

        // 3) X-Forwarded-Host o Host del request, sólo si coinciden exactamente
        //    con un host de la whitelist.
        string?[] candidates =
        {
            FirstValue(req?.Headers["X-Forwarded-Host"].ToString()),
            FirstValue(req?.Host.Host)
        };
        // X-Forwarded-Host is tried before Host. IsSafeHost rejects '*', so only plain listed
        // names match here, never subdomain patterns.
        var host = candidates.FirstOrDefault(h => IsSafeHost(h) && IsExactlyAllowed(h));
        if (!string.IsNullOrEmpty(host))
            return $"https://{host}";

        // 4) Hosts de respaldo configurados (se descarta el puerto).
        var xfprotoRaw = cfg?.GetSection("SitePublicSettings:ForwardedProtos").Get<string[]>();
        xfprotoRaw ??= System.Array.Empty<string>();
        // Each entry is cut at its first comma and then at its first colon, so
        // "app.example.com:8443" becomes "app.example.com". These hosts are checked only by
        // IsSafeHost, not against AllowedHosts.
        var xfProto = xfprotoRaw.Select(raw =>
            {
                raw = (raw ?? "").Split(',')[0].Trim();
                var colon = raw.IndexOf(':');
                if (colon > 0)
                    raw = raw.Substring(0, colon);
                return raw.Trim();
            })
            .FirstOrDefault(h => IsSafeHost(h));
        if (!string.IsNullOrEmpty(xfProto))
            return $"https://{xfProto}";

        // 5) Detrás de un proxy local (loopback con X-Forwarded-For) se aceptan
        //    también los subdominios y el comodín de la whitelist.
        var remoteIp = req?.HttpContext?.Connection?.RemoteIpAddress;
        bool fromProxy = remoteIp != null &&
            IPAddress.IsLoopback(remoteIp.IsIPv4MappedToIPv6 ? remoteIp.MapToIPv4() : remoteIp)
            && !string.IsNullOrWhiteSpace(req?.Headers["X-Forwarded-For"].ToString());

        if (fromProxy)
        {
            host = candidates.FirstOrDefault(h => IsSafeHost(h) && IsAllowed(h!));
            if (!string.IsNullOrEmpty(host))
                return $"https://{host}";
        }

        // 6) Fallback: primer host seguro de la whitelist.
        var firstAllowed = allowedHosts.FirstOrDefault(h => IsSafeHost(h));
        // Also reached when the list holds only "*" or "*.domain" entries, because IsSafeHost
        // skips them.
        if (string.IsNullOrWhiteSpace(firstAllowed))
        {
            // Centinela que evita confiar en el Host header del cliente y deja
            // claro que falta configurar la URL pública. El dominio .invalid no
            // resuelve en ningún DNS.
            return "https://PUBLIC_BASE_URL_NOT_CONFIGURED.invalid";
        }

        return $"https://{firstAllowed}";
    }
}
