/*
 * Checks that the client portal refuses to list tickets when the session's ClienteBE claim is not
 * a usable client id. With -5 and both dependencies null, Listar must return Forbid before any
 * lookup.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Soporte;

public class PortalClienteTests
{
    [Fact]
    public async Task Un_usuario_sin_cliente_en_su_sesion_no_ve_tickets()
    {
        var c = new PortalClienteController(null!, null!)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity([new Claim("ClienteBE", "-5")], "t")) } },
        };
        Assert.IsType<ForbidResult>(await c.Listar());
    }
}
