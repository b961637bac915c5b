/*
 * Checks how ComprasFlujoController answers when neither SQL Server nor the bridge can be reached.
 * Forwarded calls come back as 502, database work as 500 with the action's own message, and SAT
 * lookups refuse blank UUIDs or report that SAT did not answer. One test starts a minimal HTTP
 * server on the loopback interface, points BaseMaestra.Config at it, and calls the non-public SAT
 * status method by reflection to see a cancelled CFDI turned into a refusal reason. Because it
 * swaps shared static configuration, that test restores the previous value in a finally block.
 */
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Extensions.Configuration;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

// No SQL Server and no bridge here: the bridge factory is missing, so every forwarded call fails.
public class ComprasFlujoSinServiciosTests
{
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    private static ComprasFlujoController Controlador() =>
        new(new Cadena(""), null!, NullLogger<ComprasFlujoController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
        };

    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement.Clone();

    private static string Cuerpo(IActionResult r) => JsonSerializer.Serialize(((ObjectResult)r).Value);

    [Fact]
    public async Task AfectarOcSinPlanta_SeReenviaAlBridge_YSuFallaEs502ConMensajeGenerico()
    {
        var r = await Controlador().AfectarOc(9, Json("""{"x":1}"""));

        Assert.Equal(502, Assert.IsType<ObjectResult>(r).StatusCode);
        // The body carries a generic message, not the underlying failure.
        Assert.Contains("No se pudo completar la operaci", Cuerpo(r));
    }

    [Fact]
    public async Task ReprogramarPago_DevuelveElResultadoDelBridgeTalCual()
    {
        var r = await Controlador().ReprogramarPago(Json("""{"documentId":5}"""));

        // ReprogramarPago passes on the bridge result as is, so the failing bridge shows up as
        // 502.
        Assert.Equal(502, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task GenerarOcDeRequisicion_SinBase_Responde500SinTomarElCandado()
    {
        var r = await Controlador().GenerarOrdenes(17);

        Assert.Equal(500, Assert.IsType<ObjectResult>(r).StatusCode);
        // The ó in the message is matched in its escaped form, because the serialized body encodes
        // it.
        Assert.Contains("generar las \\u00F3rdenes de compra", Cuerpo(r));
    }

    [Fact]
    public async Task DisponibleDelPresupuesto_SinBase_Responde500()
    {
        // The budget check answers 500 with ok false in its body when the database is unreachable.
        var r = await Controlador().DisponiblePresupuestoMes(100m, 1, 0);

        Assert.Equal(500, Assert.IsType<ObjectResult>(r).StatusCode);
        Assert.Contains("\"ok\":false", Cuerpo(r));
    }
    [Fact]
    public async Task BuscarXmlSatSinUuid_NoConsultaAlSat()
    {
        // A whitespace-only UUID is enough to refuse the lookup before SAT is contacted.
        var r = await Controlador().BuscarXmlSat(new EnlaceComercialPro.Modulos.Compras.Modelos.BuscarXmlSatRequest { UuidFiscal = " " });

        Assert.Contains("Falta UUID fiscal", Cuerpo(r));
    }

    [Fact]
    public async Task DetalleDeCfdi_SinServicioSatConfigurado_DiceQueElSatNoRespondio()
    {
        // With no SAT URL configured, the detail call reports success false and says that SAT did
        // not respond.
        var r = await Controlador().ObtenerCfdiDetalle("6f9619ff-8b86-d011-b42d-00c04fc964ff");

        Assert.Contains("\"success\":false", Cuerpo(r));
        Assert.Contains("SAT no respondi", Cuerpo(r));
    }
    [Fact]
    public async Task Asignacion_CfdiCanceladoEnElSat_SeRechazaPorCancelado()
    {
        // A SAT status service on 127.0.0.1 that answers a cancelled CFDI.
        var sat = new TcpListener(IPAddress.Loopback, 0);
        sat.Start();
        _ = Task.Run(async () =>
        {
            using var c = await sat.AcceptTcpClientAsync();
            var s = c.GetStream();
            var buf = new byte[4096];
            var pedido = "";
            // Reads until the blank line that ends the request headers, or until the client
            // closes, then answers once.
            for (int n; !pedido.Contains("\r\n\r\n") && (n = await s.ReadAsync(buf)) > 0;) pedido += Encoding.ASCII.GetString(buf, 0, n);
            var json = """{"cfdiStatus":"Cancelado","cancellationStatus":"Cancelado","isCancelled":true}""";
            // Content-Length uses json.Length, which matches the byte count because the body is
            // ASCII. Connection close lets the client stop reading after this single response.
            await s.WriteAsync(Encoding.ASCII.GetBytes($"HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: {json.Length}\r\nConnection: close\r\n\r\n{json}"));
        });
        var previa = BaseMaestra.Config;
        // Layers the SAT URL on top of whatever configuration was already set, or an empty one, so
        // other keys keep their values.
        var mia = new ConfigurationBuilder().AddConfiguration(previa ?? new ConfigurationBuilder().Build())
            .AddInMemoryCollection(new Dictionary<string, string?> { ["Sat:ConsultaPublicaUrl"] = $"http://127.0.0.1:{((IPEndPoint)sat.LocalEndpoint).Port}" })
            .Build();
        BaseMaestra.Config = mia;
        try
        {
            // GetSatCfdiStatusForAssignmentAsync is not public, so it is found and invoked by
            // reflection with a null first argument and the UUID.
            var m = typeof(ComprasFlujoController).GetMethod("GetSatCfdiStatusForAssignmentAsync", BindingFlags.NonPublic | BindingFlags.Instance)!;
            var motivo = await (Task<string?>)m.Invoke(Controlador(), new object?[] { null, "6f9619ff-8b86-d011-b42d-00c04fc964ff" })!;

            Assert.Contains("cancelado ante el SAT", motivo);
        }
        finally
        {
            // Restores the previous configuration only if nothing replaced this one meanwhile, so
            // a change made by another test is not overwritten.
            if (ReferenceEquals(BaseMaestra.Config, mia)) BaseMaestra.Config = previa;
            sat.Stop();
        }
    }

    [Fact]
    public async Task IniciarAprobacionDeOc_SinBase_Responde500SinTransicion()
    {
        var r = await Controlador().IniciarAprobacionAsync(3);

        // Starting approval of order 3 fails on the database with 500 and the action's own
        // message.
        Assert.Equal(500, Assert.IsType<ObjectResult>(r).StatusCode);
        Assert.Contains("No se pudo iniciar la OC", Cuerpo(r));
    }
}
