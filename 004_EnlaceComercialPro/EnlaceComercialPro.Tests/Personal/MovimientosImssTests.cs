/*
 * Holds the shared fixture for the movimientos-imss tests and checks that validation and
 * permissions run before any database access. SinBase throws from its connection getter, so a 400
 * or 403 result proves the request never asked for a connection. Controlador is internal so that
 * other test files can reuse it.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class MovimientosImssTests
{
    internal sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    /// <summary>
    /// Passes a null second dependency, so only paths that never touch it can run. Sets a single
    /// role claim typed with the application's own ClaimTypes.Role, not the framework's.
    /// </summary>
    internal static MovimientosImssController Controlador(string rol) =>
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

    [Fact]
    public async Task Generar_el_archivo_pide_administrar_y_un_tipo_de_movimiento_valido()
    {
        // The non-admin refusal is an ObjectResult with status 403, not a ForbidResult.
        var sinPermiso = Assert.IsType<ObjectResult>(await Controlador("Ventas").Validar("08"));
        Assert.Equal(403, sinPermiso.StatusCode);
        // ZZ is not an accepted movement type, so the administrator gets 400.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ADMINISTRADOR").Validar("ZZ"));
    }

    [Fact]
    public async Task Los_datos_del_patron_y_la_ruta_del_SUA_se_validan_antes_de_guardar()
    {
        var c = Controlador("ADMINISTRADOR");

        // A 6-character register, then a 2-digit second value, are each refused.
        Assert.IsType<BadRequestObjectResult>(await c.GuardarDatosPatronSua("Y12345", "12345", "1"));
        Assert.IsType<BadRequestObjectResult>(await c.GuardarDatosPatronSua("Y1234567890", "12", "1"));
        // A relative path and a path with a .. segment are both refused before saving.
        Assert.IsType<BadRequestObjectResult>(await c.GuardarRutaSua("SUA/datos"));
        Assert.IsType<BadRequestObjectResult>(await c.GuardarRutaSua("/sua/../etc"));
    }

    [Fact]
    public async Task Vincular_la_efirma_del_patron_pide_cer_key_y_contrasena()
    {
        // Null certificate and key files with an empty password are refused.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ADMINISTRADOR").VincularFieldPatron(null!, null!, ""));
    }
}
