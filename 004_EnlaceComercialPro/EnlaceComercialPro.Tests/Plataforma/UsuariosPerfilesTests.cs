/*
 * Checks the profile routes of the module's UsuariosController. Each of the three templates must
 * resolve to exactly one action, on this controller. Saving a profile with a blank name must be
 * refused with a message. That check runs on a controller built by hand, in a scope of the shared
 * host, with a form-posting admin user.
 */
using System.Security.Claims;
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Primitives;
using UsuariosModulo = EnlaceComercialPro.Modulos.Plataforma.Controllers.UsuariosController;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>Profiles (the module's UsuariosController over GestionUsuariosServicio): served once, checked before the database.</summary>
public class UsuariosPerfilesTests
{
    [Theory]
    [InlineData("usuarios/perfiles")]
    [InlineData("usuarios/perfiles/guardar")]
    [InlineData("usuarios/perfiles/eliminar")]
    public void La_ruta_de_perfiles_la_sirve_una_vez_el_controlador_del_modulo(string ruta)
    {
        // The predicate form of Assert.Single fails if no action or more than one action has this
        // template.
        var a = Assert.Single(PortalHost.Instancia.Fabrica.Services.GetRequiredService<IActionDescriptorCollectionProvider>()
            .ActionDescriptors.Items.OfType<ControllerActionDescriptor>(),
            x => string.Equals(x.AttributeRouteInfo?.Template, ruta, StringComparison.OrdinalIgnoreCase));
        Assert.Equal(typeof(UsuariosModulo), a.ControllerTypeInfo.AsType());
    }

    [Fact]
    public async Task Un_perfil_sin_nombre_se_rechaza()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        // Services come from the scope, so the controller and its dependencies are built as they
        // are for a real request.
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        http.User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, "Admin") }, "prueba"));
        http.Request.ContentType = "application/x-www-form-urlencoded";
        // An empty form is attached, so any read of the form gets no fields instead of parsing a
        // request body.
        http.Request.Form = new FormCollection(new Dictionary<string, StringValues>());
        var c = ActivatorUtilities.CreateInstance<UsuariosModulo>(scope.ServiceProvider);
        // The controller needs a full ActionContext; empty route data and an empty descriptor are
        // enough here.
        c.ControllerContext = new ControllerContext(new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(), new ControllerActionDescriptor()));

        // A name of just a space counts as missing.
        var r = Assert.IsType<JsonResult>(await c.GuardarPerfil(" ", "Ventas", "", ""));

        // The refusal comes back as JSON, with the text in its "message" property.
        Assert.Equal("El nombre del perfil es obligatorio.", JsonSerializer.SerializeToElement(r.Value).GetProperty("message").GetString());
    }
}
