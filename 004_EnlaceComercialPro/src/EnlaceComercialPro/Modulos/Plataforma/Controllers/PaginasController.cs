/*
 * Sends requests for the site root or /index.html to the announcements view, open to everyone
 * whether signed in or not.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [AllowAnonymous]
    public class PaginasController : Controller
    {
        [Route("/")]
        [Route("/index.html")]
        [AllowAnonymous]
        public IActionResult Index()
        {
                // Redirigir a la página de anuncios
                return Redirect("/Logistica/Anuncio/Visualizar");
            }
        }
        }
