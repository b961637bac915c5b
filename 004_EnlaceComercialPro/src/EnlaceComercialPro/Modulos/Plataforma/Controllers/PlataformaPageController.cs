/*
 * Serves the internal admin pages as Razor views, plus a redirect from the site root, a
 * premium-gate notice and one JSON endpoint that reports SDK status for the current tenant. Each
 * page action only sets layout or tab hints in ViewData or ViewBag and then picks a view. Most
 * pages stack the Interno policy with a role or permission filter, and all of these must pass. The
 * status endpoint is the only action that uses the injected EstadoSdkServicio, which it awaits for
 * the tenant found in the request items.
 */
using System;
using EnlaceSuite.Shared;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.Options;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class PlataformaPageController : Controller
    {
        private const string V = "~/Modulos/Plataforma/Views/";
        private readonly EstadoSdkServicio                _estadoSdk;
        public PlataformaPageController(EstadoSdkServicio estadoSdk)
        {
            _estadoSdk = estadoSdk;
        }
        /// <summary>
        /// A template that starts with a slash ignores the controller's route prefix, so this
        /// action answers the site root itself. Both branches send the browser to the Inicio page
        /// under the prefix.
        /// </summary>
        [HttpGet("/")]
        [NonAction]
        public IActionResult RedireccionRaiz()
            => User.Identity?.IsAuthenticated == true
               ? Redirect("~/api/EnlaceComercialPro/Inicio")
               : Redirect("/api/EnlaceComercialPro/Inicio");

        // ------- vista amigable del Premium-gate -------
        [HttpGet("premium-required")]
        public IActionResult PremiumRequired([FromQuery] string m)
        {
            // With no m query value the view gets MOD_PREMIUM, so a bare premium-required request
            // still has a module name to show.
            ViewBag.Modulo = m ?? "MOD_PREMIUM";
            return View("PremiumRequired");
        }

        /// <summary>
        /// Stacked Authorize attributes are all required: the caller must satisfy the Interno
        /// policy and also hold at least one of the three listed roles.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("ajustes")]
        public IActionResult VistaConfiguracion()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            // Renders the same view as ConfiguracionComercial below, but does not set ActivePage.
            return View("ConfiguracionComercial");
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("configuracion-comercial")]
        public IActionResult ConfiguracionComercial()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            ViewData["ActivePage"] = "Configuración comercial";
            return View();
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("integraciones")]
        public IActionResult Integraciones()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            ViewBag.Active = "Integraciones";
            return View();
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("admin-bridgepool")]
        public IActionResult AdminBridgePool()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            ViewBag.Tab = "BridgePool";
            // Shares the Integraciones view; only the Tab value set here sets it apart from the
            // Integraciones and admin-parametros actions.
            return View("Integraciones");
        }

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Respaldos")]
        [ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("respaldos")]
        public IActionResult Respaldos()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            return View();
        }

        [Authorize(Policy = "Interno")]
        [RequiresPermission("GestorModulos")]
        [HttpGet("admin-modulos")]
        public IActionResult GestorModulos()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            return View();
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("admin-sdkbridge")]
        public IActionResult SdkBridge()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            return View();
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("salud")]
        public IActionResult VistaSalud()
        {
            ViewData["Active"] = "Estado SDK";
            return View("salud");
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("admin-parametros")]
        public IActionResult VistaAdminParametros()
        {
            ViewData["Layout"] = "_LayoutAdmin";
            ViewBag.Tab = "Configuracion";
            return View("Integraciones");
        }

        /// <summary>
        /// Only the class-level Authorize guards this action, so any signed-in user can read it,
        /// unlike the Interno pages.
        /// </summary>
        [HttpGet("status-sdk")]
        public async Task<IActionResult> GetStatusSdk()
        {
            // Fallback a la Plataforma si, por alguna razón, no está en HttpContext.Items.
            string tenant = HttpContext.Items.TryGetValue("TenantId", out var t) && t is string s
                           ? s
                           : TenantDefaults.Plataforma;
            // A TenantId item that is not a string falls back to the platform tenant just as a
            // missing one does; the result is returned unchanged with status 200.
            var estado = await _estadoSdk.EstadoAsync(tenant);
            return Ok(estado);
        }
    }
}
