/*
 * Renders the CRM overview view and a JSON endpoint that builds a PanoramaScope from the caller's
 * roles and claims, passes it with the day count to the injected service, and wraps the result in
 * an ok flag.
 */
using System;
using System.Security.Claims;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Panorama;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

[Authorize(Policy = "Crm.Read")]
[Route("Crm/Panorama")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Panorama")]
public class PanoramaCrmController : Controller
{
    private readonly IPanoramaCrmService _svc;
    private readonly ILogger<PanoramaCrmController> _logger;

    public PanoramaCrmController(IPanoramaCrmService svc, ILogger<PanoramaCrmController> logger)
    {
        _svc = svc;
        _logger = logger;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Panorama CRM";
        ViewBag.Modulo = "CRM";
        return View("~/Modulos/Crm/Views/PanoramaCrm/Index.cshtml");
    }

    [HttpGet("api/data")]
    public async Task<IActionResult> Data(int dias = 90)
    {
        try
        {
            // Any of three roles or the Crm.Admin permission claim grants management view, which
            // also implies seeing all after-sales departments.
            var esGerencia = User.IsInRole("Admin") || User.IsInRole("Gerente")
                           || User.IsInRole("Administracion") || User.HasClaim("Permission", "Crm.Admin");
            // Null when the claim is absent; forwarded unchanged as SoloDe.
            var vistaSolo = User.FindFirst("Crm.VistaSolo")?.Value;
            var veTodoPV  = User.HasClaim("Crm.PostVenta.VeTodosLosDeptos", "true") || esGerencia;

            var scope = new PanoramaScope
            {
                EsGerencia = esGerencia,
                SoloDe     = vistaSolo,
                VeTodoPostVenta = veTodoPV,
            };
            // dias is forwarded as given, with no range check here.
            var d = await _svc.GetPanoramaAsync(scope, dias);
            return Json(new { ok = true, data = d });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[PanoramaCrm] data falló");
            // Failures keep the same response shape, with ok false and an empty data object.
            return Json(new { ok = false, error = "data_failed", data = new PanoramaCrmData() });
        }
    }
}
