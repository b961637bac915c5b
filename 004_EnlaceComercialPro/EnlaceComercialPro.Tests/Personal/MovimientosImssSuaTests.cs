using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

/// <summary>The SUA package, the SUA cross-check and the movements tray of api/movimientos-imss (.2, .3, .5).</summary>
public class MovimientosImssSuaTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("sin base");
    }

    private static MovimientosImssController Controlador(string rol) =>
        new(new SinBase(), null!, NullLogger<MovimientosImssController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext
                {
                    User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(EnlaceComercialPro.Services.ClaimTypes.Role, rol) }, "test"))
                }
            }
        };

    private static int? Estado(IActionResult r) => Assert.IsAssignableFrom<ObjectResult>(r).StatusCode;

    [Fact]
    public async Task Paquete_SUA_generar_y_enviar_piden_administrar_y_sin_base_responden_500()
    {
        Assert.Equal(403, Estado(await Controlador("Ventas").Generar2()));
        Assert.Equal(403, Estado(await Controlador("Ventas").EnviarSua()));
        Assert.Equal(500, Estado(await Controlador("ADMINISTRADOR").Generar2()));
    }

    [Fact]
    public async Task Cruce_SUA_pide_administrar_y_el_conteo_sin_base_responde_500()
    {
        Assert.Equal(403, Estado(await Controlador("Ventas").BorradorCruceSua()));
        Assert.Equal(403, Estado(await Controlador("Ventas").DescargarDetalleCruceSua(1)));
        Assert.Equal(500, Estado(await Controlador("ADMINISTRADOR").ValidarSua()));
    }

    [Fact]
    public async Task Bandeja_lista_sin_base_500_y_acciones_piden_administrar()
    {
        Assert.Equal(500, Estado(await Controlador("Ventas").Tabla(null)));
        Assert.Equal(403, Estado(await Controlador("Ventas").Accion(1)));
        Assert.Equal(403, Estado(await Controlador("Ventas").Desvincular(1)));
        Assert.Equal(403, Estado(await Controlador("Ventas").VistaPreviaSua(1)));
    }
}
