using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

[ApiController]
[Route("api/compras-flujo")]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_PROVEEDORES", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("ComprasFlujo.*")]
public partial class ComprasFlujoController : ControllerBase
{
}
