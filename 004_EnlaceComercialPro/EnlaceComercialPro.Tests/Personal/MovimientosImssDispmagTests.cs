using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

/// <summary>The main file of api/movimientos-imss: DISPMAG archive, IDSE, e.firma and SUA settings, SUA cross-check.</summary>
public class MovimientosImssDispmagTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("sin base");
    }

    private static MovimientosImssController Controlador(string rol = "ADMINISTRADOR") =>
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

    private static IFormFile Archivo(string nombre) => new FormFile(new MemoryStream(new byte[] { 1, 2, 3 }), 0, 3, "f", nombre);

    [Fact]
    public async Task Dispmag_solo_acepta_bloques_DIA_SEM_QNA_u_OPERACION_y_sin_base_responde_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").GenerarDispmag("DIA"));
        Assert.IsType<BadRequestObjectResult>(await Controlador().GenerarDispmag("MES"));
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador().GenerarDispmag(" sem ")).StatusCode);
    }

    [Fact]
    public async Task Ensayo_y_presentacion_IDSE_piden_administrar_y_sin_base_responden_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").EnsayoIdse(1));
        Assert.IsType<ForbidResult>(await Controlador("Ventas").PresentarEnIdse(1, true));
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador().TraerAcuse(1)).StatusCode);
    }

    [Fact]
    public async Task Efirma_del_SUA_pide_cer_key_y_contrasena_y_rechaza_el_DSA()
    {
        Assert.IsType<BadRequestObjectResult>(await Controlador().SetFiel(Archivo("a.cer"), null, "x"));
        Assert.IsType<BadRequestObjectResult>(await Controlador().SetFiel(Archivo("a.cer"), Archivo("C:\\firma\\llave.DSA"), "x"));
    }

    [Fact]
    public async Task Ajustes_del_SUA_validan_RP_guia_UMF_y_ruta_del_archivo()
    {
        var c = Controlador();
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("0", "1", "100"));
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("12345678", "4", "100"));
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("12345678", "1", "099"));
        Assert.IsType<BadRequestObjectResult>(await c.SetSua("/sua/datos/"));
        Assert.IsType<BadRequestObjectResult>(await c.SetSua("datos.sua"));
    }

    [Fact]
    public async Task Cruce_SUA_sin_base_responde_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").CruceSua());
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador().CruceSua()).StatusCode);
    }
}
