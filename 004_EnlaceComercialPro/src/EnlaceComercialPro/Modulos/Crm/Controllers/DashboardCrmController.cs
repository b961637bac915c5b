/*
 * Serves the CRM dashboard page and, separately, its JSON data, both behind the Crm.Read policy,
 * the MOD_CRM module check and the CRM.Dashboard permission.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dashboard;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>Dashboard de reportes CRM. Requiere CRM.Dashboard.</summary>
[Authorize(Policy = "Crm.Read")]
[Route("Crm/Dashboard")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Dashboard")]
public class DashboardCrmController : Controller
{
    private readonly IDashboardCrmService _svc;
    private readonly ILogger<DashboardCrmController> _logger;

    public DashboardCrmController(IDashboardCrmService svc, ILogger<DashboardCrmController> logger)
    {
        _svc = svc;
        _logger = logger;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["ActiveModule"] = "CRM";
        ViewBag.CrmModuleActivo = true;   // sidebar CRM
        return View();
    }

    [HttpGet("api/data")]
    public async Task<IActionResult> Data()
    {
        try
        {
            // The signed-in principal and the fixed value 365 are the only inputs to the service,
            // and its result is returned unchanged under data.
            var d2 = await _svc.GetDashboardAsync(this.User.FiltroDuenoCrm(), 365);
            return Json(new { ok = true, data = d2 });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo dashboard CRM");
            // Failures still answer with HTTP 200 and an empty DashboardCrmData under data, so the
            // client must check ok, not the status. The exception detail goes only to the log.
            return Json(new { ok = false, error = "No se pudo obtener el dashboard CRM.", data = new DashboardCrmData() });
        }
    }
}
