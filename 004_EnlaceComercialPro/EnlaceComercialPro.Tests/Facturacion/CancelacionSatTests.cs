/*
 * Tests SatConsultaCfdi.ConsultarAsync against a fake HTTP handler that records the request body
 * it is sent and answers with a fixed status and body. One test checks the query expression the
 * call sends and the fields it reads back from a SOAP reply. The other checks that a non-success
 * status gives null.
 */
using System.Net;
using EnlaceComercialPro.Services.Fiscal;

namespace EnlaceComercialPro.Tests.Facturacion;

public class CancelacionSatTests
{
    /// <summary>
    /// Stands in for the network: it stores the body of the request it receives in Enviado and
    /// answers every request with the status and text given to its constructor.
    /// </summary>
    private sealed class SatFalso(HttpStatusCode codigo, string respuesta) : HttpMessageHandler
    {
        public string? Enviado;
        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
        {
            // Content! expects ConsultarAsync to send a body. Enviado stays null until a request
            // arrives.
            Enviado = await request.Content!.ReadAsStringAsync(ct);
            return new HttpResponseMessage(codigo) { Content = new StringContent(respuesta) };
        }
    }

    /// <summary>
    /// Canned SOAP reply whose Estado carries spaces around "Cancelado", so the assertion on Estado
    /// shows that the value is trimmed when read.
    /// </summary>
    private const string Cancelado =
        "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><ConsultaResponse xmlns=\"http://tempuri.org/\">" +
        "<ConsultaResult xmlns:a=\"http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio\">" +
        "<a:CodigoEstatus>S - Comprobante obtenido satisfactoriamente.</a:CodigoEstatus><a:EsCancelable>No cancelable</a:EsCancelable>" +
        "<a:Estado> Cancelado </a:Estado><a:EstatusCancelacion>Cancelado sin aceptación</a:EstatusCancelacion><a:ValidacionEFOS>200</a:ValidacionEFOS>" +
        "</ConsultaResult></ConsultaResponse></s:Body></s:Envelope>";

    [Fact]
    public async Task Consulta_del_sat_envia_la_expresion_y_lee_el_estado()
    {
        var sat = new SatFalso(HttpStatusCode.OK, Cancelado);

        var r = await SatConsultaCfdi.ConsultarAsync(new HttpClient(sat), " eku9003173c9", "XAXX010101000", 1234.5m, "UUID-1", default);

        // The emitter RFC " eku9003173c9" comes out trimmed and upper-cased, and the total 1234.5
        // is written with eight decimals, 1234.50000000.
        Assert.Contains("?re=EKU9003173C9&rr=XAXX010101000&tt=1234.50000000&id=UUID-1", sat.Enviado);
        Assert.Equal("Cancelado", r!.Estado);
        Assert.Equal("Cancelado sin aceptación", r.EstatusCancelacion);
        Assert.Equal("200", r.ValidacionEfos);
    }

    [Fact]
    public async Task Consulta_del_sat_con_error_http_da_null()
    {
        // A 503 status with an empty body must give null rather than an exception.
        var r = await SatConsultaCfdi.ConsultarAsync(new HttpClient(new SatFalso(HttpStatusCode.ServiceUnavailable, "")), "A", "B", 1m, "U", default);

        Assert.Null(r);
    }
}
