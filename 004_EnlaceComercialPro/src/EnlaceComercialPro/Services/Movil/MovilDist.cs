/*
 * Authenticates bearer tokens on mobile API paths and reads the mobile app's update manifest.
 * UseMovilToken runs the MovilTokenService.Scheme handler for /api/movil requests that carry a
 * Bearer header, and replaces the request user with the result. Leer loads version.json from the
 * folder Carpeta picks, checks it, and calls RutaApk to find the package and fill in its size; any
 * failure gives null.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Primitives;

namespace EnlaceComercialPro.Services.Movil;

/// <summary>Middleware que resuelve el Bearer → HttpContext.User.</summary>
public static class MovilTokenMiddleware
{
    public static IApplicationBuilder UseMovilToken(this IApplicationBuilder app) =>
        app.Use(async (ctx, next) =>
        {
            // Solo /api/movil/**.
            if (ctx.Request.Path.StartsWithSegments("/api/movil") &&
                ctx.Request.Headers.Authorization.ToString().StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                var auth = await ctx.AuthenticateAsync(MovilAuthDefaults.Scheme);
                // A failed authentication yields an identity with no authentication type, so the
                // caller counts as unauthenticated rather than keeping whatever principal was set
                // before.
                ctx.User = auth.Succeeded && auth.Principal != null ? auth.Principal : new System.Security.Claims.ClaimsPrincipal(new System.Security.Claims.ClaimsIdentity());
            }
            await next();
        });
}

public sealed class MovilApkMeta
{
    public int    VersionCode { get; set; }
    public string VersionName { get; set; } = "";
    public string File        { get; set; } = "";
    public string Sha256      { get; set; } = "";
    public string? Notas      { get; set; }
    public bool   Obligatoria { get; set; }
    public long   Tamano      { get; set; }

    public static MovilApkMeta? Leer(IConfiguration cfg) => MovilDist.Leer(cfg);
    public static string? RutaApk(IConfiguration cfg, MovilApkMeta m) => MovilDist.RutaApk(cfg, m);
    /// <summary>Public address of the portal (AppSettings:BaseUrl), else the address the request came to.</summary>
    public static string UrlBase(HttpRequest req, IConfiguration cfg)
        => string.IsNullOrWhiteSpace(cfg["AppSettings:BaseUrl"]) ? $"{req.Scheme}://{req.Host}{req.PathBase}" : cfg["AppSettings:BaseUrl"]!;
}

/// <summary>Auto-actualización: lee version.json de la carpeta de distribución móvil.</summary>
public static class MovilDist
{
    public static string Carpeta(IConfiguration cfg)
    {
        var p = cfg["Plataforma:DistMovil"];
        // An empty or whitespace setting falls back to wwwroot/dist/movil under the application's
        // base directory.
        return string.IsNullOrWhiteSpace(p)
            ? Path.Combine(System.AppContext.BaseDirectory, "wwwroot", "dist", "movil")
            : p;
    }
    public static MovilApkMeta? Leer(IConfiguration cfg)
    {
        // Any read, parse or file-info exception makes the method return null instead of throwing.
        try
        {
            var json = Path.Combine(Carpeta(cfg), "version.json");
            if (!File.Exists(json)) return null;
            var m = JsonSerializer.Deserialize<MovilApkMeta>(File.ReadAllText(json),
                new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
            if (m == null || m.VersionCode <= 0) return null;
            var apk = RutaApk(cfg, m);
            if (apk == null) return null;
            // The size comes from the file on disk and overwrites any Tamano value in the JSON.
            m.Tamano = new FileInfo(apk).Length;
            return m;
        }
        catch { return null; }
    }

    /// <summary>Ruta absoluta del APK con guarda path-traversal: el nombre del archivo
    /// proviene de un JSON editable en disco, nunca se concatena tal cual.</summary>
    public static string? RutaApk(IConfiguration cfg, MovilApkMeta m)
    {
        var nombre = Path.GetFileName(m.File ?? "");
        // Comparing the stripped name with the original rejects any value that has a directory
        // part: "../x.apk" becomes "x.apk", differs from the original, and returns null.
        if (string.IsNullOrWhiteSpace(nombre) || !nombre.EndsWith(".apk", StringComparison.OrdinalIgnoreCase) || nombre != m.File)
            return null;
        var apkFull = Path.Combine(Carpeta(cfg), nombre);
        return File.Exists(apkFull) ? apkFull : null;
    }
}
