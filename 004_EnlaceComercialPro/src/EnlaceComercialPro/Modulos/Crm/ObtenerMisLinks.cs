/*
 * The origin that links sent to customers start with, written from its caller (quote e-mail): the
 * public base URL by PublicUrlHelper's rules.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Crm;

public static class ObtenerMisLinks
{
    public static string OriginActual(HttpRequest req, IConfiguration cfg) => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(req, cfg);
}
