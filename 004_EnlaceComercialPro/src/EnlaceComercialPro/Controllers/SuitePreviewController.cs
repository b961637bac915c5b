using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// Preview visual del Suite Theme ECP (página de prueba interna).
/// Solo para validación humana visual. NO consume backend, NO inventa módulos.
/// </summary>
[Authorize]
public class SuitePreviewController : Controller
{
    [Route("suite/preview")]
    public IActionResult Preview()
    {
        ViewData["Title"] = "Preview Suite Shell — ECP";
        // Marca visual solo para esta vista.
        ViewBag.SuiteApp       = "ECP";
        ViewBag.SuiteSeccion   = "FacturasSDK";
        ViewBag.SuiteContexto  = "Vista de validación visual (ECP)";
        return View();
    }
}
