/*
 * Serves the authenticated page for the SUA validator. It needs the "Interno" policy, one of the
 * listed modules and the ValidadorSua.Validador permission, and it returns a fixed view.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// ════════════════════════════════════════════════════════════════════════
// Controlador Razor para la página del Validador SUA.
// ════════════════════════════════════════════════════════════════════════
[Authorize(Policy = "Interno")]
[Route("validador-sua")]
[RequiresModule("MOD_SUA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("ValidadorSua.Validador")]
public class ValidadorSuaPageController : Controller
{
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"]  = "Validador SUA";
        // The view is given by its full path, so it is found without a matching
        // Views/ValidadorSuaPage folder.
        return View("~/Modulos/Personal/Views/ValidadorSua/Index.cshtml");
    }
}
