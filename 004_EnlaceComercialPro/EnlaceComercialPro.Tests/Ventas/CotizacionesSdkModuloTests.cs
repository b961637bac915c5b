/*
 * Checks how a caller's claims limit access to quotes. GetClaveClienteOrNull returns the ClienteId
 * claim whenever one exists and ignores the requested customer; a principal without the claim gets
 * the requested value, or null if none was asked for. A controller built with a null data
 * dependency shows that a caller holding a customer claim is forbidden from the customer filter.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Ventas;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class CotizacionesSdkModuloTests
{
    [Fact]
    public void UnClienteSoloVeSusCotizaciones_ElPersonalVeLaQuePide()
    {
        // Giving the identity an authentication type makes it count as authenticated.
        var cliente = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("ClienteId", "42") }, "t"));
        var personal = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Role, "ventas") }, "t"));

        Assert.Equal(42, cliente.GetClaveClienteOrNull(7));
        Assert.Equal(42, cliente.GetClaveClienteOrNull());
        Assert.Equal(7, personal.GetClaveClienteOrNull(7));
        Assert.Null(personal.GetClaveClienteOrNull());
    }

    [Fact]
    public async Task UnClienteNoRecorreElCatalogoDeClientes()
    {
        var cliente = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("ClienteId", "42") }, "t"));
        var c = new CotizacionesSDKController(null!, NullLogger<CotizacionesSDKController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = cliente } }
        };
        // The data dependency is null, so the Forbid answer must come before any lookup.
        Assert.IsType<ForbidResult>(await c.ClientesFilter("a"));
    }
}
