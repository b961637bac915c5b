/*
 * Drives ComprasFlujoController actions with an empty connection string to confirm that type,
 * date, currency, file-type and session checks reject a request before any database work. Most
 * bodies are JSON in which a required field is missing, has the wrong JSON type, or holds a value
 * that is not accepted. Only Cxp and the blank-user session get past that validation, answering
 * 503 and 500.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

public class ComprasFlujoValidacionesTests
{
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    /// <summary>
    /// A null name gives an anonymous principal. Any other value, even one of spaces, becomes an
    /// authenticated identity with that Name claim.
    /// </summary>
    private static ComprasFlujoController Controlador(string? usuario = null) =>
        new(new Cadena(""), null!, NullLogger<ComprasFlujoController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext
                {
                    User = usuario == null ? new ClaimsPrincipal()
                        : new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(System.Security.Claims.ClaimTypes.Name, usuario) }, "t"))
                }
            }
        };

    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement.Clone();

    [Fact]
    public async Task Solicitar_ValidaOcYFechaAntesDeLaBase()
    {
        var c = Controlador();
        // idOc sent as a JSON string is refused, just like an unparsable request date.
        Assert.IsType<BadRequestObjectResult>(await c.Solicitar(Json("""{"idOc": "7", "fechaSolicitud": "2025-03-01"}""")));
        Assert.IsType<BadRequestObjectResult>(await c.Solicitar(Json("""{"idOc": 7, "fechaSolicitud": "mañana"}""")));
    }

    [Fact]
    public async Task AutorizacionVale_RechazaCotizacionFechaYSesionSinUsuario()
    {
        // Cotizacion 0 and an unparsable date give 400. A session whose user name is only spaces
        // passes those checks and ends in 500.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ana").AutorizacionVale(Json("""{"cotizacionId": 0, "fecha": "2025-03-01"}""")));
        Assert.IsType<BadRequestObjectResult>(await Controlador("ana").AutorizacionVale(Json("""{"cotizacionId": 4, "fecha": "x"}""")));
        var r = await Controlador("   ").AutorizacionVale(Json("""{"cotizacionId": 4, "fecha": "2025-03-01"}"""));
        Assert.Equal(500, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task UpsertRequerimiento_PideLaOperacionComoNumero()
    {
        // The operation id arrives as a JSON string and is refused, since a number is expected.
        var r = await Controlador().UpsertRequerimiento(Json("""{"FinanzasOperacionId": "12"}"""));
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task Cxp_SinBase_Responde503()
    {
        // With a valid date and an empty connection string, the answer is 503.
        var r = await Controlador().Cxp("2025-03-01");
        Assert.Equal(503, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task ArchivoPorUuid_RechazaUuidInvalidoAntesDeLaBase()
    {
        // A relative path instead of a UUID is refused before the database.
        Assert.IsType<BadRequestObjectResult>(await Controlador().ArchivoPorUuid("../x"));
    }

    [Fact]
    public async Task UpsertMeta_SoloAceptaCostosEnPesos()
    {
        // A cost in USD is refused with 400.
        var r = await Controlador().UpsertMeta(Json("""{"proveedorID": 3, "productoID": 9, "nuevoCosto": 10.5, "moneda": "USD"}"""));
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task MarcarRetornoCyC_PideModeloYEstrategia()
    {
        // Only the return model is given, with no strategy, so the request is refused.
        var r = await Controlador().MarcarRetornoCyC(4, Json("""{"id_modelo_retorno": 2}"""));
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task AprobarOcCompra_PideLaOrden()
    {
        // The order id sent as a JSON string is not accepted.
        Assert.IsType<BadRequestObjectResult>(await Controlador().AprobarOcCompra(Json("""{"id_orden_compra": "42"}""")));
    }

    [Fact]
    public async Task AnalizarOcHistorica_SoloAceptaXlsx()
    {
        // A .csv file is refused because only .xlsx is accepted; the content bytes do not matter.
        var archivo = new FormFile(new MemoryStream(new byte[] { 1, 2, 3, 4 }), 0, 4, "file", "oc.csv");
        Assert.IsType<BadRequestObjectResult>(await Controlador().AnalizarOcHistorica(3, archivo, null));
    }
}
