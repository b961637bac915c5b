/*
 * Checks that only a principal in the CRM manager role may list booking territories. Controlador
 * builds a BookingController whose user carries the given claims. It returns the recorder of that
 * controller's repository, so each test can see which repository calls a request made.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.Booking;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Booking pages — territories are a supervisor's matter.</summary>
public class BookingControllerTests
{
    private static (BookingController Ctl, Grabadora Repo) Controlador(params Claim[] claims)
    {
        var (repo, g) = Grabadora.Crear<IBookingRepository>();
        var ctl = new BookingController(repo, Grabadora.Crear<IBookingDisponibilidadService>().Falso, Grabadora.Crear<IBookingNotificacionesService>().Falso)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, g);
    }

    [Fact]
    public async Task Territorios_SoloParaSupervisores()
    {
        var (agente, gAgente) = Controlador(new Claim(ClaimTypes.Name, "ana"));
        // The same action runs for a user with only a name and for one who also holds
        // CrmRoles.Manager.
        var (gerente, gGerente) = Controlador(new Claim(ClaimTypes.Name, "eva"), new Claim(ClaimTypes.Role, CrmRoles.Manager));

        Assert.IsType<ForbidResult>(await agente.ListarTerritorios());
        Assert.IsType<JsonResult>(await gerente.ListarTerritorios());
        // A refused request must not reach the repository at all.
        Assert.Empty(gAgente.Llamadas);
        Assert.Equal("ListarTerritoriosAsync", gGerente.Llamadas.Single().Metodo);
    }
}
