/*
 * Serves a single GET endpoint that loads an invoice through a helper, using a fresh SQL
 * connection and the document id. It checks that the invoice exists and has a date, maps its state
 * to an integration status, and formats the dates, total and text fields. These values are written
 * into a hand-built JSON string together with the request's trace id. Access is gated by the
 * "Interno" policy and the RequiresModule filter, and any exception becomes a 500 response.
 */
using EnlaceSuite.Shared;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    // GetSDKInvoice: obtiene factura desde el SDK Sage usando RelatedService.
    // GET /api/facturas-sdk/invoice/{documentId}
    [HttpGet("invoice/{documentId}")]
    public async Task<IActionResult> GetSDKInvoice(long documentId)
    {
        try
        {
            // The connection is disposed whenever the try block exits, including on the early
            // returns.
            using var connection = new SqlConnection(_connectionString);
            dynamic sage = await PedidoServicioSDKHelpers.GetInvoiceFromSDKAsync(connection, documentId);

            if (sage == null)
                return NotFound(new { message = "Factura no encontrada o SDK no disponible" });

            // Rejecting a missing Fecha here keeps the DateTime cast below from throwing, which
            // would otherwise turn into a 500.
            if (sage.Fecha == null)
                return BadRequest(new { message = "Error desconocido" });

            string? estado = sage.Estado as string;
            // Pendiente and Consolidada gain a DOPDF suffix, unrecognised states pass through
            // unchanged, and a null state becomes "NoImportado".
            string rsEstado = estado switch
            {
                "Pendiente" => "PendienteDOPDF",
                "Consolidada" => "ConsolidadaDOPDF",
                "Pagada" => "Pagada",
                "Anulada" => "Anulada",
                _ => sage.Estado ?? "NoImportado"
            };

            var fecha = ((DateTime)sage.Fecha).ToString("yyyy-MM-dd");
            string fechaCobro = sage.FechaCobro != null ? ((DateTime)sage.FechaCobro).ToString("yyyy-MM-dd") : "";
            // The es-ES culture uses a comma decimal separator and F2 adds no grouping, so 1234.5
            // becomes "1234,50".
            var totalEuros = ((decimal)sage.TotalEuros).ToString("F2", new CultureInfo("es-ES"));
            string nombre = sage.Nombre ?? "";
            // A whitespace-only series is emitted as an empty string.
            string serie = !string.IsNullOrWhiteSpace(sage.Serie?.ToString()) ? sage.Serie : "";

            object idFactura = sage.IdFactura;
            object numeroFactura = sage.NumeroFactura;
            object numeroDocumento = sage.NumeroDocumento;
            object cif = sage.CIF;
            object pagada = sage.Pagada;

            string traceId = FormatearIdSeguro(HttpContext.Items["TraceId"] as string ?? "");
            // IdFactura, NumeroDocumento and Pagada are written unquoted, so their formatted
            // values must already be valid JSON literals. IdDocumento repeats IdFactura, and
            // FechaConsulta uses the server's local date.
            var resultado = $@"{{
        ""IdFactura"": {FormatearIdSeguro(idFactura)}, ""NumeroFactura"": ""{FormatearIdSeguro(numeroFactura)}"", ""NumeroDocumento"": {FormatearIdSeguro(numeroDocumento)},
        ""IdDocumento"": {FormatearIdSeguro(idFactura)}, ""Nombre"": ""{FormatearIdSeguro(nombre)}"", ""FechaCobro"": ""{fechaCobro}"", ""TotalEuros"": ""{totalEuros}"",
        ""CIF"": ""{FormatearIdSeguro(cif)}"", ""Pagada"": {FormatearIdSeguro(pagada)}, ""Fecha"": ""{fecha}"",
        ""RelatedService"": ""{FormatearIdSeguro(rsEstado)}"", ""Serie"": ""{FormatearIdSeguro(serie)}"", ""FechaConsulta"": ""{DateTime.Now:yyyy-MM-dd}"", ""trace_id"": ""{traceId}""
            }}";
            return Content(resultado, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al obtener factura SDK");
            // The error body carries HttpContext.TraceIdentifier, not the TraceId item used in
            // successful responses.
            return StatusCode(500, new { message = "Error interno al obtener factura: " + HttpContext.TraceIdentifier });
        }
    }
}
