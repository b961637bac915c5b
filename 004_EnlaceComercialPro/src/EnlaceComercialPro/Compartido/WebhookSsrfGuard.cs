/*
 * Addresses an outgoing request the server makes on a user's behalf may not reach: loopback,
 * private and unique-local networks, link-local, unspecified, multicast and reserved ranges.
 */
using System.Net;
using System.Net.Sockets;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

public static class WebhookSsrfGuard
{
    public static bool IsBlockedIp(IPAddress ip)
    {
        if (ip.IsIPv4MappedToIPv6) ip = ip.MapToIPv4();
        if (ReglasCanalizacion.EsRedPrivadaOLoopback(ip)) return true;
        if (ip.Equals(IPAddress.Any) || ip.Equals(IPAddress.IPv6Any) || ip.Equals(IPAddress.Broadcast)) return true;
        if (ip.AddressFamily == AddressFamily.InterNetwork)
        {
            var b = ip.GetAddressBytes();
            return b[0] == 0 || b[0] >= 224                       // 0.0.0.0/8, multicast and reserved
                || (b[0] == 169 && b[1] == 254)                   // link-local
                || (b[0] == 100 && b[1] >= 64 && b[1] <= 127);    // carrier-grade NAT
        }
        return ip.IsIPv6LinkLocal || ip.IsIPv6SiteLocal || ip.IsIPv6Multicast;
    }
}
