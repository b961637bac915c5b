/*
 * Serves the server security admin page as a view, only to callers who hold one of the admin roles
 * and also satisfy the Interno policy.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[Authorize(Policy = "Interno")]
public class SeguridadServidorController : Controller
{
    /// GET /api/EnlaceComercialPro/seguridad-servidor
    [HttpGet("/api/EnlaceComercialPro/seguridad-servidor")]
    public IActionResult Index() => View();
}
