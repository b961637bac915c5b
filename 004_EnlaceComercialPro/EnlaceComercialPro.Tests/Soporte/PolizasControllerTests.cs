/*
 * Tests the checks in PolizasController.Guardar that run before any dependency is used; all six
 * dependencies are null here. Nueva builds a HORAS policy for company 7 covering 2026, and each
 * test changes one field.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Soporte;

public class PolizasControllerTests
{
    private static PolizasController Controlador(string rol) =>
        new(null!, null!, null!, null!, null!, null!)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity([new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, rol)], "t")) } },
        };

    private static PolizaReq Nueva(decimal? tarifa) => new()
    {
        IdEmpresa = 7, TipoPoliza = "HORAS", FechaInicio = new DateTime(2026, 1, 1), FechaVencimiento = new DateTime(2026, 12, 31), TarifaMensual = tarifa, Estatus = "",
    };

    [Fact]
    public async Task Una_poliza_que_vence_antes_de_empezar_se_rechaza_antes_de_la_base()
    {
        var req = Nueva(null);
        // Start and expiry on the same day are refused, because the start must be strictly earlier
        // than the expiry.
        req.FechaVencimiento = req.FechaInicio;
        var r = await Controlador("Administrador").Guardar(req);
        Assert.Contains("estrictamente anterior", Assert.IsType<BadRequestObjectResult>(r).Value!.ToString());
    }

    [Fact]
    public async Task Solo_gerencia_registra_la_tarifa_mensual_de_una_poliza_nueva()
    {
        var r = await Controlador("Administrador").Guardar(Nueva(1500m));
        // The Administrador role cannot set TarifaMensual on a new policy, so the answer is 403
        // instead of a save.
        Assert.Equal(403, Assert.IsType<ObjectResult>(r).StatusCode);
    }
}
