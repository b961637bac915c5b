/*
 * Builds an HTML preview of one sales order from a stored template and returns it as a UTF-8 page.
 * The order, its lines, the company record and the template path are loaded first, with an
 * ownership check in between, and the order is refused if the caller's client does not own it.
 * Bracketed tags in the template are then filled in, rows are built once per order line, leftover
 * tags are cleared and logo references are rewritten to an embedded data URI. A list of progress
 * notes is built along the way and is written to the log only when no template is found or an
 * exception escapes.
 */
using System.Net;
using System.Security.Claims;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// API para pedidos y facturas SDK.
/// </summary>
public partial class PedidosSDKController : Microsoft.AspNetCore.Mvc.ControllerBase
{
    /// <summary>
    /// Vista previa HTML de un pedido SDK.
    /// Rellena la plantilla con los datos del pedido, de la empresa y de las líneas,
    /// e incrusta el logo de la empresa en base64.
    /// </summary>
    [HttpGet("{id:long}/vista-previa")]
    public async Task<IActionResult> VistaPrevia(long id)
    {
        // Diagnostic trail of steps reached, joined with " | " in the warning and error logs so a
        // failure shows how far the preview got.
        var errores = new List<string>();

        try
        {
            using var db = new SqlConnection(_connectionString);

            dynamic? doc = await ObtenerDocumentoDetalleAsync(db, id);
            // A missing order returns 404 before any ownership check, so an unknown id gets no
            // 403.
            if (doc == null) return NotFound("Pedido SDK no encontrado");

            // Cualquier usuario interno del cliente puede ver el pedido de su cliente
            var clientIdClaim = User.FindFirstValue("ClienteId");
            // A missing or non-numeric ClienteId claim leaves clientId null and skips the
            // ownership check entirely.
            long? clientId = long.TryParse(clientIdClaim, out var _cid) ? _cid : null;
            if (clientId != null)
            {
                var docClienteId = await ClienteDelDocumentoAsync(db, id);
                if (docClienteId != clientId.Value) return Forbid();
            }

            errores.Add($"documento folio={doc.Folio}");

            // Líneas del pedido
            List<dynamic> lineas = await ObtenerDocumentoLineasAsync(db, id);
            errores.Add($"lineas={lineas.Count}");

            // Datos de la empresa (cabecera y logo)
            dynamic? empresa = await ObtenerEmpresaAsync(db);
            string nombreEmpresa = Texto(empresa?.Nombre);
            errores.Add($"empresa={empresa?.RazonSocial} nombre={nombreEmpresa}");

            // Ruta de la plantilla
            string? rutaPlantilla = null;
            try
            {
                // A failed lookup is only recorded in the trail, and the default template below is
                // then tried.
                rutaPlantilla = await ObtenerRutaPlantillaAsync(db, id, new[] { 1 });
                errores.Add("plantilla=" + (rutaPlantilla ?? "(null)"));
            }
            catch (Exception ex)
            {
                errores.Add("Error consultando la plantilla: " + ex.Message);
            }

            if (string.IsNullOrEmpty(rutaPlantilla) || !System.IO.File.Exists(rutaPlantilla))
            {
                // The default path is relative, so it is resolved against the process working
                // directory.
                rutaPlantilla = System.IO.File.Exists("Plantillas/pedido_sdk.html") ? "Plantillas/pedido_sdk.html" : null;
                errores.Add("plantilla por defecto=" + (rutaPlantilla ?? "(ninguna)"));
            }

            if (rutaPlantilla == null)
            {
                _logger.LogWarning("Vista previa del pedido SDK {Id} sin plantilla. Traza: {Errores}", id, string.Join(" | ", errores));
                return StatusCode(500, new { error = "Plantilla de vista previa no configurada" });
            }

            string sustituido;
            try
            {
                // In .NET, windows-1252 needs the code pages provider, so without it this read
                // throws and the catch registers the provider and reads again. A file error in the
                // retry reaches the outer catch.
                sustituido = await System.IO.File.ReadAllTextAsync(rutaPlantilla, Encoding.GetEncoding("windows-1252"));
            }
            catch
            {
                // La codificación de la plantilla necesita el proveedor de páginas de códigos
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                sustituido = await System.IO.File.ReadAllTextAsync(rutaPlantilla, Encoding.GetEncoding("windows-1252"));
            }

            // Importes del pedido
            decimal baseImponible = Numero(doc.BaseImponible);
            decimal iva = Numero(doc.Iva);
            decimal descuento = Numero(doc.Descuento);
            decimal total = Numero(doc.Total);
            decimal recargo = Numero(doc.Recargo);

            // A null folio is passed on as an empty string.
            var (serie, numero) = SplitFolio((string)doc.Folio ?? "");

            // Logo de la empresa como data URI
            string logoSrc = "";
            string logoRuta = (string)empresa?.Logo ?? "";
            if (!string.IsNullOrEmpty(logoRuta) && System.IO.File.Exists(logoRuta))
            {
                var bytes = System.IO.File.ReadAllBytes(logoRuta);
                var ext = Path.GetExtension(logoRuta).ToLowerInvariant().TrimStart('.');
                // Any extension other than png or gif is labelled jpeg. For example, "Logo.JPG"
                // gives "jpg" and then jpeg, and ".bmp" also gives jpeg.
                var mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                logoSrc = "data:image/" + mime + ";base64," + Convert.ToBase64String(bytes);
            }

            // Valores de las etiquetas de la plantilla
            var valores = new Dictionary<string, string>();
            valores["Logo"] = logoSrc;
            valores["EmpresaRazonSocial"] = Texto(empresa?.RazonSocial);
            valores["EmpresaNombre"] = nombreEmpresa;
            valores["Empresa"] = nombreEmpresa;
            valores["EmpresaNif"] = Texto(empresa?.Nif);
            valores["EmpresaCif"] = Texto(empresa?.Nif);
            valores["EmpresaDireccion"] = Texto(empresa?.Direccion);
            valores["EmpresaCodigoPostal"] = Texto(empresa?.CodigoPostal);
            valores["EmpresaPoblacion"] = Texto(empresa?.Poblacion);
            valores["EmpresaProvincia"] = Texto(empresa?.Provincia);
            valores["EmpresaTelefono"] = Texto(empresa?.Telefono);
            valores["EmpresaEmail"] = Texto(empresa?.Email);
            valores["EmpresaWeb"] = Texto(empresa?.Web);
            valores["EmpresaIban"] = Texto(empresa?.Iban);
            valores["Telefono"] = Texto(empresa?.Telefono);
            valores["ClienteNombre"] = Texto(doc.ClienteNombre);
            valores["ClienteNif"] = Texto(doc.ClienteNif);
            valores["Nif"] = Texto(doc.ClienteNif);
            valores["Serie"] = serie;
            valores["Numero"] = numero;
            valores["Fecha"] = Texto(doc.Fecha);
            valores["FechaPedido"] = Texto(doc.Fecha);
            valores["FormaPago"] = Texto(doc.FormaPago);
            valores["MetodoPago"] = Texto(doc.FormaPago);
            valores["Vendedor"] = Texto(doc.Vendedor);
            valores["Almacen"] = Texto(doc.Almacen);
            valores["Moneda"] = Texto(doc.Moneda);
            valores["Recargo"] = recargo.ToString("0.00");
            // Null quantities count as 0. For example, lines with 2 and 3.5 give "5.50".
            valores["TotalUnidades"] = lineas.Sum(x => (double)(x.Cantidad ?? 0.0)).ToString("0.00");
            valores["TotalLetras"] = NumeroALetrasHelper.Convertir(total, Texto(doc.Moneda));
            valores["Subtotal"] = baseImponible.ToString("0.00");
            valores["BaseImponible"] = baseImponible.ToString("0.00");
            valores["Descuento"] = descuento.ToString("0.00");
            valores["Iva"] = iva.ToString("0.00");
            valores["Total"] = total.ToString("0.00");
            valores["Observaciones"] = Texto(doc.Observaciones);

            // Sustitución de etiquetas (el logo va sin codificar)
            foreach (var kvp in valores)
            {
                // All values except the data URI are HTML-encoded. Each tag is replaced wherever
                // it occurs, so "[Total]" with a total of 1234.5 becomes "1234.50" at every
                // occurrence.
                sustituido = sustituido.Replace($"[{kvp.Key}]", kvp.Key == "Logo" ? kvp.Value : WebUtility.HtmlEncode(kvp.Value));
            }

            // Bloque de líneas: se repite una fila por cada línea del pedido
            var bodyMatch = new Regex(@"<body[^>]*>(.*?)</body>", RegexOptions.Singleline | RegexOptions.IgnoreCase).Match(sustituido);
            if (bodyMatch.Success)
            {
                var sb = new StringBuilder();
                // The row markup comes from the body match on each pass, and the per-line
                // [LINEA_*] tags must be filled here, before the cleanup below removes every
                // remaining bracketed tag.
                foreach (var ln in lineas)
                {
                    decimal cantidad = Numero(ln.Cantidad);
                    decimal precio = Numero(ln.Precio);
                    decimal dto = Numero(ln.Descuento);
                    decimal factor = Numero(ln.Factor);
                    // The line discount is written separately and does not enter this product. For
                    // example, price 10, quantity 3 and factor 1 give an amount of 30.00.
                    decimal importe = precio * cantidad * factor;

                    string fila = bodyMatch.Groups[1].Value;
                    fila = fila.Replace("[LINEA_CODIGO]", WebUtility.HtmlEncode(Texto(ln.Codigo)));
                    fila = fila.Replace("[LINEA_CANTIDAD]", cantidad.ToString("0.00"));
                    fila = fila.Replace("[LINEA_DESCRIPCION]", WebUtility.HtmlEncode(Texto(ln.Descripcion)));
                    fila = fila.Replace("[LINEA_UNIDAD]", WebUtility.HtmlEncode(Texto(ln.Unidad)));
                    fila = fila.Replace("[LINEA_PRECIO]", precio.ToString("0.00"));
                    fila = fila.Replace("[LINEA_IMPORTE]", importe.ToString("0.00"));
                    fila = fila.Replace("[LINEA_DESCUENTO]", dto.ToString("0.00"));
                    sb.Append(fila);
                }
                // The whole matched body region, tags included, is replaced by the concatenated
                // rows.
                sustituido = sustituido.Replace(bodyMatch.Value, sb.ToString());
            }

            // Quitar etiquetas sin valor
            sustituido = Regex.Replace(sustituido, @"\[[A-Za-z_]+\]", "");

            // Referencias fijas al logo en la plantilla
            foreach (var nombreLogo in new[] { "logo.png", "logo.jpg", "logo.jpeg", "logo.gif", "logo.bmp" })
            {
                // With no logo, logoSrc is empty and these references become src="", which the
                // next step removes.
                sustituido = sustituido.Replace($"src=\"{nombreLogo}\"", $"src=\"{logoSrc}\"");
                sustituido = sustituido.Replace($"src='{nombreLogo}'", $"src='{logoSrc}'");
            }

            // Sin logo: quitar las imágenes vacías
            if (string.IsNullOrEmpty(logoSrc))
            {
                // This removes any img tag whose src is empty or contains only whitespace between
                // matching quote characters.
                sustituido = Regex.Replace(sustituido, @"<img[^>]*src\s*=\s*[""']\s*[""'][^>]*>", "", RegexOptions.IgnoreCase);
            }

            // The template was decoded as windows-1252, and the finished text is sent as UTF-8.
            return Content(sustituido, "text/html", System.Text.Encoding.UTF8);
        }
        catch (Exception ex)
        {
            // The trail logged here holds only the steps reached before the exception.
            _logger.LogError(ex, "Error en la vista previa del pedido SDK {Id}. Traza: {Errores}", id, string.Join(" | ", errores));
            return StatusCode(500, new { error = "Error generando la vista previa" });
        }
    }

}
