using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers
{
    [Authorize(Policy = "Interno")]
    [Route("nomina/importar-fit")]
    [RequiresModule("MOD_NOMINA", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS" })]
    [RequiresPermission("Nomina.ImportarFit")]
    public partial class ImportFitController : Controller
    {
    }
}
