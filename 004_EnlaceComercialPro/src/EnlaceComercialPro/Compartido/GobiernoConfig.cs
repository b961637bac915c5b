/*
 * Reads the WhatsApp Cloud API token and phone-number id from configuration, each taking a current
 * key and falling back to an older one; the HttpContext and company context go unread, so every
 * company gets the same values.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace Configuracion.MetodosGenerales;

/// <summary>The WhatsApp Cloud API settings the senders use: the Meta access token and the phone-number id.</summary>
public static class GobiernoConfig
{
    public static Task<string?> ObtenerMetaTokenAsync(HttpContext? http, IConfiguration config, EnlaceComercialPro.Services.ICompanyContext companyContext) =>
        Task.FromResult(Valor(config, "WhatsAppSettings:Token", "WhatsApp:AccessToken"));

    public static Task<string?> ObtenerTokenWAPorPaisAsync(HttpContext? http, IConfiguration config, EnlaceComercialPro.Services.ICompanyContext companyContext) =>
        Task.FromResult(Valor(config, "WhatsAppSettings:PhoneId", "WhatsApp:PhoneNumberId"));

    /// <summary>
    /// A blank or whitespace-only value under clave counts as unset, so the older key's value is
    /// returned, which may be null.
    /// </summary>
    private static string? Valor(IConfiguration config, string clave, string claveAnterior) =>
        string.IsNullOrWhiteSpace(config[clave]) ? config[claveAnterior] : config[clave];
}
