/*
 * Calls EmpresasPropiasServicio.GuardarAsync directly with a connection string for a server named
 * nadie, and expects every case to be decided before the database is reached. The result carries
 * Estado, Mensaje and Cuerpo, which the tests read in place of an HTTP result.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Servicios;

namespace EnlaceComercialPro.Tests.Ventas;

public class EmpresasPropiasTests
{
    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement;

    [Fact]
    public async Task GuardarLaEmpresaPrincipalSeRechazaSinTocarLaBase()
    {
        // Even with a well-formed RFC, id 1 is refused with 400 and no body.
        var r = await EmpresasPropiasServicio.GuardarAsync("Server=nadie", Json("""{"id":1,"Nombre":"X","RFC":"XAXX010101000"}"""));
        Assert.Equal(400, r.Estado);
        Assert.Null(r.Cuerpo);
    }

    [Fact]
    public async Task GuardarConRfcInvalidoSeRechaza()
    {
        // A two-character RFC gives a message that starts with "RFC inválido".
        var r = await EmpresasPropiasServicio.GuardarAsync("Server=nadie", Json("""{"id":0,"Nombre":"ACME","RFC":"12"}"""));
        Assert.Equal(400, r.Estado);
        Assert.StartsWith("RFC inválido", r.Mensaje);
    }

    [Fact]
    public async Task GuardarUnaEmpresaNuevaConRfcGenericoArmaElCuerpoNormalizado()
    {
        // The asserted body shows that the spaces around the name and inside the lowercase RFC are
        // removed, the RFC is upper-cased, and the nested DatosEnvio postal code passes through
        // unchanged.
        var r = await EmpresasPropiasServicio.GuardarAsync("Server=nadie",
            Json("""{"id":0,"Nombre":" ACME ","RFC":"xaxx 010101000","DatosEnvio":{"CP_Envio":"01000"}}"""));
        Assert.Equal(200, r.Estado);
        Assert.Equal("ACME", (string?)r.Cuerpo!["Nombre"]);
        Assert.Equal("XAXX010101000", (string?)r.Cuerpo["RFC"]);
        Assert.Equal("01000", (string?)r.Cuerpo["DatosEnvio"]!["CP_Envio"]);
    }
}
