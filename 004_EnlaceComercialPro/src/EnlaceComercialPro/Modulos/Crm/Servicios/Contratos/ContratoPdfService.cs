/*
 * Produces a contract's HTML and PDF from a Scriban template. RenderHtmlAsync loads the contract
 * detail and the issuer catalog, merges the catalog's issuer data with the contract's own copy,
 * builds the numbered clause HTML with placeholder substitution, and renders the template with
 * values escaped beforehand. TryGenerarPdfAsync reuses that HTML in passive mode and hands it to
 * IHtmlToPdf with Letter page settings. AnexarConstancia takes an HTML string already produced and
 * inserts a signatures table and the distinct document hashes before its closing body tag. Nothing
 * is cached: the template file, the contract and the issuer data are read again on every render.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Scriban;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;

/// <summary>
/// Renderiza el PDF de un contrato del CRM. Compone la plantilla Scriban (archivo en disco
/// o, en su defecto, la interna) con los datos del contrato
/// (<see cref="IContratosService.GetDetalleAsync"/>) y los convierte a PDF con Chromium
/// compartido (<see cref="IHtmlToPdf"/>). Es el único punto que une
/// plantilla + datos + generador; deja el HTML a la vista
/// (<see cref="RenderHtmlAsync"/>) o el binario (<see cref="TryGenerarPdfAsync"/>).
/// </summary>
public class ContratoPdfService : IContratoPdfService
{
    // Formateador de importes y fechas: cultura fija al español sin importar el hilo.
    private static readonly CultureInfo CulturaEsMx = new("es-MX");

    // Ruta de la plantilla editable; si no existe o no se puede leer se usa la interna.
    private const string RutaPlantilla = "Contratos/Templates/ContratoPdf.scriban-html";

    /// <summary>
    /// Fallback template, used whenever the editable file is missing or unreadable. Scriban writes
    /// values as given, so every text field the model passes in is escaped beforehand, and
    /// clausulas_html and alcance_legal go in verbatim as ready-made markup. An empty string makes
    /// the optional rows disappear through the `!= ''` tests. With interactivo true the page shows
    /// a print button and calls window.print() 350 ms after load; the print media query hides the
    /// button bar on paper.
    /// </summary>
    private const string PlantillaInterna =
        "<!DOCTYPE html><html lang='es'><head><meta charset='utf-8'>\n" +
        "<style>\n" +
        "  @page { size: Letter; margin: 16mm; }\n" +
        "  * { box-sizing: border-box; }\n" +
        "  body { font-family: 'Georgia','Times New Roman',serif; color:#1a1a1a; font-size:11pt; line-height:1.55; margin:0; padding:24px; max-width:800px; margin-left:auto; margin-right:auto; }\n" +
        "  .noprint { text-align:center; margin:0 0 18px; }\n" +
        "  .noprint button { background:#1e3a8a; color:#fff; border:none; padding:9px 18px; border-radius:6px; font-size:11pt; cursor:pointer; font-family:Arial,sans-serif; }\n" +
        "  .noprint .hint { display:block; color:#888; font-size:8.5pt; font-family:Arial,sans-serif; margin-top:5px; }\n" +
        "  @media print { .noprint { display:none !important; } body { padding:0; max-width:none; } }\n" +
        "  .doc-head { text-align:center; border-bottom:2px solid #1e3a8a; padding-bottom:10px; margin-bottom:18px; }\n" +
        "  .doc-head .tipo { font-size:15pt; font-weight:bold; letter-spacing:.5px; text-transform:uppercase; color:#1e3a8a; }\n" +
        "  .doc-head .num { font-size:9.5pt; color:#555; margin-top:3px; font-family:Arial,sans-serif; }\n" +
        "  .objeto { font-style:italic; color:#333; text-align:center; margin:6px 0 16px; }\n" +
        "  .partes { display:flex; gap:14px; margin:14px 0 20px; }\n" +
        "  .parte { flex:1; border:1px solid #cbd5e1; border-radius:6px; padding:10px 12px; font-size:9.5pt; font-family:Arial,sans-serif; }\n" +
        "  .parte .rol { font-weight:bold; text-transform:uppercase; font-size:8.5pt; letter-spacing:.5px; margin-bottom:4px; }\n" +
        "  .parte.emisor .rol { color:#047857; }\n" +
        "  .parte.cliente .rol { color:#1d4ed8; }\n" +
        "  .parte .rs { font-weight:bold; font-size:10.5pt; }\n" +
        "  .parte .dato { color:#444; }\n" +
        "  .proemio { text-align:justify; margin:10px 0 16px; }\n" +
        "  .seccion-tit { font-weight:bold; text-transform:uppercase; font-size:10.5pt; color:#1e3a8a; border-bottom:1px solid #e2e8f0; padding-bottom:3px; margin:20px 0 10px; letter-spacing:.5px; }\n" +
        "  .clausula { margin-bottom:12px; text-align:justify; }\n" +
        "  .cl-titulo { font-weight:bold; }\n" +
        "  .cl-cuerpo { margin-top:2px; }\n" +
        "  .alcance { text-align:justify; }\n" +
        "  .firmas { display:flex; gap:40px; margin-top:48px; page-break-inside:avoid; }\n" +
        "  .firma { flex:1; text-align:center; }\n" +
        "  .firma .linea { border-top:1px solid #333; margin:0 10px 6px; padding-top:6px; }\n" +
        "  .firma .nombre { font-weight:bold; font-size:10pt; }\n" +
        "  .firma .rol2 { font-size:8.5pt; color:#555; font-family:Arial,sans-serif; text-transform:uppercase; letter-spacing:.5px; }\n" +
        "  .firma .rfc { font-size:8.5pt; color:#777; font-family:Arial,sans-serif; }\n" +
        "  .pie { margin-top:28px; text-align:center; font-size:8.5pt; color:#888; font-family:Arial,sans-serif; border-top:1px solid #e2e8f0; padding-top:8px; }\n" +
        "</style></head><body>\n" +
        "  {{ if interactivo }}\n" +
        "  <div class='noprint'>\n" +
        "    <button onclick='window.print()'>🖨\uFE0F Imprimir / Guardar como PDF</button>\n" +
        "    <span class='hint'>Se abrió el diálogo de impresión: elige <strong>&quot;Guardar como PDF&quot;</strong> como destino.</span>\n" +
        "  </div>\n" +
        "  {{ end }}\n" +
        "  <div class='doc-head'>\n" +
        "    <div class='tipo'>{{ tipo }}</div>\n" +
        "    <div class='num'>N.º {{ numero_contrato }} · Fecha de emisión: {{ fecha_emision }}</div>\n" +
        "  </div>\n" +
        "  {{ if objeto != '' }}<div class='objeto'>{{ objeto }}</div>{{ end }}\n" +
        "\n" +
        "  <div class='partes'>\n" +
        "    <div class='parte emisor'>\n" +
        "      <div class='rol'>El Emisor / Prestador</div>\n" +
        "      <div class='rs'>{{ emisor_razon_social }}</div>\n" +
        "      {{ if emisor_rfc != '' }}<div class='dato'>RFC: {{ emisor_rfc }}</div>{{ end }}\n" +
        "      {{ if emisor_domicilio != '' }}<div class='dato'>{{ emisor_domicilio }}</div>{{ end }}\n" +
        "      {{ if emisor_representante != '' }}<div class='dato'>Rep.: {{ emisor_representante }}</div>{{ end }}\n" +
        "    </div>\n" +
        "    <div class='parte cliente'>\n" +
        "      <div class='rol'>El Cliente</div>\n" +
        "      <div class='rs'>{{ cliente_razon_social }}</div>\n" +
        "      {{ if cliente_rfc != '' }}<div class='dato'>RFC: {{ cliente_rfc }}</div>{{ end }}\n" +
        "      {{ if cliente_domicilio != '' }}<div class='dato'>{{ cliente_domicilio }}</div>{{ end }}\n" +
        "      {{ if cliente_representante != '' }}<div class='dato'>Rep.: {{ cliente_representante }}</div>{{ end }}\n" +
        "    </div>\n" +
        "  </div>\n" +
        "\n" +
        "  <div class='proemio'>\n" +
        "    Ambas partes, cuyos datos se detallan en el encabezado, reconocen mutuamente la personalidad\n" +
        "    y capacidad legal con que comparecen y manifiestan su voluntad de celebrar el presente contrato,\n" +
        "    con vigencia del <strong>{{ vigencia_inicio }}</strong> al <strong>{{ vigencia_fin }}</strong>,\n" +
        "    por un valor de <strong>{{ valor }}</strong> ({{ ciclo }}), al tenor de las siguientes cláusulas.\n" +
        "  </div>\n" +
        "\n" +
        "  <div class='seccion-tit'>Cláusulas</div>\n" +
        "  {{ clausulas_html }}\n" +
        "\n" +
        "  {{ if tiene_alcance }}\n" +
        "  <div class='seccion-tit'>Alcances legales</div>\n" +
        "  <div class='alcance'>{{ alcance_legal }}</div>\n" +
        "  {{ end }}\n" +
        "\n" +
        "  <div class='firmas'>\n" +
        "    <div class='firma'>\n" +
        "      <div class='linea'></div>\n" +
        "      <div class='nombre'>{{ if emisor_representante != '' }}{{ emisor_representante }}{{ else }}{{ emisor_razon_social }}{{ end }}</div>\n" +
        "      <div class='rol2'>Por el Emisor</div>\n" +
        "      {{ if emisor_rfc != '' }}<div class='rfc'>{{ emisor_rfc }}</div>{{ end }}\n" +
        "    </div>\n" +
        "    <div class='firma'>\n" +
        "      <div class='linea'></div>\n" +
        "      <div class='nombre'>{{ if cliente_representante != '' }}{{ cliente_representante }}{{ else }}{{ cliente_razon_social }}{{ end }}</div>\n" +
        "      <div class='rol2'>Por el Cliente</div>\n" +
        "      {{ if cliente_rfc != '' }}<div class='rfc'>{{ cliente_rfc }}</div>{{ end }}\n" +
        "    </div>\n" +
        "  </div>\n" +
        "\n" +
        "  <div class='pie'>Documento generado por Enlace Comercial Pro · Contrato N.º {{ numero_contrato }}</div>\n" +
        "  {{ if interactivo }}<script>window.addEventListener('load',function(){setTimeout(function(){try{window.print();}catch(e){}},350);});</script>{{ end }}\n" +
        "</body></html>";

    /// <summary>
    /// Collaborators received by injection and used on every call; the configuration parameter of
    /// the constructor is not kept.
    /// </summary>
    private readonly IContratosService _svc;
    private readonly ILogger<ContratoPdfService> _log;
    private readonly IHtmlToPdf _htmlToPdf;
    private readonly IEmisorFiscalService _emisor;
    private readonly ILogoAssetService _logos;

    public ContratoPdfService(IContratosService svc, IConfiguration config,
        ILogger<ContratoPdfService> logger, IHtmlToPdf htmlToPdf,
        IEmisorFiscalService emisor, ILogoAssetService logos)
    {
        _svc = svc;
        _log = logger;
        _htmlToPdf = htmlToPdf;
        _emisor = emisor;
        _logos = logos;
    }

    /// <summary>
    /// Passes through the generator's own availability flag, so callers can check it before asking
    /// TryGenerarPdfAsync for bytes.
    /// </summary>
    public bool PdfServidorDisponible => _htmlToPdf.ServidorDisponible;

    /// <summary>
    /// HTML del contrato con TODOS los valores ya incrustados. Render PURO: lee la
    /// plantilla y arma el contexto, sin escribir en BD. Devuelve null si el contrato
    /// no existe o si la plantilla tiene errores. Cada llamada vuelve a renderizar
    /// desde la plantilla actual.
    /// <para>
    /// <paramref name="interactivo"/> = false es el modo PASIVO: oculta la barra de
    /// impresión interactiva y no abre el diálogo de impresión.
    /// </para>
    /// </summary>
    public async Task<string?> RenderHtmlAsync(int idContrato, bool interactivo = true,
        DateTime? fechaEmision = null)
    {
        // A missing contract ends here with null, before the issuer catalog is queried.
        var det = await _svc.GetDetalleAsync(idContrato);
        if (det is null) return null;
        var c = det.Contrato;
        // Fetched on every render, so a change in the issuer catalog shows up in documents
        // rendered afterwards, even for older contracts.
        var emisor = await _emisor.ObtenerAsync();

        // Datos del Emisor: los del catálogo tienen prioridad; el snapshot del contrato
        // es solo respaldo cuando el catálogo no tiene el dato. El representante, en
        // cambio, se toma primero del contrato.
        var emisorRs = !string.IsNullOrWhiteSpace(emisor.Nombre) ? emisor.Nombre : (c.EmisorRazonSocial ?? "");
        // Same rule as the business name: a blank catalog value falls back to the contract's copy,
        // and a null copy becomes an empty string.
        var emisorRfc = !string.IsNullOrWhiteSpace(emisor.Rfc) ? emisor.Rfc : (c.EmisorRFC ?? "");
        var emisorDom = !string.IsNullOrWhiteSpace(emisor.Domicilio) ? emisor.Domicilio : (c.EmisorDomicilio ?? "");
        // Reversed priority: the contract's representative wins, and the catalog's is used only
        // when the contract's is blank. The result may still be null if both are missing;
        // EscapeHtml later turns that into an empty string.
        var emisorRep = !string.IsNullOrWhiteSpace(c.EmisorRepresentante) ? c.EmisorRepresentante : emisor.Representante;

        // Formatted with the fixed es-MX culture: a Valor of 12345.5 with Moneda "MXN" gives
        // "12,345.50 MXN", a blank Moneda gives just "12,345.50", and a null Valor gives the dash.
        var importe = c.Valor is null
            ? "—"
            : c.Valor.Value.ToString("N2", CulturaEsMx)
              + (string.IsNullOrWhiteSpace(c.Moneda) ? "" : " " + c.Moneda);

        // Raw, unescaped values used only by Sust to fill placeholders inside clause texts and the
        // legal scope. Here numero_contrato is empty when the contract has none, while the header
        // later shows "#" plus the id. Moneda defaults to "MXN" here, even though importe omits
        // the currency when it is blank.
        var vars = new Dictionary<string, string>
        {
            ["cliente_razon_social"] = c.ClienteRazonSocial ?? "",
            ["cliente_rfc"] = c.ClienteRFC ?? "",
            ["cliente_domicilio"] = c.ClienteDomicilio ?? "",
            ["cliente_representante"] = c.ClienteRepresentante ?? "",
            ["emisor_razon_social"] = emisorRs,
            ["emisor_rfc"] = emisorRfc,
            ["emisor_domicilio"] = emisorDom,
            ["emisor_representante"] = emisorRep,
            ["vigencia_inicio"] = c.FechaInicio?.ToString("dd/MM/yyyy", CulturaEsMx) ?? "—",
            ["vigencia_fin"] = c.FechaFin?.ToString("dd/MM/yyyy", CulturaEsMx) ?? "—",
            ["valor"] = importe,
            ["moneda"] = c.Moneda ?? "MXN",
            ["numero_contrato"] = c.NumeroContrato ?? "",
            ["objeto"] = c.Objeto ?? ""
        };

        // Las cláusulas se arman a mano en HTML (en vez de bloques Scriban): título y
        // cuerpo se escapan y los tabuladores del cuerpo se convierten en espacios.
        var clausulas = new StringBuilder();
        // Numbering follows position after sorting, not the Orden value itself: Orden values 10,
        // 20, 30 become I, II and III.
        var n = 1;
        // LINQ OrderBy is stable, so clauses sharing the same Orden keep the order in which the
        // detail returned them.
        foreach (var cl in det.Clausulas.OrderBy(c => c.Orden))
        {
            // Placeholders are replaced first and the whole text is escaped afterwards, so
            // substituted values are escaped exactly once, together with the clause text.
            var titulo = EscapeHtml(Sust(cl.Titulo, vars));
            // Each tab in the body becomes eight spaces after escaping.
            var cuerpo = EscapeHtml(Sust(cl.Contenido, vars)).Replace("\t", "        ");
            clausulas.Append("<div class=\"clausula\">");
            // Heading of the form "III.- Title"; with a blank title only the numeral and the
            // separator remain.
            clausulas.Append($"<div class=\"cl-titulo\">{CifraCláusula(n)}.- {(string.IsNullOrWhiteSpace(titulo) ? "" : titulo)}</div>");
            clausulas.Append($"<div class=\"cl-cuerpo\">{cuerpo}</div>");
            clausulas.Append("</div>");
            n++;
        }
        var clausulasHtml = clausulas.ToString();
        // Gets the same substitution, escaping and tab handling as the clause bodies. An empty or
        // whitespace result makes tiene_alcance false, so the template drops the whole "Alcances
        // legales" section.
        var alcance = EscapeHtml(Sust(c.AlcanceLegal, vars)).Replace("\t", "        ");

        // Anonymous model whose property names match the template variables exactly. Every free
        // text is escaped here because the template prints it as is. Missing values become a dash
        // for the names, the cycle and the amount, and an empty string for the optional fields the
        // template hides. vigencia_* reuse the formatted dates from vars.
        var model = new
        {
            numero_contrato = EscapeHtml(string.IsNullOrWhiteSpace(c.NumeroContrato) ? $"#{c.IdContrato}" : c.NumeroContrato),
            tipo = EscapeHtml(c.TipoNombre ?? "CONTRATO"),
            objeto = EscapeHtml(c.Objeto ?? ""),
            fecha_emision = (fechaEmision ?? DateTime.Today).ToString("dd/MM/yyyy", CulturaEsMx),
            logo_url = _logos.EmpresaLogo(),
            emisor_razon_social = EscapeHtml(string.IsNullOrWhiteSpace(emisorRs) ? "—" : emisorRs),
            emisor_rfc = EscapeHtml(emisorRfc),
            emisor_domicilio = EscapeHtml(emisorDom),
            emisor_representante = EscapeHtml(emisorRep),
            cliente_razon_social = EscapeHtml(c.ClienteRazonSocial ?? "—"),
            cliente_rfc = EscapeHtml(c.ClienteRFC ?? ""),
            cliente_domicilio = EscapeHtml(c.ClienteDomicilio ?? ""),
            cliente_representante = EscapeHtml(c.ClienteRepresentante ?? ""),
            vigencia_inicio = vars["vigencia_inicio"],
            vigencia_fin = vars["vigencia_fin"],
            valor = EscapeHtml(importe),
            ciclo = EscapeHtml(c.CicloFacturacion ?? "—"),
            tiene_alcance = !string.IsNullOrWhiteSpace(alcance),
            alcance_legal = alcance,
            clausulas_html = clausulasHtml,
            // Modo PASIVO: sin barra de impresión interactiva.
            interactivo = interactivo,
        };

        // Read again on every call, so edits to the template file take effect on the next render
        // without a restart.
        var inner = await LeerPlantillaAsync();
        // Parsed on every render; syntax errors are collected in Messages, and no exception is
        // thrown for them.
        var template = Template.Parse(inner);
        if (template.HasErrors)
        {
            _log.LogError("Plantilla de contrato con error: {err}",
                string.Join("; ", template.Messages));
            // A broken template yields null, the same result as a missing contract, so callers
            // cannot tell the two apart; only the log records the errors.
            return null;
        }
        // The renamer returns each member's name unchanged, so the snake_case properties of the
        // model are reachable under exactly those names in the template.
        var contenido = await template.RenderAsync(model, member => member.Name);
        // The rendered markup is passed through the logo service before it is returned, so the
        // result differs from the plain template output.
        return _logos.InyectarPieGeneradoPor(contenido);
    }

    /// <summary>
    /// PDF SERVIDOR (Chromium) del contrato. Devuelve null si el contrato no existe;
    /// en otro caso devuelve lo que entregue el generador.
    /// El HTML del PDF sale vía <see cref="RenderHtmlAsync"/> con
    /// <c>interactivo:false</c> — el PDF NO trae la barra ni el JS de impresión.
    /// </summary>
    public async Task<byte[]?> TryGenerarPdfAsync(int idContrato)
    {
        // Passive mode keeps the print bar and the auto-print script out of the HTML sent to the
        // PDF generator.
        var html = await RenderHtmlAsync(idContrato, interactivo: false);
        // Null from RenderHtmlAsync (missing contract or template error) becomes null here as
        // well; the generator is never called then.
        if (string.IsNullOrEmpty(html)) return null;
        // Page margins here are given to the generator separately from the template's own @page
        // margin, and the side margins are narrower at 12mm.
        return await _htmlToPdf.RenderAsync(html, new PdfOpciones
        {
            Formato = "Letter",
            MargenTop = "16mm",
            MargenBottom = "16mm",
            MargenLeft = "12mm",
            MargenRight = "12mm",
            Etiqueta = "CONTRATO"
        });
    }

    /// <summary>
    /// Agrega al HTML congelado una página de CONSTANCIA con el detalle de las
    /// firmas registradas (parte, firmante, RFC, cert, fecha y hash). Si no hay
    /// firmas devuelve el HTML sin cambios. Se inserta antes del cierre del cuerpo.
    /// </summary>
    public string AnexarConstancia(string htmlCongelado,
        IReadOnlyList<ContratoFirmaDto> firmas)
    {
        // With no HTML or no signatures the input comes back unchanged, so callers can always call
        // this without checking first.
        if (string.IsNullOrEmpty(htmlCongelado) || firmas == null || firmas.Count == 0)
            return htmlCongelado;

        // Inline styles on the table and cells keep the look even when the frozen HTML was
        // rendered from a template without these table rules; only the seccion-tit class relies on
        // the template's CSS.
        var sb = new StringBuilder();
        // page-break-before:always places the record on a new printed page after the contract
        // body.
        sb.Append("<div style=\"page-break-before:always;margin-top:24px;\">");
        sb.Append("<div class=\"seccion-tit\">Constancia de firmas</div>");
        sb.Append("<div style=\"font-weight:bold;font-size:10.5pt;color:#1e3a8a;text-transform:uppercase;text-align:center;border-bottom:1px solid #e2e8f0;padding-bottom:6px;margin-bottom:8px;letter-spacing:.5px;\">Constancia de firmas</div>");
        sb.Append("<table style=\"width:100%;border-collapse:collapse;font-family:Arial,sans-serif;font-size:8.5pt;\">");
        sb.Append("<thead><tr>");
        // Five columns, one per signature field shown in each row below.
        foreach (var h in new[] { "Parte", "Firmante", "RFC", "Serie cert.", "Fecha" })
            sb.Append($"<th style=\"text-align:left;border-bottom:2px solid #cbd5e1;padding:4px 6px;text-transform:uppercase;font-size:8.5pt;color:#475569;\">{h}</th>");
        sb.Append("</tr></thead><tbody>");
        // Rows run from the earliest signature to the latest. Every field is escaped, and null
        // signer name, RFC and serial become a dash.
        foreach (var f in firmas.OrderBy(x => x.FechaFirma))
        {
            sb.Append("<tr>")
              .Append("<td style=\"padding:3px 6px;border-bottom:1px solid #e2e8f0;\">").Append(EscapeHtml(f.Parte)).Append("</td>")
              .Append("<td style=\"padding:3px 6px;border-bottom:1px solid #e2e8f0;\">").Append(EscapeHtml(f.NombreFirmante ?? "—")).Append("</td>")
              .Append("<td style=\"padding:3px 6px;border-bottom:1px solid #e2e8f0;\">").Append(EscapeHtml(f.RfcFirmante ?? "—")).Append("</td>")
              .Append("<td style=\"padding:3px 6px;border-bottom:1px solid #e2e8f0;\">").Append(EscapeHtml(f.NumeroSerieCert ?? "—")).Append("</td>")
              .Append("<td style=\"padding:3px 6px;border-bottom:1px solid #e2e8f0;\">").Append(EscapeHtml(f.FechaFirma.ToString("dd/MM/yyyy HH:mm:ss", CulturaEsMx))).Append("</td>")
              .Append("</tr>");
        }
        sb.Append("</tbody></table>");

        // Hashes únicos del documento por-firmar (todos iguales por construcción).
        var hashes = firmas.Select(f => f.HashDocumento).Where(h => !string.IsNullOrWhiteSpace(h)).Distinct().ToList();
        // Hash list: blank hashes are skipped and duplicates are collapsed, so several signatures
        // over the same document show a single line. If every hash is blank, only the heading
        // appears.
        sb.Append("<div style=\"margin-top:12px;font-size:8.5pt;color:#475569;font-family:Arial,sans-serif;line-height:1.5;\">");
        sb.Append("<div style=\"font-weight:bold;color:#334155;margin-bottom:4px;\">Hashes SHA-256 del documento por-firmar</div>");
        foreach (var h in hashes)
            sb.Append("<div style=\"font-family:Consolas,monospace;font-size:8pt;word-break:break-all;\">").Append(EscapeHtml(h)).Append("</div>");
        sb.Append("</div>");

        // The last occurrence, compared without case, is the one that matters, so a "</body>" that
        // appears earlier in the text is not taken as the insertion point.
        const string marcaCierre = "</body>";
        var idx = htmlCongelado.LastIndexOf(marcaCierre, StringComparison.OrdinalIgnoreCase);
        // Without a closing body tag the record is simply appended at the end of the string.
        if (idx < 0) return htmlCongelado + sb.ToString();
        // Splits at the tag, putting the record just before "</body>" and leaving the tag and
        // everything after it untouched.
        return htmlCongelado.Substring(0, idx) + sb + htmlCongelado.Substring(idx);
    }

    /// <summary>Substitución de variables {{tipo}} y [[tipo]].</summary>
    private static string Sust(string? texto, Dictionary<string, string> vars)
    {
        // Null or empty text returns an empty string, so callers never get null back.
        if (string.IsNullOrEmpty(texto)) return "";
        // Each key is replaced in both the [[key]] and the {{key}} form with a case-sensitive
        // match; for example "[[cliente_rfc]]" in a clause becomes the client's RFC. Placeholders
        // with unknown keys stay in the text as written.
        foreach (var kv in vars)
            texto = texto.Replace("[[" + kv.Key + "]]", kv.Value)
                         .Replace("{{" + kv.Key + "}}", kv.Value);
        return texto;
    }

    /// <summary>HTML-escape mínimo para inyectar valores/cláusulas del CRM en el contrato PDF.</summary>
    private static string EscapeHtml(string? s)
        => string.IsNullOrEmpty(s) ? "" : System.Net.WebUtility.HtmlEncode(s);

    /// <summary>
    /// Numeral romano de la cláusula (1 → "I", 12 → "XII"); los valores no positivos
    /// se devuelven tal cual.
    /// </summary>
    private static string CifraCláusula(int n)
    {
        // Zero and negative numbers come back as plain digits, since Roman numerals have no such
        // values.
        if (n <= 0) return n.ToString();
        var sb = new StringBuilder();
        // Greedy table from largest to smallest value, with the subtractive pairs included so that
        // 4 becomes "IV" and not "IIII".
        var pares = new (int valor, string simbolo)[]
        {
            (1000, "M"), (900, "CM"), (500, "D"), (400, "CD"),
            (100, "C"), (90, "XC"), (50, "L"), (40, "XL"),
            (10, "X"), (9, "IX"), (5, "V"), (4, "IV"), (1, "I")
        };
        // Trace for 14: ten is taken once ("X", 4 left), then four is taken once ("IV", 0 left),
        // giving "XIV".
        foreach (var (valor, simbolo) in pares)
        {
            while (n >= valor)
            {
                sb.Append(simbolo);
                n -= valor;
            }
        }
        return sb.ToString();
    }

    /// <summary>
    /// Plantilla del contrato: el archivo editable si existe y se puede leer; si no,
    /// la plantilla interna.
    /// </summary>
    private async Task<string> LeerPlantillaAsync()
    {
        // A relative path, resolved against the process's current directory and not against the
        // application folder.
        var ruta = RutaPlantilla;
        if (File.Exists(ruta))
        {
            try
            {
                // Read failures, such as missing permissions or a file locked at the moment, are
                // caught below and lead to the internal template instead of an error.
                return await File.ReadAllTextAsync(ruta);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "No se pudo leer la plantilla de contrato; se usa la interna.");
            }
        }
        // Reached when the file is missing or could not be read. A file that exists but contains a
        // bad template is still returned, and parse errors are handled by the caller.
        return PlantillaInterna;
    }
}
