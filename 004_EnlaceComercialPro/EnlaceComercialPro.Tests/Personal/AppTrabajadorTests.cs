/*
 * Tests the worker-app access controls: the batch endpoint's permission check and size cap, and
 * the activation rules in AppTrabajadorService. Controllers get null dependencies and a connection
 * accessor whose GetConexionIBC throws. Every case must therefore be decided from the request and
 * the user's claims alone.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class AppTrabajadorTests
{
    private sealed class ConEmpresa : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    /// <summary>
    /// Builds a controller whose user holds only the given role claim.
    /// </summary>
    private static ExpedientesAppTrabajadorController Controlador(string rol) =>
        new(new ConEmpresa(), null!, NullLogger<ExpedientesAppTrabajadorController>.Instance, null!)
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
    public async Task El_lote_pide_administrar_y_no_pasa_del_tope()
    {
        // One id over MaxLote, so an authorized caller hits the size cap.
        var req = new ExpedientesAppTrabajadorController.LoteReq { Ids = Enumerable.Range(1, AppTrabajadorService.MaxLote + 1).ToList() };

        // Permission is checked before size: the same oversized batch gives 403 for Ventas but 400
        // for Administrador.
        var sinPermiso = Assert.IsType<ObjectResult>(await Controlador("Ventas").Lote(req));
        Assert.Equal(403, sinPermiso.StatusCode);
        Assert.IsType<BadRequestObjectResult>(await Controlador("Administrador").Lote(req));
    }

    [Fact]
    public async Task Quien_tiene_el_permiso_de_la_app_puede_administrar_el_acceso()
    {
        var c = Controlador("Ventas");
        // Replaces the user so the Ventas role carries the Empleados.AppTrabajador permission; a
        // 400 instead of 403 shows the permission alone grants access.
        c.HttpContext.User = new ClaimsPrincipal(new ClaimsIdentity(new[]
        {
            new Claim(EnlaceComercialPro.Services.ClaimTypes.Role, "Ventas"),
            new Claim(EnlaceComercialPro.Services.ClaimTypes.Permissions, "Empleados.AppTrabajador"),
        }, "test"));

        var req = new ExpedientesAppTrabajadorController.LoteReq { Ids = Enumerable.Range(1, AppTrabajadorService.MaxLote + 1).ToList() };
        Assert.IsType<BadRequestObjectResult>(await c.Lote(req));
    }

    [Fact]
    public async Task No_se_activa_a_quien_esta_de_baja_o_no_tiene_telefono()
    {
        // The connection is null, so both rejections must happen before any database use. A BAJA
        // status fails even with a valid phone, and an active record fails when its phone text has
        // no digits.
        var baja = await AppTrabajadorService.ActivarAsync(null!, new AppTrabajadorDatos.Exp { Estatus = "BAJA", Telefono = "5512345678" }, "EMP01", "rh");
        var sinTel = await AppTrabajadorService.ActivarAsync(null!, new AppTrabajadorDatos.Exp { Estatus = "ACTIVO", Telefono = "sin número" }, "EMP01", "rh");

        Assert.False(baja.Ok);
        Assert.Equal("El expediente está dado de baja.", baja.Mensaje);
        Assert.Equal("El trabajador no tiene teléfono de WhatsApp.", sinTel.Mensaje);
    }
}
