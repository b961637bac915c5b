/*
 * Checks through routing metadata alone, without touching the database, that the reset-2fa and
 * delete routes are each served by exactly one action of the module's UsuariosController. Each
 * action must carry the antiforgery check, and the controller must allow only the three
 * administrator roles.
 */
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The reset-2fa and delete jobs of the module's users controller: both need the database, so only their
/// place in the program's routing is checked here.</summary>
public class UsuariosAccionesTests
{
    [Theory]
    [InlineData("usuarios/reset-2fa", nameof(UsuariosController.Restablecer2FA))]
    [InlineData("usuarios/eliminar", nameof(UsuariosController.Eliminar))]
    public void La_accion_la_sirve_una_vez_el_controlador_de_usuarios_solo_para_administradores_y_con_token(string ruta, string accion)
    {
        // Collects every controller action whose attribute route template matches, ignoring case,
        // across the whole program.
        var acciones = PortalHost.Instancia.Fabrica.Services.GetRequiredService<IActionDescriptorCollectionProvider>()
            .ActionDescriptors.Items.OfType<ControllerActionDescriptor>()
            .Where(a => string.Equals(a.AttributeRouteInfo?.Template, ruta, StringComparison.OrdinalIgnoreCase)).ToList();

        // Exactly one match, so no other controller serves the same route.
        var a = Assert.Single(acciones);
        Assert.Equal(typeof(UsuariosController), a.ControllerTypeInfo.AsType());
        Assert.Equal(accion, a.MethodInfo.Name);
        // The antiforgery attribute must sit on the action method itself.
        Assert.Contains(a.MethodInfo.GetCustomAttributes(true), x => x is ValidateAntiForgeryTokenAttribute);
        // The controller has one Authorize attribute, and its role list must read exactly
        // "Admin,SuperAdmin,Administrador".
        Assert.Equal("Admin,SuperAdmin,Administrador", a.ControllerTypeInfo.GetCustomAttributes(typeof(AuthorizeAttribute), true).Cast<AuthorizeAttribute>().Single().Roles);
    }
}
