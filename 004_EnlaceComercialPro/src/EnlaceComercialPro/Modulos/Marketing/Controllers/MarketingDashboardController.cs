/*
 * Serves the marketing dashboard view and a JSON endpoint that returns the funnel from
 * IMarketingDashboardService for the last dias days.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Marketing.Controllers;

[Route("Crm/Marketing")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmConfiguracion.Marketing")]
[Authorize(Policy = "Crm.ConfiguracionRead")]
public class MarketingDashboardController : Controller
{
    private readonly IMarketingDashboardService _svc;
    public MarketingDashboardController(IMarketingDashboardService svc) { _svc = svc; }

    [HttpGet("")]
    public IActionResult Index() => View("~/Modulos/Marketing/Views/Marketing/Index.cshtml");

    [HttpGet("api/embudo")]
    public async Task<IActionResult> Embudo(int dias = 90)
    { var e = await _svc.EmbudoAsync(dias, (HttpContext.RequestServices.GetService(typeof(EnlaceComercialPro.Services.ICompanyContext)) as EnlaceComercialPro.Services.ICompanyContext)?.EmpresaActual); return Json(new { ok = true, embudo = e }); }
}
