using System.Security.Cryptography;
using System.Security.Claims;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    /// <summary>Política global de Help Desk. <c>[ModuloActivo(MOD_CRM)]</c> + la política
    /// <c>Crm.HelpDeskRead</c> sobre todo el controlador, de modo que también se gatean las rutas de API.
    /// TypeFilter al <see cref="HelpDeskOwnershipFilter"/> calcula el alcance del usuario (propio/todos/supervisado)
    /// y lo deja en HttpContext.Items para que el service lo consulte.</summary>
    [Authorize(Policy = "Crm.HelpDeskRead")]
    [Route("Crm/HelpDesk")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmHelpDesk.Tickets")]
    [TypeFilter(typeof(HelpDeskOwnershipFilter))]
    public partial class HelpDeskController : Controller
    {
    }
}
