/*
 * Works out a client IP string from the connection and forwarding headers for logs, and derives a
 * rate-limit key from it. Resolve wraps the private lookup and caps its length. LlaveLimite parses
 * that result and groups IPv6 addresses by their /64 prefix, so every address within one prefix
 * shares a key.
 */
using Microsoft.AspNetCore.Http;
using System.Net;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Resolución de la IP real del cliente (detrás de IIS / Cloudflare).
///
/// Cadena: RemoteIpAddress (si no es loopback) → X-Forwarded-For → CF-Connecting-IP.
/// Usar SOLO para logging y bitácora (nunca para control de acceso — se spoofea).
/// </summary>
public static class ClientIp
{
    /// <summary>
    /// IP pública del cliente para auditoría/logging. Prioridad:
    ///   1) RemoteIpAddress de la conexión, si no es loopback
    ///   2) X-Forwarded-For último salto (cuando llega a través del proxy local)
    ///   3) CF-Connecting-IP último valor
    ///   4) RemoteIpAddress o "unknown"
    /// El resultado se recorta a 45 caracteres.
    /// </summary>
    public static string Resolve(HttpContext? ctx)
    {
        var ip = Resolve_(ctx);
        // 45 characters is the longest textual IPv6 form with an embedded IPv4 tail; any longer
        // header value is cut to its first 45 characters.
        return ip.Length > 45 ? ip[..45] : ip;
    }

    /// <summary>
    /// IP canónica para el bucket del rate-limit.
    /// Si se usara la dirección IPv6 completa, un atacante podría rotar dentro de su
    /// rango y evadir LoginRateLimiter. Para v6 normalizamos al /64 (rango habitual de una interfaz).
    /// Para v4, usamos la dirección tal cual.
    /// </summary>
    public static string LlaveLimite(HttpContext? ctx)
    {
        var ip = Resolve(ctx);
        // Values that do not parse, such as "unknown" or a header that is not an address, are used
        // as the key unchanged.
        if (!IPAddress.TryParse(ip, out var addr))
            return ip;

        if (addr.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6)
        {
            // Mapped IPv4-en-IPv6 → desenmascarar a v4
            if (addr.IsIPv4MappedToIPv6)
                return addr.MapToIPv4().ToString();

            // v6 real → cortar a /64 (4 primeros hextets); evita rotación dentro del rango
            var bytes = addr.GetAddressBytes();
            // Zeroing bytes 8 to 15 keeps the first 64 bits: 2001:db8:1:2:aa:bb:cc:dd becomes
            // 2001:db8:1:2::/64.
            for (int i = 8; i < 16; i++) bytes[i] = 0;
            return new IPAddress(bytes).ToString() + "/64";
        }

        return ip;
    }

    private static string Resolve_(HttpContext? ctx)
    {
        if (ctx is null)
            return "unknown";

        // Si la conexión no viene de loopback, la dirección remota ya es la del cliente.
        var remote = ctx.Connection.RemoteIpAddress;
        // The headers are consulted only when the connection address is loopback or missing.
        if (remote is not null && !IPAddress.IsLoopback(remote))
            return remote.ToString();

        // Detrás del proxy local (IIS), X-Forwarded-For trae la IP del cliente real.
        var forwarded = ctx.Request.Headers["X-Forwarded-For"].ToString();
        if (!string.IsNullOrWhiteSpace(forwarded))
        {
            // Tomamos el último salto (el que agregó el proxy local con la IP que se le conectó);
            // los saltos anteriores los puede escribir el propio cliente.
            var hops = forwarded.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            if (hops.Length > 0)
                return hops[^1];
        }

        var cf = ctx.Request.Headers["CF-Connecting-IP"].ToString();
        if (!string.IsNullOrWhiteSpace(cf))
        {
            // Se toma el último valor de la cabecera
            var cfs = cf.Split(',');
            // Unlike X-Forwarded-For, empty entries are not removed here, so a value ending in a
            // comma returns an empty string.
            return cfs[^1].Trim();
        }

        // Reached only when the connection is loopback or null and neither header has a value; a
        // loopback address is then returned as is.
        return remote?.ToString() ?? "unknown";
    }
}
