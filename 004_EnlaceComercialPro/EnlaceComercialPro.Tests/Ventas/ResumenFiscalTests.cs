/*
 * Checks how a client's fiscal row becomes a ClienteFiscalLeido and then a ResumenFiscalCliente,
 * and which callers the summary controller turns away. Fila supplies a complete row that a test
 * overrides key by key, so each case varies only the fields it names.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class ResumenFiscalTests
{
    private static Dictionary<string, object?> Fila(params (string k, object? v)[] extra)
    {
        var d = new Dictionary<string, object?>
        {
            ["OfficialName"] = "ACME SA", ["RFC"] = " aaa010101aaa ", ["RegimenFiscal"] = "601 General de Ley",
            ["MetodoPago"] = "PUE", ["FormaPago"] = "03", ["UsoCFDI"] = "G03", ["CurrencyID"] = 3,
            ["SalesRepID"] = 12L, ["BlackListStatusID"] = 0, ["DeletedOn"] = null, ["BeDeletedOn"] = null
        };
        foreach (var (k, v) in extra) d[k] = v;
        return d;
    }

    [Fact]
    public void ElResumenDeUnClienteCompletoPermiteEnviar()
    {
        var c = ClienteFiscalLeido.DesdeFila(Fila());
        var r = ResumenFiscalCliente.DesdeCliente(c);

        // The RFC is trimmed and uppercased, and the regime keeps only its leading code from "601
        // General de Ley".
        Assert.Equal("AAA010101AAA", c.Rfc);
        Assert.Equal("601", r.Regimen);
        Assert.True(r.PuedeEnviar);
    }

    [Fact]
    public void UnClienteBorradoOSinRegimenNoPuedeEnviar()
    {
        var borrado = ResumenFiscalCliente.DesdeCliente(ClienteFiscalLeido.DesdeFila(Fila(("BeDeletedOn", DateTime.Today))));
        // A blank regime together with a null SalesRepID gives exactly two warnings.
        var sinRegimen = ResumenFiscalCliente.DesdeCliente(ClienteFiscalLeido.DesdeFila(Fila(("RegimenFiscal", "  "), ("SalesRepID", null))));

        Assert.False(borrado.PuedeEnviar);
        Assert.Contains(borrado.Avisos, a => a.Tipo == "bloqueo" && a.Mensaje.Contains("eliminado"));
        Assert.False(sinRegimen.PuedeEnviar);
        Assert.Equal(2, sinRegimen.Avisos.Count);
    }

    [Fact]
    public void SinRegimenUnRfcDeDoceCaracteresSeMuestraComoPersonaMoral()
        => Assert.Equal("601", ResumenFiscalCliente.DesdeCliente(ClienteFiscalLeido.DesdeFila(Fila(("RegimenFiscal", null)))).Regimen);

    [Fact]
    public async Task UnClienteNoVeElResumenYUnIdInvalidoEs400()
    {
        // The service is built over null and the role travels in a "rol" claim, so the test relies
        // on the role check and the id check answering before any data is read.
        ResumenFiscalController Controlador(string rol) => new(new ResumenFiscalServicio(null!), NullLogger<ResumenFiscalController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("rol", rol) }, "t")) } }
        };

        Assert.IsType<ForbidResult>(await Controlador("cliente").ClienteResumenFiscal(5));
        Assert.IsType<BadRequestObjectResult>(await Controlador("Ventas").ClienteResumenFiscal(0));
    }
}
