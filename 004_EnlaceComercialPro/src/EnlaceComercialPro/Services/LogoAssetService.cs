/*
 * Resolves the current company's logo as a data URI or a versioned URL, and supplies the site's
 * own logo for screens and PDF footers. The company comes from the request's company context. Its
 * logo is looked up first as an uploaded file, then through a path stored in its database, and the
 * outcome is cached per company for 30 minutes. The same cache entry feeds both the data URI and
 * the URL version. Invalidar empties the per-company and fallback caches, but not the global logo,
 * which is kept until the process restarts.
 */
using System.Collections.Concurrent;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

// Sirve el logotipo de la empresa para la UI y los documentos PDF.
//
// El logo subido de cada empresa vive en CarpetaLogos; si no está, se usa la
// ruta registrada en la BD de la empresa. Cada resultado se guarda 30 minutos
// en cache, y la URL lleva una versión (v) para que no se muestre un logo viejo.
public class LogoAssetService : ILogoAssetService
{
    // Cache por empresa: (vencimiento, logo, dataUri). Se renueva al vencer.
    private static readonly ConcurrentDictionary<string,
        (DateTime exp, (byte[] bytes, string mime, string huella)? logo, string? dataUri)> LogoCache = new(StringComparer.OrdinalIgnoreCase);

    private readonly IWebHostEnvironment _env;
    private readonly ILogger<LogoAssetService> _logger;
    private readonly Microsoft.AspNetCore.Http.IHttpContextAccessor _http;

    // Logo global en cache (archivo local; no depende de la empresa).
    private static string? _logoCache;
    // Logo de respaldo cuando la empresa no tiene logo propio (cache 30 minutos).
    private static (DateTime exp, string url)? _empresaCache;

    public LogoAssetService(IWebHostEnvironment env, ILogger<LogoAssetService> logger,
        Microsoft.AspNetCore.Http.IHttpContextAccessor http)
    {
        _env = env;
        _logger = logger;
        _http = http;
    }

