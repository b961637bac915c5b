/*
 * Renders the accounting module's back-office pages. Each action sets a breadcrumb and page title
 * in ViewData or ViewBag, then returns a Razor view by its full app-relative path, so views are
 * found outside the default Views folder convention. Every action sits under the class-level route
 * prefix and Authorize attribute, and the attributes on each action add the Interno policy, a
 * RequiresPermission key and sometimes a ModuloActivo check. Two actions do more: the
 * contabilización page passes configuration values to its view, and the compliance page works out
 * which company is shown from claims and an optional service.
 */
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Controller para páginas de la interfaz de usuario del módulo de contabilidad electrónica
/// </summary>
[Authorize]
[Route("api/EnlaceComercialPro")]
public class ContabilidadPageController : Controller
{
    private const string V = "~/Modulos/Contabilidad/Views/";
    /// <summary>
    /// Read only by ContabilidadContabilizacion, which takes its server URL and concept settings
    /// from it for the view.
    /// </summary>
    private readonly IConfiguration _configuration;
    /// <summary>
    /// Used only by VistaCumplimiento, as the source of the company name when no
    /// IContabilidadEmpresaService can be resolved.
    /// </summary>
    private readonly EnlaceComercialPro.Services.ICompanyContext _companyContext;

    public ContabilidadPageController(IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext companyContext)
    {
        _configuration = configuration;
        _companyContext = companyContext;
    }

    /// <summary>
    /// Página principal del módulo de contabilidad electrónica
    /// </summary>
    [Authorize(Policy = "Interno")]
    [HttpGet("contabilidad")]
    [RequiresPermission("Contabilidad.*")]
    public IActionResult ContabilidadInicio()
    {
        // Every page in this controller sets the same "General" breadcrumb value, so a page that
        // belongs to a different section must change it here.
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Contabilidad Electrónica";
        // A path starting with ~/ is used as written, so renaming or moving the .cshtml file
        // breaks this action when it runs, not when it is compiled.
        return View("~/Modulos/Contabilidad/Views/Index.cshtml");
    }

