/*
 * Serves the purchasing module's HTML screens under api/EnlaceComercialPro, each as a GET action
 * that only renders a Razor view. A request must pass the class-level authentication requirement,
 * the Interno policy and the action's RequiresPermission filter before the action body runs. Most
 * actions then hand off to Pantalla, which checks the general ComprasFlujo permission and fills
 * the MenuSeleccionado and TituloBase ViewData entries. The purchase-assistant action skips
 * Pantalla and sets those entries itself.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    /// <summary>
    /// Controlador del módulo — Páginas.
    /// Cada pantalla se enruta bajo el prefijo api/EnlaceComercialPro y exige su propio permiso (ComprasFlujo.*).
    /// </summary>
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class ComprasPageController : Controller
    {
        /// <summary>
        /// Root folder for absolute view paths: Pantalla appends the view name and .cshtml, so
        /// "recetarioApp" resolves to ~/Modulos/Compras/Views/recetarioApp.cshtml.
        /// </summary>
        private const string Vistas = "~/Modulos/Compras/Views/";

        /// <summary>Devuelve la pantalla: 403 si el usuario no tiene el permiso de ComprasFlujo; fija menú y título.</summary>
        private IActionResult Pantalla(string vista, string menu, string titulo)
        {
            // Runs after the attribute filters, so a screen needs both its specific ComprasFlujo.*
            // permission and the general ComprasFlujo one. Without the general one the user gets a
            // Forbid result and no ViewData is set.
            if (!PermisoHelper.Tiene(User, PermisoCatalogo.ComprasFlujo)) return Forbid();
            ViewData["MenuSeleccionado"] = menu; ViewData["TituloBase"] = titulo;
            return View(Vistas + vista + ".cshtml");
        }

        /// <summary>
        /// Action routes combine with the class prefix, so this answers GET
        /// api/EnlaceComercialPro/compras-flujo. Every screen passes the same string as both view
        /// name and menu key.
        /// </summary>
        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.Ordenes" })]
        [HttpGet("compras-flujo")]
        public IActionResult VistaComprasFlujo() => Pantalla("vistaComprasFlujo", "vistaComprasFlujo", "Solicitudes de compra");

        /// <summary>
        /// ViewBag writes into the same ViewData dictionary that Pantalla fills, so PuedeAdmin
        /// reaches the view alongside the menu and title.
        /// </summary>
        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.Admin" })]
        [HttpGet("admin-compras")]
        public IActionResult VistaAdminCompras() { ViewBag.PuedeAdmin = PermisoHelper.Tiene(User, PermisoCatalogo.ComprasFlujoAdmin); return Pantalla("vistaApp", "vistaApp", "Administración Compras"); }

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.CxP" })]
        [HttpGet("cuentas-por-pagar")]
        public IActionResult VistaCuentasPorPagar() => Pantalla("cuentasPorPagarApp", "cuentasPorPagarApp", "Cuentas por pagar");

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.Presupuesto" })]
        [HttpGet("presupuesto-compras")]
        public IActionResult VistaPresupuestoCompras() => Pantalla("presupuestoComprasApp", "presupuestoComprasApp", "Presupuesto de Compras");

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.GenerarOC" })]
        [HttpGet("generar-orden-compra")]
        public IActionResult VistaGenerarOrdenCompra() => Pantalla("generarOrdenCompraApp", "generarOrdenCompraApp", "Generar orden de compra");

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.PreciosProveedor" })]
        [HttpGet("precios-proveedor")]
        public IActionResult VistaPreciosProveedor() => Pantalla("preciosProveedorApp", "preciosProveedorApp", "Precios por proveedor");

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.CatalogoPrecios" })]
        [HttpGet("catalogo-precios")]
        public IActionResult VistaCatalogoPrecios() => Pantalla("catalogoPreciosApp", "catalogoPreciosApp", "Catálogo de precios");

        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.Recetario" })]
        [HttpGet("recetario")]
        public IActionResult VistaRecetario() => Pantalla("recetarioApp", "recetarioApp", "Recetario");

        /// <summary>
        /// The purchase assistant after this action builds its own view path and sets
        /// MenuSeleccionado to vistaComprasFlujo, which keeps the purchase-requests menu entry
        /// selected.
        /// </summary>
        [Authorize(Policy = "Interno"), EnlaceComercialPro.Filters.RequiresPermission(new[] { "ComprasFlujo.AprobacionPrecios" })]
        [HttpGet("aprobacion-precios")]
        public IActionResult VistaAprobacionPrecios() => Pantalla("aprobacionPreciosApp", "aprobacionPreciosApp", "Aprobación de precios");

        /// <summary>Asistente de Compra. No lleva permiso de subpantalla propio.</summary>
        [Authorize(Policy = "Interno")]
        [HttpGet("asistente-compra")]
        public IActionResult VistaAsistenteCompra() { ViewData["MenuSeleccionado"] = "vistaComprasFlujo"; ViewData["TituloBase"] = "Asistente de Compra"; return View("~/Modulos/Compras/Views/asistenteCompra.cshtml"); }
    }
}