    // Carpeta de datos compartida del equipo donde se guardan los logos subidos.
    public static string CarpetaLogos
    {
        get
        {
            // The shared application data folder of the machine, so uploaded logos sit outside the
            // web root.
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "EnlaceComercialPro", "Logos", "Sistema");
        }
    }

    // Nombre de archivo seguro a partir de un identificador (dígitos de la empresa).
    public static string NombreSeguro(string empresa)
        => System.Text.RegularExpressions.Regex.Replace(empresa ?? "", "[^a-zA-Z0-9_-]", "_");

    /// <summary>
    /// Always ends in .png whatever the real format; for example "ACME 01" maps to ACME_01.png.
    /// </summary>
    public static string RutaLogoSubido(string empresa)
        => Path.Combine(CarpetaLogos, NombreSeguro(empresa) + ".png");

    /// <summary>Invalida el cache de logos por empresa y el logo de respaldo.</summary>
    public void Invalidar()
    {
        LogoCache.Clear();
        _empresaCache = null;
    }

    // Logo global (bytes del archivo local). Se guarda en cache hasta reiniciar.
    public string EnlaceLogo()
    {
        // Read once and then reused, falling back to a static image path when the file can't be
        // read.
        if (_logoCache != null) return _logoCache;
        var logo = LeerArchivoLogo("logo.png") ?? "/images/icon_logo_pacifico.png";
        _logoCache = logo;
        return logo;
    }

    /// <summary>
    /// Yields (null, null) when there is no current request, no company context or any exception,
    /// and callers then fall back to the site logo.
    /// </summary>
    private (string empresa, string cs) ObtenerContexto()
    {
        try
        {
            var ctx = _http.HttpContext?.RequestServices?.GetService<ICompanyContext>();
            return (ctx?.EmpresaActual, ctx?.ConnectionString);
        }
        catch { return (null, null); }
    }

    private (DateTime exp, (byte[] bytes, string mime, string huella)? logo, string? dataUri) RefrescarEntradaLogo(string empresa, string cs)
    {
        // A company with no logo is cached too (logo and dataUri null), so the folder and database
        // are not checked again until the entry expires or Invalidar runs.
        if (LogoCache.TryGetValue(empresa, out var e) && e.exp > DateTime.UtcNow) return e;

        var logo = LogoDeEmpresa(empresa, cs);
        // Example: a PNG becomes "data:image/png;base64," followed by its bytes in Base64.
        string? uri = logo != null ? $"data:{logo.Value.mime};base64,{Convert.ToBase64String(logo.Value.bytes)}" : null;
        var ne = (exp: DateTime.UtcNow.AddMinutes(30), logo, dataUri: uri);
        LogoCache[empresa] = ne;
        return ne;
    }

    // Logo de la empresa como data URI; si no hay, el logo local del sitio.
    public string EmpresaLogo()
    {
        var (empresa, cs) = ObtenerContexto();
        if (!string.IsNullOrWhiteSpace(empresa))
        {
            var entrada = RefrescarEntradaLogo(empresa, cs);
            if (entrada.dataUri != null) return entrada.dataUri;
        }

        // Reached with no company, or when the company has no logo; the fallback carries its own
        // 30-minute expiry, separate from the per-company cache.
        if (_empresaCache is { } cache && cache.exp > DateTime.UtcNow) return cache.url;

        var logo = LeerArchivoLogo("logo.png") ?? "/images/EmpresaLogo.png";
        _empresaCache = (DateTime.UtcNow.AddMinutes(30), logo);
        return logo;
    }

    // URL del logotipo de la empresa. Si la empresa tiene logo, se sirve por
    // /images/logo-comercio con su versión; si no, el logo local del sitio.
    public string EmpresaLogoUrl()
    {
        // Logo PNG + su versión (huella). El PNG se sirve con la misma versión
        // en la URL → sin caché viejo en ningún lado (navegador ni trabajos).
        var (empresa, cs) = ObtenerContexto();
        string ver;
        if (!string.IsNullOrWhiteSpace(empresa))
        {
            var logo = RefrescarEntradaLogo(empresa, cs).logo;
            if (logo != null)
            {
                // The version mixes the byte count with the hash of the source tag ("subido" or
                // "bd"), so a new file of a different size or source changes the URL. For example,
                // 4096 bytes XOR a hash of 0x10 gives "00001010". String hashes in .NET vary
                // between process runs, so the value also changes after a restart.
                ver = ((uint)(logo.Value.bytes.Length ^ logo.Value.huella.GetHashCode())).ToString("x8");
                return
                    $"/images/logo-comercio?v={ver}&e={NombreSeguro(empresa)}";
            }
        }

        ver = "";
        // The fallback version is the file's last-write ticks; any error leaves it empty.
        try { ver = System.IO.File.GetLastWriteTimeUtc(
            Path.Combine(_env.WebRootPath ?? "", "previews", "logo.png")).Ticks.ToString(); } catch { }
        return $"/previews/logo.png?v={ver}";
    }

    // Logo del comercio: primero el archivo subido, después la ruta de la BD.
    public (byte[] bytes, string mime, string huella)? LogoDeEmpresa(string empresa, string connectionString)
    {
        if (string.IsNullOrWhiteSpace(empresa)) return null;

        // 1) Archivo subido en la carpeta de logos.
        try
        {
            // The uploaded file wins over the database, and it is used only if its leading bytes
            // match a known image type.
            var ruta = RutaLogoSubido(empresa);
            if (System.IO.File.Exists(ruta))
            {
                var bytes = System.IO.File.ReadAllBytes(ruta);
                var mime = MimeDe(bytes);
                if (mime != null)
                    return (bytes, mime, "subido");
            }
        }
        catch (Exception ex) { _logger.LogWarning(ex, "Logo de empresa (carpeta) {Empresa}", empresa); }

        // 2) BD de la empresa: ruta del logo registrado.
        if (!string.IsNullOrWhiteSpace(connectionString))
        {
            try
            {
                using var cn = new SqlConnection(connectionString);
                // Reads the path of the active client logo, with a five-second command timeout.
                var archivo = cn.ExecuteScalar<string>(
                    "SELECT TOP 1 Archivo FROM LogoSeleccionado WHERE NombreTipo='cliente_logo' AND Activo=1",
                    commandTimeout: 5);
                // A file from the database path is used only if it exists and is at most 10240
                // bytes; larger or missing files fall through to null.
                if (!string.IsNullOrWhiteSpace(archivo) && System.IO.File.Exists(archivo)
                    && new System.IO.FileInfo(archivo).Length <= 10240)
                {
                    var bytes = System.IO.File.ReadAllBytes(archivo);
                    var mime = MimeDe(bytes);
                    if (mime != null) return (bytes, mime, "bd");
                }
            }
            catch (Exception ex) { _logger.LogWarning(ex, "Logo de empresa (BD) {Empresa}", empresa); }
        }

        return null;
    }

    /// <summary>
    /// Detects the format from the file signature (PNG, JPEG, GIF, or a RIFF container tagged WEBP)
    /// and returns null for anything else.
    /// </summary>
    public static string? MimeDe(byte[] b)
    {
        if (b == null || b.Length < 8) return null;
        if (b[0]==0x89 && b[1]==0x50 && b[2]==0x4E && b[3]==0x47) return "image/png";
        if (b[0]==0xFF && b[1]==0xD8 && b[2]==0xFF) return "image/jpeg";
        if (b[0]==0x47 && b[1]==0x49 && b[2]==0x46 && b[3]==0x38) return "image/gif";
        if (b[0]==0x52 && b[1]==0x49 && b[2]==0x46 && b[3]==0x46
            && b[8]==0x57 && b[9]==0x45 && b[10]==0x42 && b[11]==0x50) return "image/webp";
        return null;
    }

    // Pie "Generado por: [logo]" para el reporte PDF, antes de </body>.
    public string InyectarPieGeneradoPor(string html)
    {
        // Null or empty HTML is returned as is.
        if (string.IsNullOrEmpty(html)) return html;
        // El <img> lleva el logo global del sistema.
        var imgTag = "<img class='logo-footer-img' src='" + EnlaceLogo() + "' alt=''>";
        // The footer goes before the last </body>, found case-insensitively. For example,
        // "<body>x</body>" becomes "<body>x<img ...></body>"; without a body tag it is appended at
        // the end.
        var i = html.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase);
        if (i < 0) return html + imgTag;
        return html[..i] + imgTag + html[i..];
    }

    /// <summary>
    /// Builds a data URI from a file under the web root's previews folder. Formats it can't detect
    /// are labeled SVG by a .svg extension, otherwise PNG. A missing file or a read error gives
    /// null.
    /// </summary>
    private string? LeerArchivoLogo(string archivo)
    {
        try
        {
            var webRoot = _env.WebRootPath ?? "";
            var ruta = Path.Combine(webRoot, "previews", archivo);
            if (!File.Exists(ruta)) return null;
            var bytes = File.ReadAllBytes(ruta);
            var mime = MimeDe(bytes) ?? (Path.GetExtension(archivo).ToLowerInvariant() == ".svg" ? "image/svg+xml" : "image/png");
            return $"data:{mime};base64,{Convert.ToBase64String(bytes)}";
        }
        catch (Exception ex) { _logger.LogWarning(ex, "No se pudo leer logo {Archivo}", archivo); return null; }
    }
}
