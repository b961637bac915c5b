/*
 * Serves the authenticated suite preview page. It marks Plataforma as the active module in
 * ViewData and sets the module title, icon and page title through ViewBag before rendering the
 * default view.
 */
using EnlaceComercialPro;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>Página autenticada con estructura de SUITE + SDI (maqueta para vistas futuras).</summary>
[Authorize]
public class SuitePreviewController : Controller
{
    [Route("suite/preview")]
    public IActionResult Preview()
    {
        ViewData[ProductModules.ActiveModuleViewDataKey] = ProductModules.Plataforma;
        ViewBag.ModuleTitle = "Vista previa de suite";
        ViewBag.ModuleIcon = "bi-grid-3x3-gap";
        ViewBag.Title = "Vista previa de suite SDI";
        return View();
    }
}
