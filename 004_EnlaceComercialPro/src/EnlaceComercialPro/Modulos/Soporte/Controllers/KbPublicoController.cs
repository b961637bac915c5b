/*
 * Serves the anonymous help-center routes under kb: a listing page filtered by category and search
 * text, an article page, and a vote endpoint. Every action goes through the injected IKbService.
 * The article and vote actions both look up the slug first and return 404 when nothing is found.
 * Both also pass the client address from CentralApiServicio.ObtenerIpReal to the service.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    [AllowAnonymous]
    [Route("kb")]
    public class KbPublicoController : Controller
    {
        private readonly IKbService _svc;

        public KbPublicoController(IKbService svc) { _svc = svc; }

        [HttpGet("")]
        public async Task<IActionResult> Inicio([FromQuery] string? q, [FromQuery] string? cat)
        {
            ViewData["Title"] = "Empresas Relacionadas · Base de Conocimiento";
            ViewBag.Categorias = await _svc.ListarCategoriasAsync(soloActivas: true);

            KbCategoriaDto? categoria = null;
            if (!string.IsNullOrWhiteSpace(cat))
                categoria = await _svc.GetCategoriaPorSlugAsync(cat);
            // An inactive category is treated as absent, so the listing is not filtered by
            // category at all.
            if (categoria != null && !categoria.Activa) categoria = null;

            // A query over 200 characters is cut to its first 200. A null query stays null for the
            // service and is shown as an empty string.
            if (q?.Length > 200) q = q.Substring(0, 200);

            ViewBag.Articulos = await _svc.ListarArticulosAsync(categoria?.IdCategoria, soloPublicados: true, texto: q);
            ViewBag.Q = q ?? "";
            ViewBag.CategoriaActiva = categoria;

            return View("Inicio");
        }

        [HttpGet("{slug}")]
        public async Task<IActionResult> Articulo(string slug)
        {
            var art = await _svc.GetArticuloPorSlugAsync(slug);
            if (art == null) return NotFound();

            // Registrar vista
            var ip = ObtenerIpCliente(HttpContext);
            var ua = Request.Headers["User-Agent"].ToString();
            await _svc.RegistrarVistaAsync(art.IdArticulo, ip, ua);

            // The view is recorded first, then the stored content is run through
            // KbService.SanitizarHtml before rendering.
            art.Contenido = KbService.SanitizarHtml(art.Contenido);

            ViewData["Title"] = art.Titulo;

            return View("Articulo", art);
        }

        [HttpPost("{slug}/voto")]
        [IgnoreAntiforgeryToken]
        [EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Votar(string slug, [FromQuery] bool positivo)
        {
            // When positivo is missing from the query string it binds to false, so the request
            // counts as a negative vote. The JSON ok field carries whatever VotarAsync returns.
            var art = await _svc.GetArticuloPorSlugAsync(slug);
            if (art == null) return NotFound();

            var ip = ObtenerIpCliente(HttpContext);
            var incremento = await _svc.VotarAsync(art.IdArticulo, positivo, ip);
            return Json(new { ok = incremento });
        }

        private static string? ObtenerIpCliente(HttpContext ctx)
            => CentralApiServicio.ObtenerIpReal(ctx);
    }
}
