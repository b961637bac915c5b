/*
 * Produces the HTML print of one sales document. It loads the document and checks the caller
 * against the document's client, then finds a template path through three lookups and a fixed file
 * fallback, reads the template as windows-1252 and fills it. Header values go into {{Name}}
 * tokens, HTML-encoded except the logo data URI, and one {{#Partidas}}…{{/Partidas}} block is
 * repeated for each line using [[Name]] tokens. The collected step list only feeds the warning and
 * error logs, so they show how far a failed request got.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Controllers;

public partial class VentasSDKController : ControllerBase
{
    /// <summary>
    /// Genera la representación impresa (HTML) de un documento de venta a partir de la plantilla configurada,
    /// con los datos del documento, sus partidas y el emisor.
    /// </summary>
    [HttpPost("documentos/{id:long}/reimprimir")]
    public async Task<IActionResult> ReimprimirDocumento(long id)
    {
        // Breadcrumbs for the log messages; they are never sent to the caller.
        var pasos = new List<string>();
        try
        {
            var usuarioId = User.ObtenerUsuarioId();
            using var cn = Db(_connectionString);

            dynamic doc = await CargarDocumentoAsync(cn, id);
            if (doc == null) return NotFound("El documento no existe.");

            // A null user id skips the ownership check entirely; otherwise the document's client
            // id must equal the caller's id or the request gets 403.
            if (usuarioId != null)
            {
                var clienteId = await ClienteDelDocumentoAsync(cn, id);
                if (clienteId != usuarioId.Value) return Forbid();
            }
            pasos.Add($"info ok {doc.SerieFolio}");

            List<dynamic> partidas = await CargarPartidasAsync(cn, id);
            pasos.Add($"lineas={partidas.Count}");

            dynamic emp = await CargarEmisorAsync(cn);
            string nombreEmisor = Txt(emp?.RazonSocial);
            pasos.Add($"emisor rfc={emp?.Rfc} nombre={nombreEmisor}");

            // Lookups run from most to least specific: the document itself, then by type, then the
            // default for type 2. An exception in any of them is recorded as a step and leaves the
            // path null, so the fixed file below still gets a chance.
            string? rutaPlantilla = null;
            try
            {
                rutaPlantilla = await RutaPlantillaDocumentoAsync(cn, id, new[] { 2 });
                if (string.IsNullOrWhiteSpace(rutaPlantilla))
                    rutaPlantilla = await RutaPlantillaPorTipoAsync(cn, 2);
                if (string.IsNullOrWhiteSpace(rutaPlantilla))
                    rutaPlantilla = await RutaPlantillaPredeterminadaAsync(cn, 2);
                pasos.Add("plantilla=" + (rutaPlantilla ?? "(null)"));
            }
            catch (Exception ex) { pasos.Add("plantilla err " + ex.Message); }

            // A configured path that points to a missing file is treated like no path. The
            // fallback is relative to the process working directory.
            if (string.IsNullOrWhiteSpace(rutaPlantilla) || !System.IO.File.Exists(rutaPlantilla))
            {
                rutaPlantilla = System.IO.File.Exists("Plantillas/Ventas/documento.html") ? "Plantillas/Ventas/documento.html" : null;
                pasos.Add("plantilla predeterminada=" + (rutaPlantilla ?? "(no existe)"));
            }

            if (rutaPlantilla == null)
            {
                _logger.LogWarning("Sin plantilla de impresión para documento {Id}. Pasos: {Pasos}", id, string.Join(" | ", pasos));
                return StatusCode(500, new { error = "No se encontró la plantilla de impresión del documento." });
            }

            string html;
            // On .NET, windows-1252 is only available after the code-pages provider is registered.
            // The first read fails until then, and the catch registers the provider and retries. A
            // failure on the retry reaches the outer catch.
            try
            {
                html = await System.IO.File.ReadAllTextAsync(rutaPlantilla, Encoding.GetEncoding("windows-1252"));
            }
            catch
            {
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                html = await System.IO.File.ReadAllTextAsync(rutaPlantilla, Encoding.GetEncoding("windows-1252"));
            }

            decimal subtotal = Dec(doc.Subtotal);
            decimal descuento = Dec(doc.Descuento);
            decimal impuestos = Dec(doc.Impuestos);
            decimal total = Dec(doc.Total);
            decimal retenciones = Dec(doc.Retenciones);

            var (serie, folio) = SplitFolio((string)doc.SerieFolio ?? "");

            var logo = "";
            // The logo is embedded as a data URI so the HTML needs no separate image request. The
            // MIME type is png or gif by extension, and any other extension is labelled jpeg.
            string rutaLogo = (string)emp?.Logo ?? "";
            if (!string.IsNullOrWhiteSpace(rutaLogo) && System.IO.File.Exists(rutaLogo))
            {
                var bytesLogo = System.IO.File.ReadAllBytes(rutaLogo);
                var ext = Path.GetExtension(rutaLogo).ToLowerInvariant().TrimStart('.');
                var mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                logo = "data:image/" + mime + ";base64," + Convert.ToBase64String(bytesLogo);
            }

            var valores = new Dictionary<string, string>
            {
                ["Logo"] = logo,
                ["EmpresaRfc"] = Txt(emp?.Rfc),
                ["EmpresaNombre"] = nombreEmisor,
                ["RazonSocial"] = nombreEmisor,
                ["EmpresaDireccion"] = Txt(emp?.Direccion),
                ["DireccionFiscal"] = Txt(emp?.Direccion),
                ["EmpresaColonia"] = Txt(emp?.Colonia),
                ["EmpresaCiudad"] = Txt(emp?.Ciudad),
                ["EmpresaEstado"] = Txt(emp?.Estado),
                ["EmpresaCP"] = Txt(emp?.CodigoPostal),
                ["EmpresaTelefono"] = Txt(emp?.Telefono),
                ["EmpresaEmail"] = Txt(emp?.Email),
                ["EmpresaWeb"] = Txt(emp?.Web),
                ["EmpresaRegimen"] = Txt(emp?.RegimenFiscal),
                ["Telefono"] = Txt(emp?.Telefono),
                ["ClienteNombre"] = Txt(doc.ClienteNombre),
                ["ClienteRfc"] = Txt(doc.ClienteRfc),
                ["Rfc"] = Txt(doc.ClienteRfc),
                ["Serie"] = serie,
                ["Folio"] = folio,
                ["Fecha"] = Txt(doc.Fecha),
                ["FechaEmision"] = Txt(doc.Fecha),
                ["Vendedor"] = Txt(doc.Vendedor),
                ["Agente"] = Txt(doc.Vendedor),
                ["CondicionesPago"] = Txt(doc.CondicionesPago),
                ["FormaPago"] = Txt(doc.FormaPago),
                ["Moneda"] = Txt(doc.Moneda),
                ["Retenciones"] = retenciones.ToString("N2"),
                ["TotalPiezas"] = partidas.Sum(p => (double)(p.Cantidad ?? 0d)).ToString("N2"),
                ["TotalLetra"] = NumeroALetrasHelper.Convertir(total, Txt(doc.Moneda)),
                ["Subtotal"] = subtotal.ToString("N2"),
                ["Importe"] = subtotal.ToString("N2"),
                ["Impuestos"] = impuestos.ToString("N2"),
                ["Descuento"] = descuento.ToString("N2"),
                ["Total"] = total.ToString("N2"),
                ["Observaciones"] = Txt(doc.Observaciones)
            };

            // Every header token is replaced wherever it appears. Only Logo skips encoding,
            // because a data URI must stay intact inside a src attribute.
            foreach (var kv in valores)
                html = html.Replace("{{" + kv.Key + "}}", kv.Key == "Logo" ? kv.Value : WebUtility.HtmlEncode(kv.Value));

            // The lazy, single-line match takes only the first Partidas block. A second block
            // keeps its markers until the cleanup below.
            var bloque = new Regex(@"\{\{#Partidas\}\}(.*?)\{\{/Partidas\}\}", RegexOptions.Singleline).Match(html);
            if (bloque.Success)
            {
                var filas = new StringBuilder();
                foreach (var p in partidas)
                {
                    decimal cantidad = Dec(p.Cantidad);
                    decimal precio = Dec(p.Precio);
                    decimal descuentoPartida = Dec(p.Descuento);
                    decimal factor = Dec(p.Factor);
                    // Line amount is price times quantity times factor, e.g. 10 × 3 × 1 gives
                    // 30.00. The line discount is printed in its own column and does not enter
                    // this product.
                    var importe = precio * cantidad * factor;
                    string fila = bloque.Groups[1].Value;
                    fila = fila.Replace("[[Descripcion]]", WebUtility.HtmlEncode(Txt(p.Descripcion)));
                    fila = fila.Replace("[[Cantidad]]", cantidad.ToString("N2"));
                    fila = fila.Replace("[[Unidad]]", WebUtility.HtmlEncode(Txt(p.Unidad)));
                    fila = fila.Replace("[[Codigo]]", WebUtility.HtmlEncode(Txt(p.Codigo)));
                    fila = fila.Replace("[[Precio]]", precio.ToString("N2"));
                    fila = fila.Replace("[[Importe]]", importe.ToString("N2"));
                    fila = fila.Replace("[[Descuento]]", descuentoPartida.ToString("N2"));
                    filas.Append(fila);
                }
                html = html.Replace(bloque.Value, filas.ToString());
            }

            // Removes any {{...}} token still left, such as unknown names or extra block markers,
            // so no raw tokens reach the printout.
            html = Regex.Replace(html, @"\{\{[^{}]*\}\}", "");
            // Templates that reference a static logo file get the embedded logo instead. With no
            // logo these become empty src attributes.
            foreach (var ruta in new[] { "logo.png", "logo.jpg", "logo.jpeg", "img/logo.png", "img/logo.jpg" })
            {
                html = html.Replace("src=\"" + ruta + "\"", "src=\"" + logo + "\"");
                html = html.Replace("src='" + ruta + "'", "src='" + logo + "'");
            }
            // With no logo, every img whose src is empty or only whitespace is removed, not only
            // the logo tags rewritten above.
            if (string.IsNullOrWhiteSpace(logo))
                html = Regex.Replace(html, @"<img[^>]*src=[""']\s*[""'][^>]*>", "", RegexOptions.IgnoreCase);

            // The template was decoded from windows-1252, and the result is sent as UTF-8.
            return Content(html, "text/html; charset=utf-8", Encoding.UTF8);
        }
        catch (Exception ex)
        {
            // Any unhandled failure is logged with its steps and the caller gets a generic 500
            // without details.
            _logger.LogError(ex, "Error reimprimiendo documento {Id}. Pasos: {Pasos}", id, string.Join(" | ", pasos));
            return StatusCode(500, new { error = "No se pudo reimprimir el documento." });
        }
    }
}
