/*
 * Serves a ticket-to-invoice web flow: a page, two JSON lookups, and a POST that issues an invoice
 * through an external HTTP bridge. Both the ticket lookup and the POST fetch the sale by folio and
 * total from the fiscal repository and turn it away if it already carries a document folio. The
 * POST then finds or registers the customer by RFC, builds line items from the sale details and
 * posts them to the bridge. Errors come back as JSON with success set to false instead of escaping
 * as exceptions.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Repositories;
using EnlaceComercialPro.Models;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers
{
    [Route("Facturacion")]
    public class FacturacionController : Controller
    {
        private readonly IFiscalRepository _fiscalRepository;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly string _bridgeUrl;

        public FacturacionController(IFiscalRepository fiscalRepository, BridgeHttpClientFactory bridgeFactory, IConfiguration configuration)
        {
            _fiscalRepository = fiscalRepository;
            _bridgeFactory = bridgeFactory;
            // Puerto del puente Lcv3 = 5001. Config: AppSettings:BridgeUrl (sin default oculto divergente).
            _bridgeUrl = (configuration["AppSettings:BridgeUrl"] ?? "http://localhost:5001").TrimEnd('/') + "/";
        }

        [HttpGet]
        public IActionResult Index()
        {
            return View();
        }

        [HttpGet("ConsultarTicket")]
        public async Task<IActionResult> ConsultarTicket(int folio, decimal total)
        {
            try
            {
                // Folio and total must both match, so a null result covers either a wrong folio or
                // a wrong amount, which is why the message names both.
                var venta = await _fiscalRepository.ObtenerVentaPorFolioAsync(folio, total);
                if (venta == null) return Json(new { success = false, message = "No se encontró el ticket o el monto no coincide." });
                // A non-empty FolioDocumento marks the sale as already invoiced.
                if (!string.IsNullOrEmpty(venta.FolioDocumento)) return Json(new { success = false, message = "Este ticket ya ha sido facturado anteriormente." });

                return Json(new { success = true, data = venta });
            }
            catch (Exception ex) { return Json(new { success = false, message = ex.Message }); }
        }

        [HttpGet("ConsultarRFC")]
        public async Task<IActionResult> ConsultarRFC(string rfc)
        {
            try
            {
                var cliente = await _fiscalRepository.ObtenerClientePorRFCAsync(rfc);
                if (cliente == null) return Json(new { success = false, message = "RFC no registrado." });
                return Json(new { success = true, data = cliente });
            }
            catch (Exception ex) { return Json(new { success = false, message = ex.Message }); }
        }

        [HttpPost("GenerarFactura")]
        public async Task<IActionResult> GenerarFactura([FromBody] JsonElement model)
        {
            try
            {
                // GetProperty throws when a key is missing and GetInt32 or GetDecimal throw on the
                // wrong JSON kind; the catch below turns these into a 400 with the exception
                // message.
                int folio = model.GetProperty("folio").GetInt32();
                decimal total = model.GetProperty("total").GetDecimal();

                // The sale is checked again here because the POST body can carry any folio, not
                // only one that passed ConsultarTicket.
                var venta = await _fiscalRepository.ObtenerVentaPorFolioAsync(folio, total);
                if (venta == null) return BadRequest(new { success = false, message = "Folio inválido." });
                if (!string.IsNullOrEmpty(venta.FolioDocumento)) return BadRequest(new { success = false, message = "Este ticket ya ha sido facturado anteriormente." });

                // GetString yields null for a JSON null, which becomes an empty string; a number
                // in these fields throws instead.
                var fiscal = new FiscalData
                {
                    RFC = model.GetProperty("rfc").GetString() ?? "",
                    Nombre = model.GetProperty("nombre").GetString() ?? "",
                    CodigoPostal = model.GetProperty("codigoPostal").GetString() ?? "",
                    RegimenFiscal = model.GetProperty("regimenFiscal").GetString() ?? "",
                    UsoCFDI = model.GetProperty("usoCfdi").GetString() ?? "",
                    Email = model.GetProperty("email").GetString() ?? ""
                };

                var existCliente = await _fiscalRepository.ObtenerClientePorRFCAsync(fiscal.RFC);
                // A new customer is replaced by the repository's returned record; an existing one
                // keeps the submitted data and takes only the stored CustomerID.
                if (existCliente == null) fiscal = await _fiscalRepository.RegistrarClienteFiscalAsync(fiscal);
                else fiscal.CustomerID = existCliente.CustomerID;

                // Every concept gets the same product key and a 16.0 tax rate; only description,
                // quantity and unit price come from each sale detail.
                var payload = new
                {
                    idVenta = venta.Id,
                    rfc = fiscal.RFC,
                    nombre = fiscal.Nombre,
                    regimen = fiscal.RegimenFiscal,
                    usoCfdi = fiscal.UsoCFDI,
                    cp = fiscal.CodigoPostal,
                    email = fiscal.Email,
                    conceptos = venta.Detalles.Select(d => new { claveProdServ = "01010101", descripcion = d.Descripcion, cantidad = d.Cantidad, valorUnitario = d.PrecioUnitario, tasaIva = 16.0 })
                };

                using var client = _bridgeFactory.Create(null);
                var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                var response = await client.PostAsync("sdk/ventas/facturar", content);

                if (response.IsSuccessStatusCode)
                {
                    var resultStr = await response.Content.ReadAsStringAsync();
                    var jsonDoc = JsonDocument.Parse(resultStr).RootElement;
                    // The bridge reply must be JSON with a string folio; a JSON null there falls
                    // back to FAC-001.
                    string folioSat = jsonDoc.GetProperty("folio").GetString() ?? "FAC-001";
                    return Ok(new { success = true, message = "Factura generada con éxito.", folioSat = folioSat });
                }
                else
                {
                    // The bridge's raw response body is passed back unchanged as detail.
                    string errorMsg = await response.Content.ReadAsStringAsync();
                    return BadRequest(new { success = false, message = "Error en el SDK Bridge", detail = errorMsg });
                }
            }
            catch (Exception ex) { return BadRequest(new { success = false, message = ex.Message }); }
        }
    }
}
