using Microsoft.AspNetCore.Mvc; using System.IO;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Controllers;

// Redirige la raíz a la página de inicio pública.
[AllowAnonymous]
public class PaginasController : Controller
{
    [Route("/")]
    [Route("/index.html")]
    [AllowAnonymous]
    public IActionResult Index()
    {
        return Redirect("/api/EnlaceComercialPro/inicio");
    }
}
