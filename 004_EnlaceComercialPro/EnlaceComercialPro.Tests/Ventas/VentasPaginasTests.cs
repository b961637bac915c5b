/*
 * Checks which view VentasPageController picks for each role and which actions forbid a role. The
 * controller is built over null, so the asserted answers have to come from the user's claims
 * before that dependency is touched.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Ventas;

public class VentasPaginasTests
{
    /// <summary>
    /// Adds the role as a standard role claim after any extra claims, such as ClienteId.
    /// </summary>
    private static VentasPageController Controlador(string rol, params Claim[] extra) => new(null!)
    {
        ControllerContext = new ControllerContext
        {
            HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(extra.Append(new Claim(ClaimTypes.Role, rol)), "t")) }
        }
    };

    [Fact]
    public void ElClienteCapturaSuPedidoYElPersonalVeElPortal()
    {
        var cliente = Assert.IsType<ViewResult>(Controlador("Cliente").VistaPedidos());
        var seguimiento = Assert.IsType<ViewResult>(Controlador("Cliente").VistaPedidos(seguimiento: true));
        var interno = Assert.IsType<ViewResult>(Controlador("Ventas").VistaPedidos());

        Assert.Equal("~/Modulos/Ventas/Views/VentasPage/_PedidoCliente.cshtml", cliente.ViewName);
        Assert.Equal("~/Modulos/Pedidos/Views/VentasPage/PortalPedidos.cshtml", seguimiento.ViewName);
        // The tracking flag is stored as a bool, while the staff flag below is the string "true".
        Assert.Equal(true, seguimiento.ViewData["EsModoSeguimiento"]);
        Assert.Equal("true", interno.ViewData["EsInterno"]);
    }

    [Fact]
    public void ElAsistenteEsSoloDeClientesYLlevaSuClave()
    {
        var v = Assert.IsType<ViewResult>(Controlador("Cliente", new Claim("ClienteId", "42")).VistaAsistentePedidoCliente());

        // The ClienteId claim text "42" reaches the view data as the long 42.
        Assert.Equal(42L, v.ViewData["ClienteClaveUsuario"]);
        Assert.IsType<ForbidResult>(Controlador("Ventas").VistaAsistentePedidoCliente());
        Assert.IsType<ForbidResult>(Controlador("Cliente").VistaGenerarPedidoAdmin());
    }

    [Fact]
    public async Task LaListaDeClientesEsSoloDeLosRolesAdministradores()
        => Assert.IsType<ForbidResult>(await Controlador("Ventas").ClientesListaBasica());
}
