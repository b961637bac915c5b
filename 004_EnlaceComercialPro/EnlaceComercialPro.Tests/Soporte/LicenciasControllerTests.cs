/*
 * Checks that LicenciasController.Guardar refuses a license missing its serial number or its
 * company before touching storage. The repository and the advanced service both sit on SinBaseCrm,
 * which throws on every call, so a 400 with the expected text shows the checks run first. The two
 * trailing dependencies and Guardar's second argument are null, and these paths must not reach
 * them.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Soporte;
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Soporte;

public class LicenciasControllerTests
{
    private static LicenciasController Controlador() =>
        new(new LicenciasRepository(SinBaseCrm.Crear()),
            new LicenciasAvanzadoService(SinBaseCrm.Crear(), NullLogger<LicenciasAvanzadoService>.Instance), null!, null!)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity([new Claim(ClaimTypes.Name, "ana")], "t")) } },
        };

    [Fact]
    public async Task Una_licencia_sin_numero_de_serie_o_sin_empresa_se_rechaza_antes_de_la_base()
    {
        var sinSerie = await Controlador().Guardar(new LicenciaReq { Producto = "Suite", IdEmpresa = 4 }, null!);
        // The BadRequest payload is matched by its text, so the message wording is part of what
        // this test pins.
        Assert.Contains("número de serie", Assert.IsType<BadRequestObjectResult>(sinSerie).Value!.ToString());

        var sinEmpresa = await Controlador().Guardar(new LicenciaReq { Producto = "Suite", NumeroSerie = "A-1" }, null!);
        Assert.Contains("empresa del CRM", Assert.IsType<BadRequestObjectResult>(sinEmpresa).Value!.ToString());
    }
}
