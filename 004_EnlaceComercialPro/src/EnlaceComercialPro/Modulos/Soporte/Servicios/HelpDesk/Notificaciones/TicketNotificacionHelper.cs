/*
 * Base URL of the links that ticket mails carry (written from its callers): the configured
 * AppSettings:BaseUrl, as the older CSAT trigger reads it, else the scheme and host of the current
 * request, else empty.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

public static class TicketNotificacionHelper
{
    public static string ResolverBaseUrl(HttpRequest? request, IConfiguration config)
    {
        var configurada = config["AppSettings:BaseUrl"];
        if (!string.IsNullOrWhiteSpace(configurada)) return configurada.TrimEnd('/');
        return request == null ? "" : $"{request.Scheme}://{request.Host}";
    }
}
