/*
 * Renders the CRM dashboard page and serves its data as JSON from api/data, which the page fetches
 * separately.
 */
using EnlaceComercialPro.Services.Crm.Dashboard;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Dashboard")]
public class DashboardCrmController : Controller
{
    private readonly IDashboardCrmService _svc;

    public DashboardCrmController(IDashboardCrmService svc)
    {
        _svc = svc;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Dashboard CRM";
        ViewBag.SubMenu = "CrmDashboard";
        return View("~/Views/Crm/Dashboard/Index.cshtml");
    }

    [HttpGet("api/data")]
    public async Task<IActionResult> Data()
    {
        try
        {
            var d = await _svc.GetDashboardAsync();
            return Json(new { ok = true, data = d });
        }
        catch (Exception ex)
        {
            // A failure still returns the same JSON shape, with ok false, the exception message
            // and a default-constructed DashboardCrmData.
            return Json(new { ok = false, error = ex.Message, data = new DashboardCrmData() });
        }
    }
}
