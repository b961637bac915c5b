/*
 * Renders a Scriban HTML template for a receipt with a promissory note. A built-in template is
 * used when none is given, and it is filled with fixed sample data for preview. The sample data is
 * an anonymous object whose snake_case members match the template variables one to one, so
 * renaming a member or a variable on only one side leaves that spot blank. Parse or render
 * failures come back as a short HTML fragment, not as an exception.
 */
using EnlaceComercialPro.Services;
using Scriban;
using Scriban.Runtime;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Render Scriban del contra recibo: plantilla por defecto y vista previa
/// con datos de muestra.
/// </summary>
public class ContraReciboTemplateService : IContraReciboTemplateService
{
    /// <summary>
    /// Only used to fill the logo URI in the sample data.
    /// </summary>
    private readonly ILogoAssetService _logos;

    public ContraReciboTemplateService(ILogoAssetService logos) => _logos = logos;

    /// <summary>
    /// The same constant the preview falls back to, so callers can start an edit from the built-in
    /// template.
    /// </summary>
    public string PlantillaDefault => HtmlDefault;

    /// <summary>
    /// Parses the given template, or the built-in one, and renders it against the sample data. The
    /// sample data is built before the try, so an exception from the logo service is not caught
    /// here.
    /// </summary>
    public async Task<string> RenderPreviewHtmlAsync(string? htmlScriban)
    {
        // A null, empty or whitespace-only template, for example "   ", falls back to HtmlDefault.
        var plantilla = string.IsNullOrWhiteSpace(htmlScriban) ? HtmlDefault : htmlScriban;
        // Built again on every call, so the preview date is always the current local date in
        // dd/MM/yyyy format, and the logo URI is fetched again each time.
        var data = DatosMuestra();

        try
        {
            var template = Template.Parse(plantilla);
            // When the template has syntax errors, the preview shows only this fixed heading
            // instead of any rendered output.
            if (template.HasErrors) return "<b>Errores en sintaxis Scriban:</b>";
            // Scriban exposes the anonymous object's properties by name. Names that are already
            // lowercase snake_case stay unchanged, so maestro.fecha_cr_formateada in the template
            // reaches the nested property of the same name.
            return await template.RenderAsync(data);
        }
        catch (Exception ex)
        {
            // The exception text is HTML-encoded so that it appears as plain text inside the
            // preview page.
            return $"<b>Error al renderizar plantilla:</b> {System.Net.WebUtility.HtmlEncode(ex.Message)}";
        }
    }

    /// <summary>
    /// Datos de muestra con los que se renderiza la vista previa.
    /// </summary>
    private object DatosMuestra() => new
    {
        id_cr = 155,
        empresa_emisora = "COMBUSTIBLES Y LUBRICANTES DE CHIAPAS",
        // Logo de la empresa (ver ILogoAssetService).
        logo_empresa_uri = _logos.EmpresaLogo(),
        maestro = new
        {
            fecha_cr_formateada = DateTime.Now.ToString("dd/MM/yyyy"),
            official_name = "ABARROTES Y FERRETERIA VILLAFLORES SA DE CV",
            id_cr = 155
        },
        gran_total = "244433.87",
        suma_subtotal_general = "188788.20",
        suma_impuestos_general = "55645.67",
        mostrar_agrupacion = true,
        grupos = new object[]
        {
            new
            {
                // The template never adds amounts; it prints these strings as they are, so the
                // totals must already agree. Here the group subtotal is 6520.00 + 60080.00 =
                // 66600.00, and the grand subtotal is 66600.00 + 122188.20 = 188788.20. Likewise
                // the taxes are 20540.14 + 35105.53 = 55645.67 and the totals are 87140.14 +
                // 157293.73 = 244433.87.
                llave = "ATOTONILCOGPE 3",
                items = new object[]
                {
                    new { folio_factura = "QA419146", fecha_factura = "05/05/2026", subtotal = "6520.00", impuestos = "5154.30", total = "11674.30", titulo_factura = "SC 12425 - SUPERDIESEL REGULAR" },
                    new { folio_factura = "QA419146", fecha_factura = "05/05/2026", subtotal = "60080.00", impuestos = "15385.84", total = "75465.84", titulo_factura = "SC 12425 - PEP DIESEL +" }
                },
                subtotal_grupo = "66600.00",
                impuestos_grupo = "20540.14",
                total_grupo = "87140.14"
            },
            new
            {
                llave = "LASTENIACAPAC TAPACHULA",
                items = new object[]
                {
                    new { folio_factura = "QA423964", fecha_factura = "08/05/2026", subtotal = "122188.20", impuestos = "35105.53", total = "157293.73", titulo_factura = "SC 12849 - GASOLINA SUPERIOR PEMEX (LC4)" }
                },
                subtotal_grupo = "122188.20",
                impuestos_grupo = "35105.53",
                total_grupo = "157293.73"
            }
        }
    };

