/*
 * Turns a stored sales quote into HTML from a Scriban template and, through the PDF converter,
 * into a PDF; it also renders demo previews and a static editable copy of the built-in template.
 * RenderHtmlAsync loads the quote, works out totals, and removes internal note lines and the
 * creator for customer views. It then picks a template source, decodes HTML entities inside {{ }}
 * and rewrites handlebars-style loops before parsing. If parsing or rendering fails, it falls back
 * to the built-in template. GenerarPdfAsync and the preview methods all go through the same config
 * parsing and footer injection. No mutable state is shared: the fields are set once in the
 * constructor and only read afterwards.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Scriban;
using Scriban.Runtime;
using System.Text.Encodings.Web;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    /// <summary>Implementación de <see cref="ICotizacionPdfService"/> (plantilla Scriban + Chromium, entrega PDF).</summary>
    public partial class CotizacionPdfService : ICotizacionPdfService
    {
        /// <summary>Color de marca por defecto, usado si la config no indica otro válido.</summary>
        public const string ColorPredeterminado = "#1e3a8a";

        /// <summary>
        /// Only used to load a quote's header and line items in RenderHtmlAsync.
        /// </summary>
        private readonly ICotizacionesRepository _repo;
        /// <summary>
        /// Read only for the demo company name in the preview model.
        /// </summary>
        private readonly IConfiguration _config;
        private readonly ILogger<CotizacionPdfService> _logger;
        /// <summary>
        /// Serves both the availability flag and the HTML-to-PDF conversion in GenerarPdfAsync.
        /// </summary>
        private readonly IHtmlToPdf _htmlToPdf;
        /// <summary>
        /// Looks up a template by id and resolves the default template for a document type.
        /// </summary>
        private readonly IPlantillaDocService _plantillas;
        /// <summary>
        /// Supplies the issuer name printed in the header of real quotes; the demo model takes it
        /// from configuration instead.
        /// </summary>
        private readonly IEmisorFiscalService _emisor;
        /// <summary>
        /// Gives the logo URL for every rendering path and injects the generated-by footer into
        /// every rendered page.
        /// </summary>
        private readonly ILogoAssetService _logos;

        /// <summary>Plantilla del sistema para la cotización (vista web, impresión y PDF).</summary>
        private const string CotizacionPdfDefaultHtmlTemplate = """
        <!DOCTYPE html>
        <html lang='es'>
        <head>
        <meta charset='utf-8'>
        <title>Cotización {{ folio }}</title>
        <style>
          @page { size: Letter; margin: 14mm; }
          body { font-family: 'Segoe UI', Roboto, Arial, sans-serif; color: #1e293b; font-size: 11pt; margin: 0; background: #fff; padding: 24px; max-width: 820px; margin-left:auto; margin-right:auto; }
          .noprint { text-align:center; margin: 0 0 16px; }
          .noprint button { background:{{ cfg.color }}; color:#fff; border:none; padding:9px 18px; border-radius:6px; font-size:11pt; cursor:pointer; }
          .noprint .hint { display:block; color:#94a3b8; font-size:8.5pt; margin-top:5px; }
          @media print { .noprint { display:none !important; } body { padding:0; max-width:none; } }
          .header { display: flex; justify-content: space-between; align-items: flex-start; border-bottom: 3px solid {{ cfg.color }}; padding-bottom: 14px; margin-bottom: 22px; }
          .brand img { max-height: 64px; }
          .brand .empresa { font-size: 14pt; font-weight: 700; color: {{ cfg.color }}; margin-top: 6px; }
          .brand small { display: block; font-size: 9pt; color: #64748b; }
          .meta { text-align: right; font-size: 10pt; }
          .meta .folio { font-size: 16pt; font-weight: 800; color: #2563eb; }
          .meta .row { margin-top: 4px; }
          .meta .row .label { color: #64748b; margin-right: 6px; }
          .client { background: #f8fafc; border-left: 4px solid #2563eb; padding: 14px 18px; margin-bottom: 22px; }
          .client .titulo { font-size: 9pt; color: #64748b; text-transform: uppercase; letter-spacing: 0.05em; margin-bottom: 4px; }
          .client .nombre { font-size: 13pt; font-weight: 600; color: #b91c1c; }
          .client .empresa { font-size: 10pt; color: #475569; }
          table.partidas { width: 100%; border-collapse: collapse; margin-bottom: 22px; }
          table.partidas thead th { background: {{ cfg.color }}; color: #f8fafc; text-align: left; padding: 10px 12px; font-size: 10pt; font-weight: 600; }
          table.partidas tbody td { padding: 8px 12px; border-bottom: 1px solid #e2e8f0; font-size: 10pt; vertical-align: top; }
          table.partidas tbody tr:nth-child(even) td { background: #f8fafc; }
          .num { text-align: right; }
          .totales { width: 320px; margin-left: auto; }
          .totales .row { display: flex; justify-content: space-between; padding: 6px 12px; font-size: 11pt; }
          .totales .row.subtotal { color: #64748b; }
          .totales .row.total { background: {{ cfg.color }}; color: #fff; font-size: 13pt; font-weight: 700; border-radius: 6px; padding: 12px; margin-top: 8px; }
          .notas { background: #fff7ed; border: 1px solid #fed7aa; border-radius: 6px; padding: 12px 14px; margin: 22px 0; font-size: 10pt; }
          .notas .titulo { font-weight: 700; color: #c2410c; margin-bottom: 4px; }
          .footer { color: #94a3b8; font-size: 9pt; text-align: center; padding-top: 14px; border-top: 1px solid #e2e8f0; margin-top: 24px; }
          .firma { margin-top: 56px; display: flex; justify-content: space-around; font-size: 9pt; color: #475569; }
          .firma .linea { border-top: 1px solid #1e293b; padding-top: 6px; width: 220px; text-align: center; }
        </style>
        </head>
        <body>
          {{ if interactivo }}
          <div class='noprint'>
            <button type='button' id='btnImprimir'>🖨️ Imprimir / Guardar como PDF</button>
            <span class='hint'>Elige <strong>&quot;Guardar como PDF&quot;</strong> como destino.</span>
          </div>
          {{ end }}
          <div class='header'>
            <div class='brand'>
              <img src='{{ logo_url }}' alt='Logo' onerror="this.style.display='none'"/>
              <div class='empresa'>{{ empresa_emisora }}</div>
              <small>{{ cfg.texto_encabezado }}</small>
            </div>
            <div class='meta'>
              <div class='folio'>{{ folio }}</div>
              <div class='row'><span class='label'>Fecha:</span>{{ fecha }}</div>
              {{ if cfg.mostrar_vigencia }}<div class='row'><span class='label'>Vigencia:</span>{{ vigencia_dias }} días</div>{{ end }}
              {{ if creado_por != '' }}<div class='row'><span class='label'>Atiende:</span>{{ creado_por }}</div>{{ end }}
            </div>
          </div>

          <div class='client'>
            <div class='titulo'>Cliente</div>
            <div class='nombre'>{{ cliente }}</div>
            {{ if empresa_cliente != '' }}<div class='empresa'>{{ empresa_cliente }}</div>{{ end }}
          </div>

          <table class='partidas'>
            <thead>
              <tr>
                <th style='width: 4%'>#</th>
                {{ if cfg.mostrar_codigo }}<th style='width: 12%'>Código</th>{{ end }}
                <th>Descripción</th>
                <th class='num' style='width: 8%'>Cant.</th>
                <th class='num' style='width: 14%'>P. Unitario</th>
                {{ if descuento > 0 }}<th class='num' style='width: 9%'>Desc.</th>{{ end }}
                <th class='num' style='width: 14%'>Subtotal</th>
              </tr>
            </thead>
            <tbody>
              {{ for p in partidas }}
              <tr>
                <td>{{ p.fila }}</td>
                {{ if cfg.mostrar_codigo }}<td>{{ p.codigo }}</td>{{ end }}
                <td>{{ p.descripcion }}{{ if p.comentario }}<div style='font-size:0.85em;color:#666;font-style:italic;margin-top:2px'>{{ p.comentario }}</div>{{ end }}</td>
                <td class='num'>{{ p.cantidad | math.format '0.##' }}</td>
                <td class='num'>${{ p.precio_unitario | math.format 'N2' }}</td>
                {{ if descuento > 0 }}<td class='num'>{{ if p.descuento_pct > 0 }}{{ p.descuento_pct | math.format '0.##' }}%{{ else }}—{{ end }}</td>{{ end }}
                <td class='num'>${{ p.subtotal | math.format 'N2' }}</td>
              </tr>
              {{ end }}
            </tbody>
          </table>

          <div class='totales'>
            <div class='row subtotal'><span>Subtotal:</span><span>${{ subtotal | math.format 'N2' }}</span></div>
            {{ if descuento > 0 }}<div class='row subtotal'><span>Descuento:</span><span>-${{ descuento | math.format 'N2' }}</span></div>{{ end }}
            <div class='row subtotal'><span>IVA:</span><span>${{ iva | math.format 'N2' }}</span></div>
            <div class='row total'><span>TOTAL MXN:</span><span>${{ total | math.format 'N2' }}</span></div>
          </div>

          {{ if cfg.mostrar_notas && notas != '' }}
          <div class='notas'>
            <div class='titulo'>Notas / Términos</div>
            <div>{{ notas }}</div>
          </div>
          {{ end }}

          {{ if cfg.texto_condiciones != '' }}
          <div class='notas' style='background:#f0f9ff;border-color:#bae6fd'>
            <div class='titulo' style='color:#0369a1'>Condiciones</div>
            <div>{{ cfg.texto_condiciones }}</div>
          </div>
          {{ end }}

          <div class='firma'>
            <div class='linea'>Firma del cliente</div>
            <div class='linea'>Firma del proveedor</div>
          </div>

          {{ if puede_responder }}
          <div class='noprint' id='respBox' style='text-align:center; margin:28px 0; padding:18px; background:#f0fdf4; border:1px solid #bbf7d0; border-radius:10px;'>
            <div style='font-size:11pt; color:#166534; margin-bottom:12px;'>¿Aceptas esta cotización?</div>
            <div style='max-width:360px; margin:0 auto 14px; text-align:left;'>
              <input id='respNombre' placeholder='Tu nombre completo' maxlength='160' style='width:100%; padding:9px 11px; border:1px solid #bbf7d0; border-radius:8px; font-size:11pt; margin-bottom:8px; box-sizing:border-box;'>
              <label style='display:flex; align-items:flex-start; gap:8px; font-size:9.5pt; color:#166534; cursor:pointer;'>
                <input type='checkbox' id='respAcepto' style='margin-top:3px;'>
                <span>Confirmo que soy la persona autorizada y <b>acepto</b> esta cotización por el importe indicado.</span>
              </label>
            </div>
            <button type='button' id='btnAceptar' style='background:#16a34a; color:#fff; border:none; padding:11px 26px; border-radius:8px; font-size:12pt; cursor:pointer; margin:0 6px;'>✓ Aceptar cotización</button>
            <button type='button' id='btnRechazar' style='background:#fff; color:#b91c1c; border:1px solid #fca5a5; padding:11px 22px; border-radius:8px; font-size:12pt; cursor:pointer; margin:0 6px;'>✗ Rechazar</button>
            <div id='respMsg' style='margin-top:12px; font-size:10pt;'></div>
          </div>
          {{ end }}
          {{ if estatus == 'ACEPTADA' }}<div class='noprint' style='text-align:center; margin:24px 0; color:#166534; font-weight:600;'><span style='background:#dcfce7; padding:8px 18px; border-radius:8px;'>✓ Cotización aceptada. ¡Gracias!</span></div>{{ end }}
          {{ if estatus == 'RECHAZADA' }}<div class='noprint' style='text-align:center; margin:24px 0; color:#991b1b;'><span style='background:#fee2e2; padding:8px 18px; border-radius:8px;'>Cotización rechazada.</span></div>{{ end }}

          {{ if cfg.texto_pie != '' }}<div class='footer'>{{ cfg.texto_pie }}</div>{{ end }}
          {{ if interactivo }}<script nonce='{{ nonce }}'>window.addEventListener('load',function(){setTimeout(function(){try{window.print();}catch(e){}},350);});var _bi=document.getElementById('btnImprimir');if(_bi){_bi.addEventListener('click',function(){window.print();});}</script>{{ end }}
          {{ if puede_responder }}<script nonce='{{ nonce }}'>
            document.getElementById('btnAceptar').addEventListener('click',function(){responder('aceptar');});
            document.getElementById('btnRechazar').addEventListener('click',function(){responder('rechazar');});
            async function responder(accion){
              var nombre=(document.getElementById('respNombre')||{}).value||'';
              var acepto=!!(document.getElementById('respAcepto')||{}).checked;
              var msg=document.getElementById('respMsg');
              if(accion==='aceptar'){
                if(!nombre.trim()){ msg.textContent='Escribe tu nombre para aceptar.'; return; }
                if(!acepto){ msg.textContent='Marca la casilla de aceptación.'; return; }
              }
              if(accion==='rechazar' && !confirm('¿Rechazar la cotización?')) return;
              msg.textContent='Enviando...';
              try{
                var r=await fetch('/cot/{{ hash_publico }}/responder',{method:'POST',headers:{'Content-Type':'application/json'},body:JSON.stringify({accion:accion,nombre:nombre,consentimiento:acepto})});
                var d=await r.json();
                if(d.ok){ document.getElementById('respBox').innerHTML='<div style=\'color:#166534;font-size:12pt;\'>'+(accion==='aceptar'?'✓ ¡Cotización aceptada! Gracias.':'Cotización rechazada.')+'</div>'; }
                else { msg.textContent = d.error||'No se pudo registrar la respuesta.'; }
              }catch(e){ msg.textContent='Error de red.'; }
            }
          </script>{{ end }}
        </body>
        </html>
        """;

        /// <summary>
        /// Stores the injected services as they are, without checks; every public method relies on
        /// all seven being set.
        /// </summary>
        public CotizacionPdfService(ICotizacionesRepository repo, IConfiguration config, ILogger<CotizacionPdfService> logger, IHtmlToPdf htmlToPdf, IPlantillaDocService plantillas, IEmisorFiscalService emisor, ILogoAssetService logos)
        {
            _repo = repo;
            _config = config;
            _logger = logger;
            _htmlToPdf = htmlToPdf;
            _plantillas = plantillas;
            _emisor = emisor;
            _logos = logos;
        }

        /// <summary>Disponibilidad del PDF del servidor (Chromium del servidor). True cuando hay Chrome/Edge en
        /// la PC del servidor.</summary>
        public bool PdfServidorDisponible => _htmlToPdf.ServidorDisponible;

        /// <summary>
        /// Renderiza la cotización y la entrega lista para imprimir/guardar como PDF en el navegador.
        /// <paramref name="interactivo"/> añade la barra "Imprimir / Guardar PDF" y la llamada a
        /// <c>window.print()</c>. Resuelve plantilla → predeterminada → plantilla del sistema.
        /// </summary>
        public async Task<string?> RenderHtmlAsync(int idCotizacion, bool interactivo = false, string? hashPublico = null, string? nonce = null, bool vistaCliente = false)
        {
            // A missing quote ends the method with null, which GenerarPdfAsync passes on as "no
            // PDF".
            var detalle = await _repo.GetDetalleAsync(idCotizacion, null);
            if (detalle == null) return null;
            var cab = detalle.Cabecera;

            // ¿Puede responder el cliente (Aceptar/Rechazar) desde esta página? Sólo sin decisión previa, y
            // únicamente cuando hay hash público (el cliente llegó con su enlace único).
            bool puedeResponder = !string.IsNullOrEmpty(hashPublico)
                && cab.Estatus != Enums.CotizacionEstatus.Borrador
                && cab.Estatus != Enums.CotizacionEstatus.Aceptada
                && cab.Estatus != Enums.CotizacionEstatus.Rechazada;

            // Totales: si la cabecera ya los tiene (calculados al grabar), usa esos; si no, suma partidas.
            decimal subtotal = cab.Subtotal > 0 ? cab.Subtotal : detalle.Partidas.Sum(p => p.Subtotal);
            // Each header total is trusted only when positive; zero or a negative value falls back
            // to summing the matching line amounts.
            decimal iva = cab.IvaTotal > 0 ? cab.IvaTotal : detalle.Partidas.Sum(p => p.IvaImporte);
            decimal descuento = cab.DescuentoTotal > 0 ? cab.DescuentoTotal : detalle.Partidas.Sum(p => p.DescuentoImporte);
            // When no tax was found but there is a subtotal, tax is rebuilt per line: a non-zero
            // stored line amount wins; otherwise subtotal times rate. A rate above 1 is read as a
            // percentage, so 16 becomes 0.16 while 0.16 stays 0.16. For example, a line subtotal
            // of 700 at 16 gives 112.00, rounded to two places with midpoints away from zero.
            if (iva <= 0 && subtotal > 0)
                iva = detalle.Partidas.Sum(p => p.IvaImporte != 0 ? p.IvaImporte : Math.Round(p.Subtotal * (p.IvaPorcentaje > 1 ? p.IvaPorcentaje / 100m : p.IvaPorcentaje), 2, MidpointRounding.AwayFromZero));
            // The stored total counts only when it is positive and not below the net subtotal;
            // otherwise it is net subtotal plus tax, e.g. 1250 + 200 = 1450. The next line adds
            // the discount back so the template's Subtotal row is gross, e.g. net 1150 with
            // discount 100 shows 1250 and then -100.
            decimal total = cab.ImporteTotal >= subtotal && cab.ImporteTotal > 0 ? cab.ImporteTotal : subtotal + iva;
            decimal subtotalBruto = subtotal + descuento;

            // En la vista del cliente se quitan las líneas internas marcadas, para que la cotización enviada al
            // cliente no muestre datos que sólo son de uso interno.
            bool vistaPublica = vistaCliente || !string.IsNullOrEmpty(hashPublico);
            // Null notes become empty, so the template's notes block is skipped.
            string notas = cab.NotasAdicionales ?? "";
            // Line endings are unified to LF first so CRLF text splits cleanly. Lines whose text
            // after leading whitespace starts with the marker are dropped. Any hash makes the view
            // public even when vistaCliente is false, so customer links always get the filtered
            // notes and no creator name.
            if (vistaPublica && notas.Length > 0)
                notas = string.Join("\n", notas.Replace("\r\n", "\n").Split('\n').Where(l => !l.TrimStart().StartsWith(MensajesConstructorCotizaciones.MarcadorClienteIni)));

            // Plantilla: resuelve la explícitamente asociada (si es de cotización); si no, la predeterminada.
            DocPlantilla? plantilla = null;
            // An explicitly linked template is tried first.
            if (cab.IdPlantilla.HasValue)
            {
                plantilla = await _plantillas.GetAsync(cab.IdPlantilla.Value);
                // A template of another document type is discarded, so the default for quotes is
                // used instead.
                if (plantilla != null && !string.Equals(plantilla.TipoDocumento, Enums.TipoDocumento.Cotizacion, StringComparison.OrdinalIgnoreCase)) plantilla = null; // guarda defensiva del tipo
            }
            // The default may also be null; the source selection below then reads the file on disk
            // or the built-in template.
            if (plantilla == null) plantilla = await _plantillas.ResolverPredeterminadaAsync(Enums.TipoDocumento.Cotizacion);

            // La config del Asistente sólo aplica a plantillas de componentes web.
            object cfg = ParseConfig(plantilla != null && plantilla.Modo == Enums.ModoPlantillaDoc.ComponentesWeb ? plantilla.ConfigJSON : null);

            // An absent hash becomes empty text. It only appears inside the response block, which
            // puedeResponder already limits to requests that carry a hash.
            string hashCfg = hashPublico ?? "";
            // The nonce is passed through only if it is non-empty and uses only letters, digits
            // and + / = _ -; any other value becomes empty, so nothing else is written into the
            // script nonce attribute.
            string nonceCfg = System.Text.RegularExpressions.Regex.IsMatch(nonce ?? "", @"^[A-Za-z0-9+/=_-]+$") ? nonce! : "";
            // The issuer name is HTML-encoded below like every other free text in the model.
            var emisor = await _emisor.ObtenerAsync();
            // Texts are HTML-encoded here because the templates print values as they are. Notes
            // are encoded first and only then get <br>, so the inserted breaks are the only
            // markup. The folio falls back to COT plus the id padded to four digits, e.g. id 7
            // gives COT-0007. Line discounts are multiplied by 100 for display, so 0.1 shows as
            // 10%. Line subtotals are shown gross (subtotal plus discount amount), with the net
            // value in subtotal_neto.
            var model = new
            {
                cfg,
                interactivo,
                puede_responder = puedeResponder,
                hash_publico = hashCfg,
                nonce = nonceCfg,
                estatus = cab.Estatus ?? "",
                empresa_emisora = H(emisor.Nombre),
                logo_url = _logos.EmpresaLogo(),
                folio = H(cab.FolioWeb ?? $"COT-{cab.IdCotizacion:0000}"),
                fecha = cab.FechaCreacion.ToString("dd/MM/yyyy"),
                vigencia_dias = cab.VigenciaDias,
                cliente = H(cab.ProspectoNombre),
                empresa_cliente = H(cab.ProspectoEmpresa),
                creado_por = vistaPublica ? "" : H(cab.CreadoPor),
                notas = H(notas).Replace("\n", "<br>"),
                subtotal = subtotalBruto,
                subtotal_neto = subtotal,
                descuento,
                iva,
                total,
                partidas = detalle.Partidas.Select((p, i) => new
                {
                    fila = i + 1,
                    codigo = H(p.CodigoProducto),
                    descripcion = H(p.Descripcion),
                    cantidad = p.Cantidad,
                    precio_unitario = p.PrecioUnitario,
                    descuento_pct = p.DescuentoPorcentaje * 100m,
                    descuento_importe = p.DescuentoImporte,
                    subtotal = p.Subtotal + p.DescuentoImporte,
                    subtotal_neto = p.Subtotal,
                    comentario = H(p.Comentario)
                }).ToList()
            };

            // Custom HTML is used only in HtmlScriban mode with non-blank content. ComponentesWeb
            // mode uses the built-in template together with the parsed config. Every other case,
            // including no template at all, goes to the file on disk or the built-in template.
            // Outside ComponentesWeb, cfg always holds the defaults.
            string fuente;
            if (plantilla != null && plantilla.Modo == Enums.ModoPlantillaDoc.HtmlScriban && !string.IsNullOrWhiteSpace(plantilla.HtmlScriban))
                fuente = plantilla.HtmlScriban;
            else if (plantilla != null && plantilla.Modo == Enums.ModoPlantillaDoc.ComponentesWeb)
                fuente = CotizacionPdfDefaultHtmlTemplate;
            else
                fuente = await CargarPlantillaPdfAsync();
            // Entities are decoded before the loop rewrite, so an each tag whose pipes or symbols
            // were stored as entities still matches the loop pattern.
            fuente = NormalizarPlantillaParaScriban(DecodificarExpresiones(fuente));

            // The source has to be parsed before rendering; parse errors are only reported through
            // HasErrors and Messages.
            var templatePdf = Template.Parse(fuente);
            if (templatePdf.HasErrors)
            {
                // The parse messages are logged, and the quote is still rendered with the built-in
                // template rather than failing.
                _logger.LogError("Error plantilla PDF: {Errors}. Se usa la plantilla del sistema.", string.Join("; ", templatePdf.Messages));
                templatePdf = Template.Parse(CotizacionPdfDefaultHtmlTemplate);
                // Null here means even the built-in template failed to parse; callers treat it
                // like a missing quote.
                if (templatePdf.HasErrors) return null;
            }
            try
            {
                // The renderer member => member.Name keeps the model's snake_case property names
                // exactly as written, matching the names used in the templates.
                return _logos.InyectarPieGeneradoPor(
                    await templatePdf.RenderAsync(model, member => member.Name));
            }
            catch (Exception exRender)
            {
                // A runtime failure in a custom template is retried once with the built-in
                // template and the same model; an error in that second render is not caught here.
                _logger.LogError(exRender, "RenderAsync PDF — error. Se usa la plantilla del sistema.");
                var tplFallback = Template.Parse(CotizacionPdfDefaultHtmlTemplate);
                if (tplFallback.HasErrors) return null;
                return _logos.InyectarPieGeneradoPor(
                    await tplFallback.RenderAsync(model, member => member.Name));
            }

            // Null becomes empty before encoding, so every encoded field is a string and never
            // null.
            static string H(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");
        }

        /// <summary>Genera el PDF binario (abre Chromium headless vía CLI).</summary>
        public async Task<byte[]?> GenerarPdfAsync(int idCotizacion, bool vistaCliente = false)
        {
            // Always non-interactive and without a hash, so the PDF has no print bar, response box
            // or scripts. vistaCliente alone decides whether internal note lines and the creator
            // are removed.
            var html = await RenderHtmlAsync(idCotizacion, vistaCliente: vistaCliente);
            if (string.IsNullOrEmpty(html)) return null;
            // Letter size with 14 mm top and bottom and 12 mm side margins; these options are
            // passed to the converter together with the template's own @page rule.
            return await _htmlToPdf.RenderAsync(html, new PdfOpciones { Formato = "Letter", MargenTop = "14mm", MargenBottom = "14mm", MargenLeft = "12mm", MargenRight = "12mm", Etiqueta = "Cotización" });
        }

        /// <summary>Lee la config del Asistente (color, columnas visibles y textos) ya codificada para HTML.</summary>
        private object ParseConfig(string? configJson)
        {
            // These defaults survive when the JSON is absent or invalid, or when a key is missing
            // or has the wrong type.
            string color = ColorPredeterminado;
            bool mostrarCodigo = true;
            bool mostrarNotas = true;
            bool mostrarVigencia = true;
            string encabezado = "", condiciones = "", pie = "";
            if (!string.IsNullOrWhiteSpace(configJson))
            {
                try
                {
                    // A parse error jumps to the catch before any assignment. A root that is not
                    // an object, such as an array, makes TryGetProperty throw on the first lookup,
                    // so all defaults are kept in both cases.
                    using var doc = JsonDocument.Parse(configJson);
                    var r = doc.RootElement;
                    // Only JSON strings count; a number under "color" keeps the default.
                    string? S(string k) => r.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
                    // Only JSON true or false count, so the string "true" or the number 1 keeps
                    // the given default.
                    bool B(string k, bool def) => r.TryGetProperty(k, out var v) && (v.ValueKind == JsonValueKind.True || v.ValueKind == JsonValueKind.False) ? v.GetBoolean() : def;
                    color = S("color") ?? color;
                    mostrarCodigo = B("mostrar_codigo", true);
                    mostrarNotas = B("mostrar_notas", true);
                    mostrarVigencia = B("mostrar_vigencia", true);
                    encabezado = S("texto_encabezado") ?? encabezado;
                    // Missing condition and footer texts become empty, which makes the template
                    // skip those blocks.
                    condiciones = S("texto_condiciones") ?? "";
                    pie = S("texto_pie") ?? "";
                }
                catch (Exception ex) { _logger.LogWarning(ex, "ParseConfig: JSON inválido"); }
            }
            // The color is checked and the texts are encoded here, once, so the template can print
            // cfg values as they are.
            return new
            {
                color = Color(color),
                mostrar_codigo = mostrarCodigo,
                mostrar_notas = mostrarNotas,
                mostrar_vigencia = mostrarVigencia,
                texto_encabezado = H(encabezado),
                texto_condiciones = HBr(condiciones),
                texto_pie = H(pie)
            };

            static string H(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");
            // CRLF is replaced before LF, so a Windows line break becomes one <br> and not two.
            static string HBr(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "").Replace("\r\n", "<br>").Replace("\n", "<br>");
        }

        /// <summary>Sólo admite colores hex (van a CSS); cualquier otro valor cae al color predeterminado.</summary>
        private static string Color(string? c)
        {
            // Null becomes empty and surrounding spaces are dropped, so " #fff " is accepted as
            // #fff.
            c = (c ?? "").Trim();
            // Only # followed by exactly 3 or 6 hex digits passes; "red", "#12345" or "#1234567"
            // fall back to the default color.
            if (!System.Text.RegularExpressions.Regex.IsMatch(c, @"^#(?:[0-9a-fA-F]{3}|[0-9a-fA-F]{6})$"))
                return ColorPredeterminado;
            return c;
        }

        /// <summary>
        /// Renderiza la plantilla del sistema con datos de ejemplo y la config indicada.
        /// </summary>
        public string PreviewHtml(string? configJson)
        {
            // Always uses the built-in template, so only the config changes between previews.
            var t = Template.Parse(CotizacionPdfDefaultHtmlTemplate);
            if (t.HasErrors) return "<p>Error en la plantilla.</p>";
            // Runtime errors come back as a small HTML message with the exception text encoded,
            // and are not thrown to the caller.
            try { return _logos.InyectarPieGeneradoPor(t.Render(ModelDemoPreview(ParseConfig(configJson)), member => member.Name)); }
            catch (Exception ex) { return $"<p style='color:#c40000;font-family:sans-serif'>Error al renderizar: {System.Net.WebUtility.HtmlEncode(ex.Message)}</p>"; }
        }

        /// <summary>
        /// Renderiza una <b>plantilla HTML propia</b> con datos demo. Tolera expresiones escapadas como HTML
        /// dentro de <c>{{ }}</c> y bucles estilo <c>{{#each x as |y|}}</c>; sólo entonces parsea como Scriban.
        /// </summary>
        public string PreviewHtmlTemplate(string? htmlTemplate)
        {
            // Null input becomes empty text; it goes through the same decoding and loop rewrite as
            // RenderHtmlAsync, so a template that previews correctly also parses the same way for
            // real quotes.
            var fuente = NormalizarPlantillaParaScriban(DecodificarExpresiones(htmlTemplate ?? ""));
            var t = Template.Parse(fuente);
            // The parse messages are encoded and returned as HTML, so the designer shows them in
            // place of the preview.
            if (t.HasErrors)
                return $"<p style='color:#9a2a2a;font-family:monospace;font-size:12px'>Error en la plantilla: {System.Net.WebUtility.HtmlEncode(string.Join("; ", t.Messages))}</p>";
            // Custom templates are previewed with default config only, because no config JSON is
            // passed here.
            try { return _logos.InyectarPieGeneradoPor(t.Render(ModelDemoPreview(ParseConfig(null)), member => member.Name)); }
            catch (Exception ex) { return $"<p style='color:#c40000;font-family:sans-serif;padding:12px'>Error al renderizar: {System.Net.WebUtility.HtmlEncode(ex.Message)}</p>"; }
        }

        /// <summary>
        /// Convierte bucles estilo handlebars (<c>{{#each coleccion as |alias|}} … {{/each}}</c>) a la sintaxis
        /// de Scriban (<c>{{ for alias in coleccion }} … {{ end }}</c>).
        /// </summary>
        private static string NormalizarPlantillaParaScriban(string html)
        {
            // Text without an each tag is returned unchanged, without running the regex.
            if (string.IsNullOrEmpty(html) || html.IndexOf("{{#each", StringComparison.OrdinalIgnoreCase) < 0) return html;

            // Group 1 is the collection (a letter or underscore, then word characters, dots or
            // brackets), group 2 the alias between optional pipes, group 3 trailing spaces that
            // are kept, and group 4 the body up to the nearest closing tag. For example, {{#each
            // partidas as |p|}}…{{/each}} becomes {{ for p in partidas }}…{{ end }}.
            return System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*#each\s+([A-Za-z_][\w.\[\]]*)\s+as\s+\|?([^|}]+)\|?(\s*)\}\}([\s\S]*?)\{\{\s*/each\s*\}\}",
                m => "{{ for " + m.Groups[2].Value.Trim() + " in " + m.Groups[1].Value + m.Groups[3].Value + " }}" + m.Groups[4].Value + "{{ end }}",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }

        /// <summary>Decodifica las entidades HTML que un editor haya dejado dentro de las expresiones <c>{{ }}</c>.</summary>
        private static string DecodificarExpresiones(string html)
        {
            // Returns early when there is no {{, so plain HTML is never touched.
            if (string.IsNullOrEmpty(html) || html.IndexOf("{{", StringComparison.Ordinal) < 0) return html;

            // Only the text between {{ and the nearest }} is decoded, e.g. {{ if descuento &gt; 0
            // }} becomes {{ if descuento > 0 }}; entities in the surrounding markup stay encoded.
            return System.Text.RegularExpressions.Regex.Replace(html, @"\{\{([\s\S]*?)\}\}",
                m => "{{" + System.Net.WebUtility.HtmlDecode(m.Groups[1].Value) + "}}");
        }

        /// <summary>Aplica el color y los textos de la config a la plantilla del sistema y sustituye la tabla de
        /// partidas por una de ejemplo, para editarla en el Diseñador. Es asignación directa y no cambia el diseño.</summary>
        public string HtmlEditableAsistida(string? configJson)
        {
            // Reads only the color, the three texts and the code-column flag; the other display
            // flags have no effect here.
            string color = ColorPredeterminado, encabezado = "", condiciones = "", pie = "";
            bool mostrarCodigo = true;
            // Invalid JSON is logged and the defaults are kept, as in ParseConfig.
            if (!string.IsNullOrWhiteSpace(configJson))
            {
                try
                {
                    using var doc = JsonDocument.Parse(configJson);
                    var r = doc.RootElement;
                    string? S(string k) => r.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
                    color = S("color") ?? color;
                    encabezado = S("texto_encabezado") ?? encabezado;
                    condiciones = S("texto_condiciones") ?? "";
                    pie = S("texto_pie") ?? "";
                    // Only an explicit JSON false hides the code column; a missing key or any
                    // other value keeps it.
                    if (r.TryGetProperty("mostrar_codigo", out var mc) && mc.ValueKind == JsonValueKind.False) mostrarCodigo = false;
                }
                catch (Exception ex) { _logger.LogWarning(ex, "HtmlEditableAsistida: JSON inválido"); }
            }
            // Color: sólo hex (va a CSS). Los textos se codifican para HTML; <br> preserva saltos en condiciones.
            color = Color(color);
            // Encoding happens before insertion because these values are written straight into the
            // HTML, with no later encoding step.
            encabezado = System.Net.WebUtility.HtmlEncode(encabezado);
            condiciones = System.Net.WebUtility.HtmlEncode(condiciones).Replace("\r\n", "<br>").Replace("\n", "<br>");
            pie = System.Net.WebUtility.HtmlEncode(pie);

            string html = CotizacionPdfDefaultHtmlTemplate;
            // A match evaluator is used so that $ signs in the inserted texts are taken as plain
            // text and not as regex substitution references.
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*cfg\.color\s*\}\}", _ => color);
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*cfg\.texto_encabezado\s*\}\}", _ => encabezado);
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*cfg\.texto_condiciones\s*\}\}", _ => condiciones);
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*cfg\.texto_pie\s*\}\}", _ => pie);
            // A null logo URL becomes empty, so the image tag keeps an empty src and its onerror
            // handler hides it.
            string logo = _logos.EmpresaLogo() ?? "";
            // Only these placeholders are replaced; every other {{ }} tag, including the if
            // blocks, stays in the returned HTML.
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\{\{\s*logo_url\s*\}\}", _ => logo);

            // Tabla de partidas de ejemplo, con o sin la columna de código.
            string encabezadoCodigo = mostrarCodigo ? "<th style='width: 12%'>Código</th>" : "";
            // A fixed sample row that matches the first demo item, built with or without its code
            // cell to line up with the header.
            string celdaCodigo = mostrarCodigo ? "<td>PRD-HW0258</td>" : "";
            string tablaSafe = "<table class='partidas'><thead><tr><th style='width: 4%'>#</th>" + encabezadoCodigo
                + "<th>Descripción</th><th class='num' style='width: 8%'>Cant.</th><th class='num' style='width: 14%'>P. Unitario</th><th class='num' style='width: 14%'>Subtotal</th></tr></thead><tbody><tr><td>1</td>" + celdaCodigo
                + "<td>Playera polo MXL - Azul / XL</td><td class='num'>2</td><td class='num'>$350.00</td><td class='num'>$700.00</td></tr></tbody></table>";
            // Replaces everything from the first table of class partidas to the first closing
            // table tag, including its loop, with the sample table; case is ignored.
            html = System.Text.RegularExpressions.Regex.Replace(html, @"<table class='partidas'>[\s\S]*?</table>", _ => tablaSafe,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // The result is the template's HTML with the config applied and the sample table, not
            // a rendered quote.
            return html;
        }

        /// <summary>
        /// Modelo demo para las vistas previas: da un valor de ejemplo a cada variable de la plantilla para que
        /// se muestre texto legible en vez de las etiquetas <c>{{ }}</c> en crudo.
        /// </summary>
        private object ModelDemoPreview(object? cfg) => new
        {
            cfg,
            interactivo = false,
            puede_responder = false,
            hash_publico = "",
            estatus = Enums.CotizacionEstatus.Enviada,
            empresa_emisora = System.Net.WebUtility.HtmlEncode(_config["Empresa:Nombre"] ?? "Empresa Demo"),
            logo_url = _logos.EmpresaLogo(),
            folio = "COT-0001",
            fecha = DateTime.Now.ToString("dd/MM/yyyy"),
            vigencia_dias = 15,
            cliente = "Juan Pérez",
            empresa_cliente = "La Empresa Demo S.A. de C.V.",
            creado_por = "Vendedor Demo",
            notas = "Precios sujetos a cambio sin previo aviso.",
            subtotal = 1250m,
            subtotal_neto = 1250m,
            iva = 200m,
            total = 1450m,
            partidas = new[]
            {
                new { fila = 1, codigo = "PRD-HW0258", descripcion = "Playera polo MXL - Azul / XL", cantidad = 2m, precio_unitario = 350m, subtotal = 700m, comentario = "Bordado del logotipo incluido" },
                new { fila = 2, codigo = "PRD-HW0301", descripcion = "Gorra bordada - Negro", cantidad = 1m, precio_unitario = 550m, subtotal = 550m, comentario = "" }
            }
        };

        /// <summary>Lee la plantilla de cotización desde disco si existe; si no, o si falla la lectura, usa la del sistema.</summary>
        private async Task<string> CargarPlantillaPdfAsync()
        {
            // A relative path, so the file is looked up from the process's current working
            // directory.
            string ruta = "Plantillas/cotizacion-pdf.html";
            // A missing file goes straight to the built-in template without logging.
            if (System.IO.File.Exists(ruta))
            {
                try
                {
                    return await System.IO.File.ReadAllTextAsync(ruta, default);
                }
                catch (Exception ex)
                {
                    // A file that exists but cannot be read is logged and the built-in template is
                    // used, so rendering never fails because of this file.
                    _logger.LogWarning(ex, "No se pudo leer la plantilla de cotización; se usa la del sistema.");
                }
            }
            // Reached when the file is missing or reading it failed.
            return CotizacionPdfDefaultHtmlTemplate;
        }
    }
}
