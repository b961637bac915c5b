/*
 * Tests three things: the guard on the Britevex sync controller's settings, the choices offered
 * for each decision subtype, and that module registration adds the background service. Controlador
 * passes a null first dependency and sets the role under the literal claim type
 * EnlaceComercial.Rol.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class SincBritevexTests
{
    private static SincBritevexController Controlador(string rol) => new(null!, NullLogger<SincBritevexController>.Instance)
    {
        ControllerContext = new ControllerContext
        {
            HttpContext = new DefaultHttpContext
            {
                User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("EnlaceComercial.Rol", rol) }, "test"))
            }
        }
    };

    [Fact]
    public async Task Config_solo_la_guarda_quien_administra_y_con_un_intervalo_valido()
    {
        var d = new SincBritevexController.ConfigDto { IntervaloMin = 7 };

        // Ventas is refused with an ObjectResult carrying 403, not a ForbidResult.
        var sinPermiso = Assert.IsType<ObjectResult>(await Controlador("Ventas").Config(d));
        Assert.Equal(403, sinPermiso.StatusCode);
        // The Nomina role passes the permission check, so the 400 comes from the interval of 7.
        Assert.IsType<BadRequestObjectResult>(await Controlador(RolesLocales.Nomina).Config(d));
    }

    [Fact]
    public void Cada_decision_ofrece_solo_las_opciones_de_su_subtipo()
    {
        Assert.Equal(new[] { "reingreso", "ignorar" }, SincBritevexMotor.Opciones("curp_duplicada"));
        Assert.Contains("cambiar en expediente", SincBritevexMotor.Opciones("identidad"));
        // An unknown subtype gets no options instead of an error.
        Assert.Empty(SincBritevexMotor.Opciones("otro"));
    }

    [Fact]
    public void AddPersonalModule_registra_la_revision_periodica()
    {
        // Only the service descriptors are inspected; nothing is built or started.
        var services = new ServiceCollection().AddPersonalModule();

        Assert.Contains(services, s => s.ServiceType == typeof(IHostedService) && s.ImplementationType == typeof(SincBritevexService));
    }
}
