/*
 * Decides the portal's request-pipeline rules without an HttpContext: private or loopback client
 * IPs, whether forwarded headers show HTTPS, Permissions-Policy and CSP values, interceptor
 * redirects, static-file caching, and which paths count as support-provider or API paths.
 * VisitanteUsoHttp is true only when CF-Visitor contains "https" and the first comma-separated
 * X-Forwarded-Proto entry is "https". HostPublicoHttps returns the Authority of an absolute HTTPS
 * base URL that is not loopback or localhost; that Authority carries the port only when it is not
 * the default. Both CSP builders end in report-to csp-endpoint, the group that ReportingEndpoints
 * declares.
 */
using System.Net;
using System.Net.Sockets;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras de la canalización del portal: acceso por red, cabeceras de seguridad,
/// redirecciones del interceptor y caché de estáticos — sin HttpContext, testeables.
/// </summary>
public static class ReglasCanalizacion
{
    public const string MensajeRedPublica = "Forbidden: access restricted to private network or Cloudflare tunnel.";
    /// <summary>
    /// max-age is in seconds, so 31536000 is 365 days; includeSubDomains extends the rule to every
    /// subdomain.
    /// </summary>
    public const string Hsts = "max-age=31536000; includeSubDomains; preload";
    public const string ReportingEndpoints = "csp-endpoint=\"/api/csp-report\"";

    /// <summary>
    /// Shared middle of both CSP variants; it ends in "; " so the script-src directive can be
    /// appended directly.
    /// </summary>
    private const string CspRestos =
        "worker-src 'self' blob: https://cdn.jsdelivr.net; style-src 'self' 'unsafe-inline' https://cdn.jsdelivr.net https://cdn.datatables.net https://cdnjs.cloudflare.com https://fonts.googleapis.com; img-src 'self' data: blob: https:; font-src 'self' data: https://cdn.jsdelivr.net https://cdnjs.cloudflare.com https://fonts.gstatic.com; connect-src 'self' https://cdn.jsdelivr.net https://cdn.datatables.net https://tessdata.projectnaptha.com https://unpkg.com; ";

    /// <summary>
    /// True para loopback y redes privadas (RFC 1918 y fc00::/7). IPv4-mapeada a IPv6 → se desenvuelve.
    /// </summary>
    public static bool EsRedPrivadaOLoopback(IPAddress ip)
    {
        if (ip.IsIPv4MappedToIPv6) ip = ip.MapToIPv4();
        if (IPAddress.IsLoopback(ip)) return true;

        if (ip.AddressFamily == AddressFamily.InterNetwork)
        {
            var b = ip.GetAddressBytes();
            if (b[0] == 10) return true;                                      // 10.0.0.0/8
            if (b[0] == 192 && b[1] == 168) return true;                      // 192.168.0.0/16
            if (b[0] == 172 && b[1] >= 16 && b[1] <= 31) return true;         // 172.16.0.0/12
        }
        else if (ip.AddressFamily == AddressFamily.InterNetworkV6)
        {
            // Masking the low bit of the first byte matches both the fc and fd prefixes, so
            // fd12::1 passes and fe80::1 does not.
            if ((ip.GetAddressBytes()[0] & 0xFE) == 0xFC) return true;        // fc00::/7 (ULA)
        }
        // Public addresses and any other address family end here as not private.
        return false;
    }

