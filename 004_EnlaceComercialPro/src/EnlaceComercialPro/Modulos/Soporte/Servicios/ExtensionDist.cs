/*
 * The extension's published package as the distribution endpoints name it (written from its callers):
 * folder, meta.json, secret and extension id are the quote assistant's (ExtensionCotizador).
 * How the CRX name is derived from the secret is not in the source: NombreCrx and UrlPublica are
 * compile-only and answer "", so the admin status reports the extension as not published.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Soporte;

public static class ExtensionDist
{
    public static string Dir(IConfiguration config) => ExtensionCotizador.Carpeta(config);
    public static MetaCrx? Cargar(IConfiguration config) => ExtensionCotizador.Meta(config);
    public static string Secreto(IConfiguration config) => ExtensionCotizador.Secreto(config);
    public static string? IdExtension(IConfiguration config, MetaCrx? meta) => ExtensionCotizador.Id(config, meta);
    public static string NombreCrx(string secreto) => "";
    public static string UrlPublica(string baseUrl, string nombreCrx) => "";
}
