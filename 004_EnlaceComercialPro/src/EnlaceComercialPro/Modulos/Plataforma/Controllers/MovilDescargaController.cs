/*
 * Serves the published app installer page anonymously. The metadata is loaded from configuration
 * on every request, and the resolved file is returned as UTF-8 HTML.
 */
using EnlaceComercialPro.Services.Movil;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

// Sin [ApiController] (filtros de modelo → 400): esto sirve una página HTML.
public class MovilDescargaController : Controller
{
    private readonly IConfiguration _cfg;
    public MovilDescargaController(IConfiguration cfg) { _cfg = cfg; }

    [HttpGet("/movil/apk/{**ticket}")]
    [AllowAnonymous]
    [EnableRateLimiting("HeavyOpPolicy")]
    public IActionResult Descargar(string ticket)
    {
        // Any ticket not beginning with descargas/ gets 404.
        if (!ticket.StartsWith("descargas/")) return NotFound("Archivo no disponible.");
        // apk.meta.json se re-lee en cada solicitud.
        var meta = MovilDist.Leer(_cfg);
        var ruta = meta == null ? null : MovilDist.RutaApk(_cfg, meta);
        if (ruta == null) return NotFound("No hay evidencia publicada.");
        // ruta is non-null only when meta was found, which justifies the null-forgiving operator.
        // VersionName goes into the suggested download file name.
        return PhysicalFile(ruta, "text/html; charset=utf-8", $"eReact Forms {meta!.VersionName} - abrir en Chrome.html");
    }
}
