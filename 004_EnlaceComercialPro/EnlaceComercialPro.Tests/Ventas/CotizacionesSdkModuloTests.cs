using System.Security.Claims;
using EnlaceComercialPro.Modulos.Ventas;

namespace EnlaceComercialPro.Tests.Ventas;

public class CotizacionesSdkModuloTests
{
    [Fact]
    public void UnClienteSoloVeSusCotizaciones_ElPersonalVeLaQuePide()
    {
        var cliente = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("ClienteId", "42") }, "t"));
        var personal = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Role, "ventas") }, "t"));

        Assert.Equal(42, cliente.GetClaveClienteOrNull(7));
        Assert.Equal(42, cliente.GetClaveClienteOrNull());
        Assert.Equal(7, personal.GetClaveClienteOrNull(7));
        Assert.Null(personal.GetClaveClienteOrNull());
    }
}
