/*
 * Tests self-invoicing from a sales ticket against an in-memory fiscal repository. It covers
 * looking up a ticket by folio and total, downloading a stamped invoice file from disk, and
 * reading the stamping bridge's reply. Results carry a body object, which the tests serialise to
 * JSON to read success and message.
 */
using System.Text.Json;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

public class AutofacturacionTests
{
    /// <summary>
    /// Holds one sale and one set of file paths, and each test sets the one it needs.
    /// </summary>
    private sealed class FiscalEnMemoria : IFiscalRepository
    {
        public POS_Venta? Venta;
        public CfdiRutas? Rutas;
        /// <summary>
        /// A sale is returned only when both its id and its total match, so a different amount
        /// looks like an unknown ticket.
        /// </summary>
        public Task<POS_Venta?> ObtenerVentaPorFolioAsync(int folioId, decimal total, string? emp = null)
            => Task.FromResult(Venta is not null && Venta.Id == folioId && Venta.Total == total ? Venta : null);
        public Task<FiscalData?> ObtenerClientePorRFCAsync(string rfc) => Task.FromResult<FiscalData?>(null);
        public Task<FiscalData?> RegistrarClienteFiscalAsync(FiscalData model, string? emp = null) => Task.FromResult<FiscalData?>(model);
        /// <summary>
        /// Returns the preset paths, or null when a test leaves Rutas unset.
        /// </summary>
        public Task<CfdiRutas> ObtenerRutasCFDIAsync(long documentId, string? emp = null) => Task.FromResult(Rutas!);
    }

    private static AutofacturacionServicio Servicio(FiscalEnMemoria repo)
        => new(repo, null!, NullLogger<AutofacturacionServicio>.Instance);

    /// <summary>
    /// The body may be an anonymous object, so it is serialised to a JsonElement and its properties
    /// are read by name.
    /// </summary>
    private static JsonElement Cuerpo(ResultadoAutofactura r) => JsonSerializer.SerializeToElement(r.Cuerpo);

    [Fact]
    public async Task ConsultarTicket_encuentra_la_venta_facturable()
    {
        // An empty customer RFC makes the sale invoiceable.
        var repo = new FiscalEnMemoria { Venta = new POS_Venta { Id = 15, Total = 116m, FolioDocumento = "T-15", RfcCliente = "" } };

        var r = await Servicio(repo).ConsultarTicketAsync(15, 116m);

        Assert.True(r.ComoJson);
        Assert.True(Cuerpo(r).GetProperty("success").GetBoolean());
    }

    [Fact]
    public async Task ConsultarTicket_rechaza_ticket_de_publico_general_y_monto_distinto()
    {
        // The RFC has a leading space and is in lower case, yet the sale is still refused, so the
        // check trims and ignores case. The same sale with 100 instead of 116 fails because the
        // repository finds nothing.
        var repo = new FiscalEnMemoria { Venta = new POS_Venta { Id = 15, Total = 116m, FolioDocumento = "T-15", RfcCliente = " xaxx010101000" } };
        var svc = Servicio(repo);

        var publico = Cuerpo(await svc.ConsultarTicketAsync(15, 116m));
        var otroMonto = Cuerpo(await svc.ConsultarTicketAsync(15, 100m));

        Assert.False(publico.GetProperty("success").GetBoolean());
        Assert.False(string.IsNullOrEmpty(publico.GetProperty("message").GetString()));
        Assert.False(otroMonto.GetProperty("success").GetBoolean());
    }

    [Fact]
    public async Task DescargarCfdi_entrega_el_xml_con_nombre_del_folio()
    {
        var xml = Path.GetTempFileName();
        await File.WriteAllTextAsync(xml, "<cfdi/>");
        try
        {
            // The folio is trimmed and loses its slash, which gives FACTURA_A12.xml. The format
            // argument XML is passed in upper case.
            var repo = new FiscalEnMemoria { Rutas = new CfdiRutas { XmlPath = xml, PdfPath = "", Folio = " A/12 " } };

            var (archivo, error) = await Servicio(repo).DescargarCfdiAsync(7, "XML");

            Assert.Null(error);
            Assert.Equal("FACTURA_A12.xml", archivo!.Nombre);
            Assert.Equal("application/xml", archivo.TipoContenido);
            Assert.Equal("<cfdi/>", System.Text.Encoding.UTF8.GetString(archivo.Bytes));
        }
        finally { File.Delete(xml); }
    }

    [Fact]
    public async Task DescargarCfdi_sin_archivo_responde_404_y_documento_invalido_400()
    {
        var repo = new FiscalEnMemoria { Rutas = new CfdiRutas { XmlPath = "", PdfPath = "/no/existe.pdf" } };
        var svc = Servicio(repo);

        // The PDF path names no existing file, which gives 404. Document id 0 gives 400.
        var (_, sinPdf) = await svc.DescargarCfdiAsync(7, "pdf");
        var (_, invalido) = await svc.DescargarCfdiAsync(0, "pdf");

        Assert.Equal(404, sinPdf!.Estado);
        Assert.Equal(400, invalido!.Estado);
    }

    [Fact]
    public void LeerRespuestaBridge_distingue_error_exito_e_ilegible()
    {
        // A failure reply takes its message from mensaje_usuario, or falls back to BridgeNoTimbro
        // when the error is empty. A success reply yields its documentId. Text that is not JSON
        // reports Ok true with Legible false and ErrorBridge, so Ok alone cannot separate a
        // readable success from an unreadable reply.
        var error = ReglasAutofacturacion.LeerRespuestaBridge("{\"ok\":false,\"mensaje_usuario\":\"RFC inválido\"}");
        var vacio = ReglasAutofacturacion.LeerRespuestaBridge("{\"ok\":false,\"error\":\"\"}");
        var exito = ReglasAutofacturacion.LeerRespuestaBridge("{\"ok\":true,\"cfdi_xml\":\"<x/>\",\"documentId\":42}");
        var ilegible = ReglasAutofacturacion.LeerRespuestaBridge("no es json");

        Assert.False(error.Ok);
        Assert.Equal("RFC inválido", error.Mensaje);
        Assert.Equal(ReglasAutofacturacion.BridgeNoTimbro, vacio.Mensaje);
        Assert.True(exito.Ok);
        Assert.Equal(42, exito.DocumentId);
        Assert.True(ilegible.Ok);
        Assert.False(ilegible.Legible);
        Assert.Equal(ReglasAutofacturacion.ErrorBridge, ilegible.Mensaje);
    }
}
