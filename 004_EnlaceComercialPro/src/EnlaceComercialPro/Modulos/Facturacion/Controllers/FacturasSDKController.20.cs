/*
 * Serves a stored sales document as a printable HTML page and only reads data, never writing it.
 * The request's role and branch claims are checked against the document header before any lines
 * are loaded. The header, lines and issuer data all use one SqlConnection created per request.
 * Every text value from the database is passed through EscaparHtml and every amount is formatted
 * to two decimals, then everything is joined into one page that calls the browser's print dialog
 * when it loads.
 */
using System.Globalization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Returns 404 when the header is missing, 403 on a branch mismatch, HTML on success and
        /// 500 with the trace id on any exception.
        /// </summary>
        [HttpGet]
        [Route("diagnostico/{documentId}")]
        public async Task<IActionResult> GetDiagnostico(long documentId)
        {
            try
            {
                var userRole = User.FindFirst("Rol")?.Value;
                // The claim becomes a long? only when it is present and parses, so "12" gives 12,
                // while "abc" or a missing claim gives null.
                var userLocalId = User.FindFirst("LocalId")?.Value is string lid && long.TryParse(lid, out var localId) ? (long?)localId : null;

                using var connection = new SqlConnection(_connectionString);

                // Obtener iddoc
                var iddoc = await GetDocumentIddoc(connection, documentId);
                // The existence check runs before the branch check, so an unknown id gets 404 for
                // every user.
                if (iddoc == null)
                {
                    return NotFound("Documento no encontrado");
                }

                // Si no es Central, validar que el documento pertenece a su sucursal
                if (userRole != "Central")
                {
                    // The header's LocalId is converted to long at runtime, so the header row must
                    // carry a value that converts to long.
                    var docLocalId = (long)((dynamic)iddoc).LocalId;
                    if (!userLocalId.HasValue || userLocalId.Value != docLocalId)
                    {
                        return Forbid();
                    }
                }

                // Obtener líneas del documento
                var lineas = await ObtenerLineasDocumentoAsync(connection, documentId);

                // Datos del emisor
                var emisor = await ObtenerDatosEmisorAsync(connection);
                // If the issuer lookup returns null, the null-conditional access and the ??
                // fallback leave both issuer strings empty instead of throwing.
                string emisorRazonSocial = (string)((dynamic)emisor)?.RazonSocial ?? "";
                string emisorRuc = (string)((dynamic)emisor)?.Ruc ?? "";

                // The print script at the end of the page carries this value from
                // HttpContext.Items["CspNonce"] as its nonce attribute.
                var nonce = HttpContext.Items["CspNonce"] as string ?? "";

                string fecha = ((dynamic)iddoc).DocumentDate != null
                    ? ((DateTime)((dynamic)iddoc).DocumentDate).ToString("dd/MM/yyyy")
                    : "-";

                // A null amount becomes 0 before formatting, so the totals block always shows a
                // number.
                var total = ((double)(((dynamic)iddoc).Total ?? 0d)).ToString("N2", new CultureInfo("es-PE"));
                var subtotal = ((double)(((dynamic)iddoc).Subtotal ?? 0d)).ToString("N2", new CultureInfo("es-PE"));
                var igv = ((double)(((dynamic)iddoc).Igv ?? 0d)).ToString("N2", new CultureInfo("es-PE"));
                var cultura = new CultureInfo("es-PE");

                var filas = "";
                // The row number is post-incremented inside the interpolation, so rows are
                // numbered 1, 2, 3 in the order the lines are returned.
                var lineaIndex = 1;

                foreach (var linea in lineas)
                {
                    double cantidad = ((dynamic)linea).Quantity ?? 0;
                    double precioUnitario = ((dynamic)linea).UnitPrice ?? 0;
                    double totalLinea = ((dynamic)linea).Total ?? 0;

                    // Quantity uses "0.##" with the current culture, so 3 prints as 3 and 2.456
                    // prints as 2.46, while prices use two fixed decimals in es-PE.
                    filas += $"<tr><td>{lineaIndex++}</td><td>{EscaparHtml(((dynamic)linea).ItemCode)}</td><td>{EscaparHtml(((dynamic)linea).Description)}</td><td class=\"c\">{EscaparHtml(((dynamic)linea).UnitOfMeasure ?? "-")}</td><td class=\"c\">{cantidad:0.##}</td><td class=\"num\">{precioUnitario.ToString("N2", cultura)}</td><td class=\"num\">{totalLinea.ToString("N2", cultura)}</td></tr>";
                }

                // The discount row appears only when the value is greater than zero, so a zero
                // discount leaves the row out.
                string filaDescuento = ((dynamic)iddoc).Descuento > 0
                    ? "<tr><td>Descuento</td><td class=\"num\">" + ((double)((dynamic)iddoc).Descuento).ToString("N2", cultura) + "</td></tr>"
                    : "";

                string filaOtrosCargos = ((dynamic)iddoc).OtrosCargos > 0
                    ? "<tr><td>Otros cargos</td><td class=\"num\">" + ((double)((dynamic)iddoc).OtrosCargos).ToString("N2", cultura) + "</td></tr>"
                    : "";

                string observaciones = ((dynamic)iddoc).Observaciones != null
                    ? "<p class=\"obs\"><strong>Observaciones:</strong> " + EscaparHtml(((dynamic)iddoc).Observaciones) + "</p>"
                    : "";

                // The error block appears only when the message is neither null nor empty.
                string mensajeError = ((dynamic)iddoc).error_message != null && ((dynamic)iddoc).error_message != ""
                    ? "<div class=\"error\">" + EscaparHtml(((dynamic)iddoc).error_message) + "</div>"
                    : "";

                // Construir respuesta
                string html = $$"""
<!DOCTYPE html>
<html lang="es">
<head>
<meta charset="utf-8">
<title>{{EscaparHtml(((dynamic)iddoc).Comprobante)}}</title>
<style>
body { font-family: Arial, sans-serif; font-size: 12px; margin: 20px; }
table { width: 100%; border-collapse: collapse; }
th, td { border: 1px solid #ccc; padding: 4px; }
.c { text-align: center; }
.num { text-align: right; }
.error { color: #b00; margin-top: 10px; }
</style>
</head>
<body>
<div class="emisor"><strong>{{EscaparHtml(emisorRazonSocial)}}</strong>{{(string.IsNullOrEmpty(emisorRuc) ? "" : "<div>RUC: " + EscaparHtml(emisorRuc) + "</div>")}}</div>
<h2>{{EscaparHtml(((dynamic)iddoc).Comprobante)}}</h2>
<p>Fecha: {{fecha}}</p>
<p>Tipo: {{EscaparHtml(((dynamic)iddoc).TipoDocumentoNombre ?? "Documento")}}</p>
<p>Cliente: {{EscaparHtml(((dynamic)iddoc).ClienteNombre)}}</p>
<p>RUC/DNI: {{EscaparHtml(((dynamic)iddoc).ClienteRuc ?? "-")}}</p>
<p>Dirección: {{EscaparHtml(((dynamic)iddoc).ClienteDireccion ?? "")}} {{EscaparHtml(((dynamic)iddoc).ClienteDistrito ?? "")}}</p>
<p>{{EscaparHtml(((dynamic)iddoc).ClienteProvincia ?? "")}}, {{EscaparHtml(((dynamic)iddoc).ClienteDepartamento ?? "")}} {{EscaparHtml(((dynamic)iddoc).ClientePais ?? "")}}</p>
<p>Condición de pago: {{EscaparHtml(((dynamic)iddoc).CondicionPago ?? "-")}}</p>
<p>Moneda: {{EscaparHtml(((dynamic)iddoc).CurrencyId ?? "PEN")}}</p>
<p>Vendedor: {{EscaparHtml(((dynamic)iddoc).Vendedor ?? "-")}}</p>
<p>Orden de compra: {{EscaparHtml(((dynamic)iddoc).OrdenCompra ?? "-")}}</p>
<table>
<thead><tr><th>#</th><th>Código</th><th>Descripción</th><th>Unidad</th><th>Cantidad</th><th>Precio</th><th>Total</th></tr></thead>
<tbody>{{filas}}</tbody>
</table>
<table class="totales">
<tr><td>Subtotal</td><td class="num">{{subtotal}}</td></tr>
<tr><td>IGV</td><td class="num">{{igv}}</td></tr>
{{filaDescuento}}
{{filaOtrosCargos}}
<tr><td><strong>Total</strong></td><td class="num"><strong>{{total}}</strong></td></tr>
</table>
{{observaciones}}
{{mensajeError}}
<script nonce="{{nonce}}">window.print();</script>
</body>
</html>
""";

                // Because the page is a $$ raw string, the single CSS braces are kept as literal
                // text and only the double-brace holes are filled in.
                return Content(html, "text/html");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al generar diagnóstico para documento {DocumentId}", documentId);
                // The response includes only the trace identifier, so support staff can match a
                // failed request to the logged exception.
                return StatusCode(500, $"Error interno del servidor. Request ID: {HttpContext.TraceIdentifier}");
            }
        }
    }
}