    /// <summary>
    /// True si el visitante llegó por HTTPS según las cabeceras <c>CF-Visitor</c> y
    /// <c>X-Forwarded-Proto</c> (primer segmento de la coma, sin distinguir mayúsculas).
    /// </summary>
    public static bool VisitanteUsoHttp(string? cfVisitor, string? xForwardedProto)
        => (cfVisitor ?? "").Contains("https", StringComparison.OrdinalIgnoreCase)
           && (xForwardedProto ?? "").Split(',')[0].Trim().Equals("https", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Host (con puerto) de la URL pública si es HTTPS y no es loopback/localhost; null en otro caso.
    /// </summary>
    public static string? HostPublicoHttps(string? publicBaseUrl)
        => System.Uri.TryCreate(publicBaseUrl, System.UriKind.Absolute, out var publicBase)
           && publicBase.Scheme == System.Uri.UriSchemeHttps
           && !publicBase.IsLoopback
           && !publicBase.Host.Equals("localhost", StringComparison.OrdinalIgnoreCase)
               ? publicBase.Authority : null;

    /// <summary>
    /// Cabecera Permissions-Policy según la ruta.
    /// </summary>
    public static string PermissionsPolicy(string ruta)
    {
        // A null ruta, possible despite the non-nullable type, becomes empty and so gets the
        // all-denied default.
        var r = ruta ?? "";
        // The ternary below checks scanner, then panel, then facial. For example,
        // /Plataforma/AccionPersonal/Facial gets the panel policy, which allows usb only and not
        // camera.
        var esEscaner = r.StartsWith("/Plataforma/ConsentimientoFirmar", StringComparison.OrdinalIgnoreCase);
        var esPanel   = r.StartsWith("/Plataforma/AccionPersonal", StringComparison.OrdinalIgnoreCase)
                    && !esEscaner;
        // Suffix tests match at any depth, such as /x/Facial, unlike the prefix tests above.
        var esFacial  = r.EndsWith("/Facial", StringComparison.OrdinalIgnoreCase)
                     || r.EndsWith("/EmpleadoConsentimiento", StringComparison.OrdinalIgnoreCase);
        return esEscaner ? "camera=(self), microphone=(), geolocation=(), usb=()"
            : esPanel    ? "camera=(), microphone=(), geolocation=(), usb=(self)"
            : esFacial   ? "camera=(self), microphone=(), geolocation=(), usb=(self)"
                         : "camera=(), microphone=(), geolocation=(), usb=()";
    }

    /// <summary>
    /// True si la ruta es una página .html estática.
    /// </summary>
    public static bool EsHtmlEstatica(string ruta) => (ruta ?? "").EndsWith(".html", StringComparison.OrdinalIgnoreCase);

    /// <summary>Directiva script-src con el nonce de la respuesta.</summary>
    private static string ScriptSrc(string nonce, bool htmlEstatica) =>
        string.Concat("script-src 'self'",
            htmlEstatica ? "" : " 'unsafe-inline'",
            " cdn.jsdelivr.net cdn.datatables.net cdnjs.cloudflare.com unpkg.com 'nonce-", nonce, "'; ");

    /// <summary>
    /// CSP de enforce.
    /// </summary>
    public static string Csp(string nonce, bool htmlEstatica)
        => "default-src 'self'; " + CspRestos + ScriptSrc(nonce, htmlEstatica) + "upgrade-insecure-requests; report-to csp-endpoint";

    /// <summary>
    /// CSP de solo reporte.
    /// </summary>
    public static string CspReportOnly(string nonce, bool htmlEstatica)
        => "default-src 'self'; " + CspRestos + ScriptSrc(nonce, htmlEstatica) + "report-to csp-endpoint";

    /// <summary>Redirección del interceptor según el modo del portal.</summary>
    /// <param name="path">Ruta de la petición.</param>
    /// <param name="modoSetup">Modo "Conectar" activo.</param>
    /// <param name="licenciaInvalida">Licencia no válida.</param>
    /// <returns>Ruta a redirigir, o null si deja pasar.</returns>
    public static string? RedireccionInterceptor(string path, bool modoSetup, bool licenciaInvalida)
    {
        // These extension tests are case-sensitive, so /img/LOGO.PNG is not treated as an asset
        // and can be redirected.
        var esAssetOStatic = path.EndsWith(".css")
                        || path.EndsWith(".js")
                        || path.EndsWith(".svg")
                        || path.EndsWith(".ico")
                        || path.EndsWith(".png")
                        || path.EndsWith(".woff")
                        || path.EndsWith(".woff2");
        // Setup mode is checked first and overrides an invalid license; the license branch runs
        // only when setup mode is off.
        if (modoSetup)
        {
            var esActivadorDeModo = path.StartsWith("/Plataforma/ConectarMigracion")
                                    || path.StartsWith("/api/");
            var esAdminLic = path.StartsWith("/AdminLicencia", StringComparison.OrdinalIgnoreCase);
            // In setup mode, only the setup page (any case), /api/ (exact case), /AdminLicencia
            // (any case) and assets pass. Everything else, such as /Nomina, is sent to the setup
            // page.
            if (!esActivadorDeModo && !path.StartsWith("/Plataforma/ConectarMigracion", StringComparison.OrdinalIgnoreCase)
                && !esAssetOStatic && !esAdminLic) return "/Plataforma/ConectarMigracion";
        }
        else if (licenciaInvalida)
        {
            var esActivacion = path.StartsWith("/AdminLicencia/");
            var esAdminLic = path.StartsWith("/AdminLicencia", StringComparison.OrdinalIgnoreCase);
            // With an invalid license, only /AdminLicencia paths in any case and assets pass.
            // /api/ is not exempt here, so /api/x yields /AdminLicencia.
            if (!esActivacion && !path.StartsWith("/AdminLicencia", StringComparison.OrdinalIgnoreCase)
                && !esAssetOStatic && !esAdminLic) return "/AdminLicencia";
        }
        else if (path.StartsWith("/Plataforma/ConectarMigracion", StringComparison.OrdinalIgnoreCase)
                 || path.StartsWith("/AdminLicencia", StringComparison.OrdinalIgnoreCase))
        {
            // When neither mode applies, leftover visits to the setup or license pages are sent to
            // the home page.
            return "/";
        }
        // null tells the caller to let the request continue.
        return null;
    }

    /// <summary>
    /// Uses the same any-case prefix test as the interceptor; because it is a prefix test,
    /// /AdminLicenciaX matches too.
    /// </summary>
    public static bool EsAdminLicenciaResidual(string path) => path.StartsWith("/AdminLicencia", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Cache-Control de los estáticos: los versionados (<c>?v=</c>) son inmutables; los demás
    /// de código y páginas se revalidan siempre.
    /// </summary>
    public static string? CacheControlEstatico(bool versionada, string nombreArchivo)
    {
        // The name is reduced to its last path segment and lower-cased before any test, so
        // js/App.JS is treated as a .js file.
        var nombre = Path.GetFileName(nombreArchivo).ToLowerInvariant();
        // A version query wins over the extension: any versioned file, whether image or script, is
        // cached for one year as immutable.
        if (versionada) return "public, max-age=31536000, immutable";
        var esRevalidable = nombre.EndsWith(".js") || nombre.EndsWith(".css")
                          || nombre.EndsWith(".html") || nombre.EndsWith(".json")
                          || nombre.EndsWith(".webmanifest");
        // Unversioned code and pages may be stored, but they must be revalidated on every use.
        if (esRevalidable) return "public, max-age=0, must-revalidate";
        // Other types, such as an unversioned logo.png, return null, so this rule supplies no
        // Cache-Control value.
        return null;
    }

    /// <summary>Rutas que puede ver el proveedor de soporte.</summary>
    public static bool ProveedorPuedeVer(string path)
        => path.StartsWith("/Login",               StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/Plataforma/Atencion", StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/Plataforma/Mirror",   StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/Plataforma/Migracion",   StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/Plataforma/Canalizacion", StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/Logout",              StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/css/",                StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/js/",                 StringComparison.OrdinalIgnoreCase)
        || path.StartsWith("/lib/",                StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// The trailing slash is required, so /api alone and /apiX are not API paths.
    /// </summary>
    public static bool EsRutaApi(string path) => path.StartsWith("/api/", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Errores de API que se reportan: fallas del servidor (500, 502, 503).
    /// </summary>
    public static bool EsRechazoApiReportable(int estado)
        => estado == StatusCodes.Status500InternalServerError
           || estado == StatusCodes.Status502BadGateway
           || estado == StatusCodes.Status503ServiceUnavailable;

    /// <summary>
    /// Doubled braces in the interpolated verbatim string emit literal braces, so motivo 3 yields
    /// {"sesionExpulsada":3}.
    /// </summary>
    public static string JsonSesionExpulsada(int motivo)
        => $@"{{""sesionExpulsada"":{motivo}}}";
}
