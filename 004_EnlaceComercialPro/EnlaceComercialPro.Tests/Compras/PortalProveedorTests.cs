/*
 * Exercises the supplier portal controller on requests it must refuse before any database work: a
 * CFDI whose XML carries no stamp, and a token issued by a company other than the one resolved for
 * the request. Portal builds the controller with empty configuration and a null last dependency,
 * so a test that got past validation would fail with an exception instead of passing.
 */
using System.Security.Claims;
using System.Text;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

public class PortalProveedorTests
{
    [Fact]
    public async Task UnCfdiSinTimbre_SeRechazaAntesDeTocarLaBase()
    {
        // The comprobante has an emitter and a receiver but no Complemento with a stamp, so it has
        // no UUID.
        var xml = "<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/4\" Total=\"100\" FormaPago=\"03\">"
                + "<cfdi:Emisor Rfc=\"AAA010101AAA\"/><cfdi:Receptor Rfc=\"BBB010101BBB\"/></cfdi:Comprobante>";
        var bytes = Encoding.UTF8.GetBytes(xml);

        var r = await Portal("EMP01", "EMP01").Cargar(new FormFile(new MemoryStream(bytes), 0, bytes.Length, "xml", "f.xml"), null);

        var bad = Assert.IsType<BadRequestObjectResult>(r);
        // The error body is an anonymous object, so its "error" property is read through
        // reflection.
        Assert.Equal("Tu XML no tiene UUID — ¿está timbrado?", bad.Value!.GetType().GetProperty("error")!.GetValue(bad.Value));
    }

    [Fact]
    public async Task UnTokenDeOtraEmpresa_NoVeLasOrdenes()
    {
        // The token names EMP01 while the request resolved EMP02, and that mismatch alone must
        // produce Forbid.
        Assert.IsType<ForbidResult>(await Portal("EMP01", "EMP02").MisOrdenes());
    }

    // The supplier's token names the company that issued it (role claim); the request's company is
    // the one EmpresaCookieMiddleware resolved. The connection string is empty: a query would throw.
    private static PortalProveedorController Portal(string emisoraToken, string empresaRequest)
    {
        var http = new DefaultHttpContext
        {
            User = new ClaimsPrincipal(new ClaimsIdentity(
                [new Claim(System.Security.Claims.ClaimTypes.NameIdentifier, "57"), new Claim(System.Security.Claims.ClaimTypes.Role, emisoraToken)], "prueba")),
        };
        http.Items["TenantId"] = empresaRequest;
        return new PortalProveedorController(new SinConexion(), new ConfigurationBuilder().Build(),
            NullLogger<PortalProveedorController>.Instance, null!)
        { ControllerContext = new ControllerContext { HttpContext = http } };
    }

    /// <summary>
    /// Returns an empty connection string, so any attempt to open a connection fails.
    /// </summary>
    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
