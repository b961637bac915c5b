/*
 * Serves the private payroll area: a page listing the companies the user may open together with
 * the active company's dashboard, a JSON feed of headline figures, and a POST that switches the
 * active company. The repository is queried only when the company context reports a resolved
 * company. Switching checks the catalog and the user's claims before the selection flow stores the
 * choice.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

/// <summary>Módulo de Nómina (portal privado).</summary>
[Authorize(Policy = "Interno")]
[Route("nomina")]
[RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("Nomina.*")]
public partial class NominaController : Controller
{
    private readonly INominaEmpresaCatalog _catalog;
    private readonly INominaCompanyContext _tenant;
    private readonly NominaRepository _repo;

    public NominaController(INominaEmpresaCatalog catalog, INominaCompanyContext tenant, NominaRepository repo)
    {
        _catalog = catalog;
        _tenant = tenant;
        _repo = repo;
    }

    [HttpGet("")]
    public async Task<IActionResult> Index()
    {
        ViewData["Title"] = "Nómina";
        try
        {
            // The catalog is narrowed by the user's claims. If loading fails, the page still
            // renders with an empty list and an error message.
            var empresas = NominaAcceso.Filtrar(User, await _catalog.ListAsync());
            ViewBag.NominaEmpresas = empresas;
        }
        catch (Exception)
        {
            ViewBag.NominaError = "No se pudo cargar el catálogo de empresas.";
            ViewBag.NominaEmpresas = new List<NominaEmpresa>();
        }

        ViewBag.NominaDb = _tenant.Resolved ? _tenant.Db : null;

        // If the dashboard query fails, NominaDashboard stays null and the view renders without
        // figures.
        if (_tenant.Resolved)
        {
            try
            {
                var dashboard = await _repo.GetDashboardAsync();
                ViewBag.NominaDashboard = dashboard;
            }
            catch (Exception)
            {
                ViewBag.NominaDashboard = null;
            }
        }

        return View("~/Modulos/Nomina/Views/Nomina/Index.cshtml");
    }

    /// <summary>
    /// KPIs de Nómina para la tarjeta de RH del portal principal (Inicio). Solo lectura —
    /// empleados activos, total, bajas, masa salarial mensual, SBC promedio y último período
    /// calculado. Devuelve 200 con empresa=false si no hay empresa de Nómina elegida.
    /// </summary>
    [HttpGet("kpis")]
    public async Task<IActionResult> Kpis()
    {
        // Respuesta privada por usuario: el tenant depende de la petición.
        Response.Headers.CacheControl = "private, no-store";

        if (!_tenant.Resolved)
            return Ok(new
            {
                empresa = false
            });

        try
        {
            var dashboard = await _repo.GetDashboardAsync();
            // UltimoCalculado may be null when no period has been computed. In that case it is
            // sent as ultimo: null.
            var ultimo = dashboard.UltimoCalculado;
            return Ok(new
            {
                empresa = true,
                activos = dashboard.Kpis.Activos,
                total = dashboard.Kpis.Total,
                bajas = dashboard.Kpis.Bajas,
                masaSalarialMensual = dashboard.Kpis.MasaSalarialMensual,
                sbcPromedio = dashboard.Kpis.SbcPromedio,
                ultimo = ultimo is null ? null : new
                {
                    etiqueta = ultimo.Etiqueta,
                    inicio = ultimo.Inicio,
                    fin = ultimo.Fin,
                    neto = ultimo.Neto,
                    afectado = ultimo.Afectado
                }
            });
        }
        catch (Exception)
        {
            // Any failure while reading the dashboard returns a 500 with a generic message.
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                mensaje = "No se pudieron calcular los KPIs de Nómina."
            });
        }
    }

    /// <summary>Selector global de base.</summary>
    [HttpPost("seleccionar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Seleccionar(string db)
    {
        // Requests carrying X-Requested-With: XMLHttpRequest get JSON replies. All other requests
        // get a redirect with a TempData message.
        var isAjax = string.Equals(Request.Headers["X-Requested-With"], "XMLHttpRequest",
            StringComparison.OrdinalIgnoreCase);
        // Only the presence of a returnUrl key matters, not its value: with the key the redirect
        // goes to "/", without it to "/nomina".
        var returnUrl = Request.Query.ContainsKey("returnUrl")
            ? "/"
            : "/nomina";

        // An unknown name forces one catalog reload, so a company added since the last load can
        // still pass the second check.
        if (!_catalog.IsValid(db))
            await _catalog.ListAsync(refresh: true);

        if (!_catalog.IsValid(db) || !NominaAcceso.Permitido(User, db))
        {
            if (isAjax)
                return BadRequest(new { ok = false, error = "Empresa no válida." });
            TempData["NominaError"] = "Empresa no válida.";
            return Redirect(returnUrl);
        }

        // This line is reached only when the name is in the catalog and allowed by the user's
        // claims.
        NominaCompanySelectionFlow.SetSelectedDb(HttpContext, db);

        if (isAjax)
            return Json(new { ok = true, db });

        TempData["NominaOk"] = "Empresa cambiada.";
        return Redirect(returnUrl);
    }
}