    /// <summary>
    /// The template loops over grupos and then over each group's items. A subtotal row follows each
    /// group only when mostrar_agrupacion is true. gran_total is printed three times: in the
    /// header, in the grand-total row and in the note amount. Every amount appears after a literal
    /// "$" exactly as supplied, so any number formatting has to happen in the data. The raw
    /// string's closing quotes sit at the start of a line, so none of the markup's indentation is
    /// removed.
    /// </summary>
    private const string HtmlDefault = """
<!DOCTYPE html>
<html lang="es">
<head>
    <meta charset="utf-8" />
    <title>Contra Recibo</title>
    <style>
        body { font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif; margin: 4mm; color: #1a1a1a; font-size: 8.5pt; position: relative; }
        body::before { content: "CONTRA RECIBO - OFICIAL"; position: fixed; top: 50%; left: 50%; transform: translate(-50%, -50%) rotate(-45deg); font-size: 46pt; color: rgba(13,110,253,0.05); z-index: -1; white-space: nowrap; pointer-events: none; }
        .header-main { width: 100%; border-collapse: collapse; margin-bottom: 5px; }
        .header-main td { border: 1px solid #333; padding: 5px 8px; vertical-align: middle; }
        .logo-box { width: 25%; text-align: center; }
        .logo-box img { max-height: 80px; max-width: 100%; object-fit: contain; }
        .title-box { text-align: center; font-size: 14pt; font-weight: bold; color: #000; }
        .label-cell { width: 10%; font-weight: bold; text-align: right; background-color: #f2f2f2; font-size: 7.5pt; }
        .data-cell { width: 30%; text-align: center; font-size: 9pt; font-weight: bold; }
        .banner-empresa { width: 100%; text-align: center; font-weight: bold; border: 1px solid #333; border-top: none; padding: 4px 0; font-size: 9pt; background-color: #f8f9fa; }
        .cliente-box { width: 100%; text-align: center; font-weight: bold; font-size: 11pt; border: 1px solid #333; border-top: none; padding: 6px 0; color: #cc0000; text-transform: uppercase; }
        .grid { width: 100%; border-collapse: collapse; margin-top: 10px; border: 1.5px solid #000; }
        .grid th { padding: 8px 4px; text-transform: uppercase; font-size: 8.5pt; font-weight: bold; border: 1px solid #000; text-align: center; background-color: #f2f2f2; color: #1a4a8e; }
        .grid td { border: 1px solid #000; padding: 4px 8px; }
        .grid tbody tr.item-row:nth-child(even) { background-color: #f9f9f9; }
        .fila-subtotal-grupo { font-weight: bold; background-color: #fff; border-top: 1.5px solid #000; font-size: 8pt; }
        .fila-gran-total td { background-color: #f2f2f2; border-top: 2px double #000; font-weight: bold; font-size: 9.5pt; padding: 8px 10px; color: #000; }
        .text-right { text-align: right; } .text-center { text-align: center; } .text-left { text-align: left; }
        .money { font-family: Arial, sans-serif; letter-spacing: 0.2px; }
        .pagare-section { width: 100%; border-collapse: collapse; margin-top: 15px; border: 1.5px solid #000; page-break-inside: avoid; }
        .pagare-section td { padding: 10px; font-size: 8.5pt; }
        .firma-area { margin-top: 30px; border-top: 1.5px solid #000; width: 220px; display: inline-block; padding-top: 5px; font-weight: bold; text-transform: uppercase; font-size: 8pt; }
    </style>
</head>
<body>
    <table class="header-main">
        <tr>
            <td rowspan="2" class="logo-box">
                <img src="{{ logo_empresa_uri }}" alt="Logo">
            </td>
            <td class="title-box">CONTRA RECIBO</td>
            <td class="label-cell">FECHA:</td>
            <td class="data-cell">{{ maestro.fecha_cr_formateada }}</td>
        </tr>
        <tr>
            <td class="text-center"><strong>REGISTRO #{{ id_cr }}</strong></td>
            <td class="label-cell">TOTAL CR:</td>
            <td class="data-cell" style="font-size: 11pt; color: #1a4a8e;">$ {{ gran_total }}</td>
        </tr>
    </table>

    <div class="banner-empresa">{{ empresa_emisora }}</div>
    <div class="cliente-box">{{ maestro.official_name }}</div>

    <table class="grid">
        <thead>
            <tr>
                <th style="width: 15%;">FOLIO FACTURA</th>
                <th style="width: 15%;">FECHA FACTURA</th>
                <th style="width: 15%;">SUBTOTAL</th>
                <th style="width: 15%;">IMPUESTOS</th>
                <th style="width: 15%;">TOTAL</th>
                <th style="width: 25%;">PLANTA / ORDEN COMPRA</th>
            </tr>
        </thead>
        <tbody>
            {{ for grupo in grupos }}
                {{ for item in grupo.items }}
                <tr class="item-row">
                    <td class="text-center"><strong>{{ item.folio_factura }}</strong></td>
                    <td class="text-center">{{ item.fecha_factura }}</td>
                    <td class="text-right money">$ {{ item.subtotal }}</td>
                    <td class="text-right money">$ {{ item.impuestos }}</td>
                    <td class="text-right money"><strong>$ {{ item.total }}</strong></td>
                    <td class="text-left" style="font-size: 7.5pt; color: #444;">{{ item.titulo_factura }}</td>
                </tr>
                {{ end }}
                {{ if mostrar_agrupacion }}
                <tr class="fila-subtotal-grupo">
                    <td colspan="2" class="text-right" style="color: #1a4a8e;">SUBTOTAL {{ grupo.llave }}:</td>
                    <td class="text-right money">$ {{ grupo.subtotal_grupo }}</td>
                    <td class="text-right money">$ {{ grupo.impuestos_grupo }}</td>
                    <td class="text-right money">$ {{ grupo.total_grupo }}</td>
                    <td></td>
                </tr>
                {{ end }}
            {{ end }}

            <tr class="fila-gran-total">
                <td colspan="2" class="text-right">GRAN TOTAL GENERAL:</td>
                <td class="text-right money">$ {{ suma_subtotal_general }}</td>
                <td class="text-right money">$ {{ suma_impuestos_general }}</td>
                <td class="text-right money">$ {{ gran_total }}</td>
                <td></td>
            </tr>
        </tbody>
    </table>

    <table class="pagare-section">
        <tr>
            <td colspan="4" style="text-align: justify; font-size: 8pt; line-height: 1.1;">
                Debe(mos) y pagaré(mos) incondicionalmente por este pagaré a la orden de <strong>{{ empresa_emisora }}</strong> el día {{ maestro.fecha_cr_formateada }}. Valor recibido en mercancía y/o servicios a entera satisfacción.
            </td>
        </tr>
        <tr>
            <td colspan="2" style="text-align: center; vertical-align: bottom; height: 70px; width: 65%;">
                <div class="firma-area">Firma y Sello de Recibido</div>
            </td>
            <td colspan="2" style="text-align: center; vertical-align: middle; width: 35%; background-color: #fdfdfd;">
                <div style="font-size: 7.5pt; font-weight: bold; margin-bottom: 2px;">CANTIDAD A PAGAR:</div>
                <div style="font-size: 14pt; font-weight: bold; color: #1a4a8e;">$ {{ gran_total }}</div>
                <div style="font-size: 7pt; font-weight: bold; color: #3d899e;">MONEDA NACIONAL (MXN)</div>
            </td>
        </tr>
    </table>
</body>
</html>
""";
}