    /// <summary>
    /// Página de pólizas contables
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Polizas")]
    [HttpGet("contabilidad/polizas")]
    public IActionResult ContabilidadPolizas()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Pólizas Contables";
        return View("~/Modulos/Contabilidad/Views/Polizas.cshtml");
    }

    /// <summary>
    /// Página de comparativos
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Comparativo")]
    [HttpGet("contabilidad/comparativo")]
    public IActionResult ContabilidadComparativo()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Comparativo Contable";
        return View("~/Modulos/Contabilidad/Views/Comparativo.cshtml");
    }

    /// <summary>
    /// Página de Balanza de Comprobación
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Balanza")]
    [HttpGet("contabilidad/balanza")]
    public IActionResult ContabilidadBalanza()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Balanza de Comprobación";
        return View("~/Modulos/Contabilidad/Views/Balanza.cshtml");
    }

    /// <summary>
    /// Página de Balance General
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.BalanceGeneral")]
    [HttpGet("contabilidad/balance-general")]
    public IActionResult ContabilidadBalanceGeneral()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Balance General";
        return View("~/Modulos/Contabilidad/Views/BalanceGeneral.cshtml");
    }

    /// <summary>
    /// Página de Estado de Resultados
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.EstadoResultados")]
    [HttpGet("contabilidad/estado-resultados")]
    public IActionResult ContabilidadEstadoResultados()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Estado de Resultados";
        return View("~/Modulos/Contabilidad/Views/EstadoResultados.cshtml");
    }

    /// <summary>
    /// Página de Análisis de Cuadre Contable
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.AnalisisCuadre")]
    [HttpGet("contabilidad/analisis-cuadre")]
    public IActionResult ContabilidadAnalisisCuadre()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Análisis de Cuadre Contable";
        return View("~/Modulos/Contabilidad/Views/AnalisisCuadreContable.cshtml");
    }

    /// <summary>
    /// Página de Auditor Entre Balanzas
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.AuditorBalanza")]
    [HttpGet("contabilidad/auditor-balanza")]
    public IActionResult ContabilidadAuditorBalanza()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Auditor Entre Balanzas";
        return View("~/Modulos/Contabilidad/Views/AuditorBalanza.cshtml");
    }

    /// <summary>
    /// Página de Auxiliar Contable
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Auxiliar")]
    [HttpGet("contabilidad/auxiliar")]
    public IActionResult ContabilidadAuxiliar()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Auxiliar Contable";
        return View("~/Modulos/Contabilidad/Views/Auxiliar.cshtml");
    }

    /// <summary>
    /// Ruta anterior de Descarga SAT: redirige a su nueva ubicación.
    /// </summary>
    [NonAction]
    public IActionResult DescargaSatDireccionVieja() =>
        Redirect("/Contabilidad/DescargaSAT" + (Request.Query.ContainsKey("mensaje") ? "?ok=navidad" : ""));

    /// <summary>
    /// Página de Descarga SAT
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpGet("contabilidad/descarga-sat")]
    public IActionResult ContabilidadDescargaSat()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Descarga SAT";
        return View("~/Modulos/Contabilidad/Views/DescargaSAT.cshtml");
    }

    /// <summary>
    /// Página de Contabilización
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/contabilizacion")]
    public IActionResult ContabilidadContabilizacion()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Contabilización de XML";
        // A missing key, or a null configuration, gives an empty string, so the view always
        // receives a string and never null.
        ViewBag.AuthServerUrl = _configuration?["CONTABILIDAD_AUTH_SERVER_URL"] ?? "";
        // Falls back to "201" when CONTAA_IVA16_CONCEPTO is not set; the view gets the value as a
        // string either way.
        ViewBag.Iva16Concepto = _configuration?["CONTAA_IVA16_CONCEPTO"] ?? "201"; // concepto contable para IVA 16%
        return View("~/Modulos/Contabilidad/Views/Contabilizacion.cshtml");
    }

    /// <summary>
    /// Página de Reporte DIOT
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.Diot")]
    [HttpGet("contabilidad/reporte-diot")]
    public IActionResult ContabilidadReporteDiot()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Reporte DIOT";
        return View("~/Modulos/Contabilidad/Views/ReporteDiot.cshtml");
    }

    /// <summary>
    /// Página de Sincronización Contabilidad (Panel Admin)
    /// </summary>
    [Authorize(Policy = "Interno")]
    [HttpGet("sync-contabilidad")]
    public IActionResult SyncContabilidad()
    {
        ViewData["_Breadcrumb"] = "General";
        ViewBag.Title = "Sincronización Contabilidad";
        return View("~/Modulos/Contabilidad/Views/SyncContabilidad.cshtml");
    }

    // Vista de cumplimiento fiscal
    [Authorize(Policy = "Interno")]
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [RequiresPermission("Cumplimiento")]
    [HttpGet("cumplimiento-fiscal")]
    public async Task<IActionResult> VistaCumplimiento()
    {
        // TipoUsuario is set to "administrador" for every caller, whatever their claims say.
        ViewBag.TipoUsuario = "administrador";
        // A missing EmpresasAsignadas claim becomes an empty string and so takes the else branch
        // below.
        var empresasUsuario = User.Claims.FirstOrDefault(c => c.Type == "EmpresasAsignadas")?.Value ?? "";
        // Only the values "*" or "SISTEMAS" expose the current company from the
        // EnlaceconectComercial claim. Any other value, for example "A,B", leaves EmpresaUsuario
        // empty.
        if (empresasUsuario == "*" || empresasUsuario == "SISTEMAS")
        {
            var empresaActual = User.Claims.FirstOrDefault(c => c.Type == "EnlaceconectComercial")?.Value;
            ViewBag.EmpresaUsuario = empresaActual ?? "";
        }
        else
        {
            ViewBag.EmpresaUsuario = "";
        }
        // Nombre de la empresa que está viendo (del namespace/conexión actual)
        string empresaNombre = null;
        // The service is resolved per request from the service provider rather than injected, so
        // the page still renders when it is not registered; in that case the company context is
        // parsed instead.
        if (HttpContext?.RequestServices?.GetService(typeof(EnlaceComercialPro.Services.Contabilidad.IContabilidadEmpresaService))
            is EnlaceComercialPro.Services.Contabilidad.IContabilidadEmpresaService contabEmpresaSvc)
        {
            // If ActualAsync returns null, empresaNombre stays null and is turned into an empty
            // string below.
            empresaNombre = (await contabEmpresaSvc.ActualAsync())?.Nombre;
        }
        else
        {
            // Takes the text after the last hyphen, trimmed. For example, "srv - Norte" splits
            // into "srv " and " Norte" and gives "Norte". With no hyphen the whole string comes
            // back trimmed, and a null value stays null.
            empresaNombre = _companyContext.ConnectionString?.Split('-').LastOrDefault()?.Trim();
        }
        // A null from either branch becomes "", so the view never sees null here.
        ViewBag.EmpresaNombre = empresaNombre ?? "";
        return View("~/Modulos/Contabilidad/Views/CumplimientoFiscal.cshtml");
    }

    // Vista de XML recibidos
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ComprasXML")]
    [ModuloActivo("MOD_XML_RECIBIDOS")]
    [HttpGet("/Finanzas/SATXMLRecibidos")]
    [NonAction]
    public IActionResult XmlRecibidos()
    {
        // Not served: the Razor Page Pages/Finanzas/SATXMLRecibidos, the fuller copy, serves
        // /Finanzas/SATXMLRecibidos.
        return View("~/Modulos/Contabilidad/Views/XmlRecibidos.cshtml");
    }
}
