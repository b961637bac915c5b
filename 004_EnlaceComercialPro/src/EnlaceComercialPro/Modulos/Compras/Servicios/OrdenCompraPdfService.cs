/*
 * Loads a purchase order header and its lines with Dapper and always builds a basic HTML page from
 * them first, so there is a fallback. It then tries to find a template path for the order and fill
 * it with header, issuer, company-configuration and line values; any failure there keeps the basic
 * page. A footer is injected into whichever HTML won, and that HTML is rendered to PDF. A render
 * failure leaves the PDF null but still returns the document with its HTML, totals and supplier
 * emails.
 */
using System.Data;
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Compras.Servicios
{
    /// <summary>
    /// Genera el documento (HTML y PDF) de una orden de compra a partir de
    /// su Id. Usa la plantilla configurada y, si no la hay o falla, un HTML
    /// básico armado aquí mismo.
    /// </summary>
    public sealed class OrdenCompraPdfService : IOrdenCompraPdfService
    {
        /// <summary>
        /// Culture used for every date and most number formatting below, so the page and the
        /// template show the same formats.
        /// </summary>
        private static readonly CultureInfo K = CultureInfo.GetCultureInfo("es-MX");
        private readonly IConnectionStringAccessor _bc;
        private readonly IEmisorFiscalService _emisor;
        private readonly ILogoAssetService _logos;
        private readonly IHtmlToPdf _pdf;
        private readonly ILogger<OrdenCompraPdfService> _log;

        public OrdenCompraPdfService(IConnectionStringAccessor cs, IEmisorFiscalService emisor,
            ILogoAssetService logos, IHtmlToPdf pdf, ILogger<OrdenCompraPdfService> log)
        { _bc = cs; _emisor = emisor; _logos = logos; _pdf = pdf; _log = log; }

        /// <summary>
        /// HTML-encodes a value for the basic page after converting it with the invariant culture
        /// and trimming it; a null value becomes an empty string.
        /// </summary>
        private static string S(object? v) => WebUtility.HtmlEncode((Convert.ToString(v, CultureInfo.InvariantCulture) ?? "").Trim());

        /// <summary>Valor de una columna como texto ("" si falta o es nulo).</summary>
        internal static string V(IDictionary<string, object> d, string k)
            => d.TryGetValue(k, out var x) && x != null ? (Convert.ToString(x, CultureInfo.InvariantCulture) ?? "") : "";

        /// <summary>
        /// Breaks any doubled brace into a spaced pair, so the text can no longer form a {{TOKEN}}
        /// that a later replacement or the final cleanup would act on.
        /// </summary>
        internal static string Esc(string? s)
            => (s ?? "").Trim().Replace("{{", "{ {").Replace("}}", "} }");

        /// <summary>
        /// Quantities with no fractional part print without decimals and others print with two, so
        /// 5 shows as "5" and 2.5 as "2.50".
        /// </summary>
        private static string Qty(decimal v) => v.ToString(v == decimal.Truncate(v) ? "#,##0" : "#,##0.00", K);
        private static string Mon(decimal v) => v.ToString("#,##0.00", K);

        /// <summary>
        /// Returns null when no order has this Id; callers must check for that before using the
        /// result.
        /// </summary>
        public async Task<OrdenCompraDocumento> GenerarAsync(long ocId)
        {
            using var db = new SqlConnection(_bc.GetConexionIBC());
            var cab = await db.QueryFirstOrDefaultAsync<dynamic>(@"SELECT * FROM Compras.OrdenesCompra WHERE Id=@ocId", new { ocId });
            if (cab == null) return null!;
            // Lines are ordered by Id so the numbering on the basic page and the template's rows
            // follow insertion order.
            var rs = (await db.QueryAsync<dynamic>(@"SELECT NumeroMaterial,Descripcion,Unidad,Cantidad,PrecioUnitario,DescuentoPorc,MigoId,EntregadoCantidad,Notas
FROM Compras.OrdenesCompraDetalle WHERE OcId=@ocId ORDER BY Id", new { ocId })).ToList();

            string numero = Convert.ToString((object)cab.Folio, CultureInfo.InvariantCulture) ?? "";
            string serie = Convert.ToString((object)cab.Serie, CultureInfo.InvariantCulture) ?? "";
            // A blank Folio falls back to the Id, so order 57 becomes "OC-57"; otherwise the
            // series is prefixed with no separator, e.g. Serie "A" and Folio "102" give "A102".
            string folio = string.IsNullOrWhiteSpace(numero) ? $"OC-{ocId}" : serie + numero;

            // Emisor fiscal vigente; si no está disponible se usa uno vacío.
            EmisorFiscal emi;
            // An issuer lookup failure is logged and replaced by an empty issuer, so the document
            // is still produced, only with blank issuer fields.
            try { emi = await _emisor.ObtenerAsync(); }
            catch (Exception ex) { _log.LogWarning(ex, "[ORDEN-COMPRA] emisor no disponible"); emi = new EmisorFiscal(); }

            string? monedaCab = Convert.ToString((object)cab.MonedaTipoCambio, CultureInfo.InvariantCulture);
            // The currency comes from the MonedaTipoCambio column and defaults to "MXN" when that
            // column is blank; the template's text total depends on this exact value.
            string moneda = string.IsNullOrWhiteSpace(monedaCab) ? "MXN" : monedaCab;
            // Either a cancellation date or a canceller is enough to mark the order as cancelled.
            bool anulada = cab.FechaAnulacion != null || cab.AnuladaPor != null;

            // ── HTML básico (se usa si no hay plantilla) ─────────────────
            var sb = new StringBuilder();
            sb.Append("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>Orden de compra ").Append(S(folio)).Append("</title>");
            sb.Append("<style>body{font-family:Arial,sans-serif;font-size:12px;color:#222}table{width:100%;border-collapse:collapse;margin-top:8px}th,td{border:1px solid #ccc;padding:4px}.num{text-align:right}.c{text-align:center}.logo{max-width:200px;max-height:80px}.anulada{color:#b91c1c;font-weight:bold;font-size:18px}</style></head><body>");
            string? logo = _logos.EmpresaLogo();
            if (!string.IsNullOrWhiteSpace(logo))
                sb.Append("<img class=\"logo\" src=\"").Append(S(logo)).Append("\" alt=\"\" />");
            sb.Append("<div class=\"emisor\"><strong>").Append(S(emi.Nombre)).Append("</strong><br/>RFC: ").Append(S(emi.Rfc));
            if (!string.IsNullOrWhiteSpace(emi.Domicilio))
                sb.Append("<br/>").Append(S(emi.Domicilio));
            if (!string.IsNullOrWhiteSpace(emi.Telefono) || !string.IsNullOrWhiteSpace(emi.Email))
                sb.Append("<br/>").Append(S(string.Join(" · ", new[] { emi.Telefono, emi.Email }.Where(x => !string.IsNullOrWhiteSpace(x)))));
            sb.Append("</div><p class=\"titulo\">Orden de compra ").Append(S(folio)).Append("</p>").Append("<div>Fecha: ")
                .Append(S(((DateTime)cab.FechaCreacion).ToString("dd/MM/yyyy", K)));
            // A delivery date is printed only when present and later than 1900, so placeholder
            // dates in that range are omitted.
            if (cab.FechaEntrega != null && ((DateTime)cab.FechaEntrega).Year > 1900)
                sb.Append(" · Entrega: ").Append(S(((DateTime)cab.FechaEntrega).ToString("dd/MM/yyyy", K)));
            sb.Append(" · Moneda: ").Append(S(moneda)).Append("</div>");
            if (anulada)
                sb.Append("<div class=\"anulada\">ANULADA</div>");
            sb.Append("<div class=\"proveedor\"><strong>").Append(S((object)cab.ProveedorNombre)).Append("</strong><br/>RFC: ")
                .Append(S((object)cab.ProveedorRfc));
            if (!string.IsNullOrWhiteSpace((string)cab.Domicilio))
                sb.Append("<br/>").Append(S((object)cab.Domicilio));
            if (!string.IsNullOrWhiteSpace((string)cab.Poblacion))
                sb.Append("<br/>").Append(S((object)cab.Poblacion));
            // Phone and email are joined with a dot separator, skipping blanks, so a supplier with
            // only an email shows just that email.
            string contactoProv = string.Join(" · ", new[] { (string)cab.ProveedorTelefono, (string)cab.ProveedorEmail }.Where(x => !string.IsNullOrWhiteSpace(x)));
            if (contactoProv.Length > 0)
                sb.Append("<br/>").Append(S(contactoProv));
            sb.Append("</div><div class=\"meta\">");
            if (!string.IsNullOrWhiteSpace((string)cab.ProyectoClave))
                sb.Append("<span>Proyecto: ").Append(S((object)cab.ProyectoClave)).Append("</span> ");
            if (!string.IsNullOrWhiteSpace((string)cab.CentroCosto))
                sb.Append("<span>Centro de costo: ").Append(S((object)cab.CentroCosto)).Append("</span> ");
            if (!string.IsNullOrWhiteSpace((string)cab.ContactoNombre))
                sb.Append("Contacto: ").Append(S((object)cab.ContactoNombre));
            sb.Append("</div>");
            sb.Append("<table><thead><tr><th>#</th><th>Material</th><th>Descripción</th><th>Cantidad</th><th>Unidad</th><th>Precio</th><th>Desc.</th><th>Importe</th></tr></thead><tbody>");

            int i = 0;
            foreach (var r in rs)
            {
                // The basic page uses no explicit culture here, while the template loop below
                // converts with the invariant culture.
                decimal cant = Convert.ToDecimal(r.Cantidad);
                decimal precio = Convert.ToDecimal(r.PrecioUnitario);
                decimal desc = Convert.ToDecimal(r.DescuentoPorc);
                // Line amount is quantity times price less the percentage discount, rounded to two
                // places; e.g. 3 × 100 with 10% gives 3 × 100 × 0.9 = 270.00.
                decimal importe = Math.Round(cant * precio * (1 - desc / 100m), 2);
                sb.Append("<tr><td class=\"c\">").Append(++i).Append("</td><td>")
                    .Append(S((object)r.NumeroMaterial)).Append("</td><td>")
                    .Append(S((object)r.Descripcion));
                if (!string.IsNullOrWhiteSpace((string)r.Notas))
                    sb.Append("<br/><small>").Append(S((object)r.Notas)).Append("</small>");
                sb.Append("</td><td class=\"c\">").Append(Qty(cant)).Append("</td><td class=\"c\">")
                    .Append(S((object)r.Unidad)).Append("</td><td class=\"num\">").Append(Mon(precio))
                    .Append("</td><td class=\"c\">").Append(desc > 0m ? Qty(desc) + "%" : "")
                    .Append("</td><td class=\"num\">").Append(Mon(importe)).Append("</td></tr>");
            }
            // When the order has no lines, a single row spanning all eight columns says so,
            // keeping the table well-formed.
            if (i == 0)
                sb.Append("<tr><td colspan=\"8\" class=\"c\">Sin partidas</td></tr>");
            sb.Append("</tbody></table>");

            // Totales tomados del encabezado de la orden.
            decimal sub = Convert.ToDecimal(cab.Subtotal);
            // Totals are read from the order header, not recomputed from the line amounts above.
            decimal descuento = Convert.ToDecimal(cab.Descuento);
            decimal iva = Convert.ToDecimal(cab.Iva);
            decimal retencion = Convert.ToDecimal(cab.Retencion);
            decimal total = Convert.ToDecimal(cab.Total);

            sb.Append("<table class=\"totales\"><tr><td>Subtotal</td><td class=\"num\">").Append(Mon(sub)).Append("</td></tr>");
            // A discount row appears only for a positive discount and is shown with a leading
            // minus sign.
            if (descuento > 0m)
                sb.Append("<tr><td>Descuento</td><td class=\"num\">-").Append(Mon(descuento)).Append("</td></tr>");
            sb.Append("<tr><td>IVA</td><td class=\"num\">").Append(Mon(iva)).Append("</td></tr>");
            // Withholdings are stored as negative numbers. The row appears only when the value is
            // below zero and shows its absolute value after a minus sign, so -160 prints as
            // "-160.00".
            if (retencion < 0m)
                sb.Append("<tr><td>Retenciones</td><td class=\"num\">-").Append(Mon(-retencion)).Append("</td></tr>");
            sb.Append("<tr class=\"total\"><td>Total ").Append(S(moneda)).Append("</td><td class=\"num\">").Append(Mon(total)).Append("</td></tr></table>");
            if (!string.IsNullOrWhiteSpace((string)cab.Observaciones))
                sb.Append("<p><strong>Observaciones:</strong> ").Append(S((object)cab.Observaciones)).Append("</p>");
            sb.Append("</body></html>");
            string html = sb.ToString();

            // Template lookup, reading and filling all sit inside this try, so a missing file, a
            // query error or a regex timeout only logs a warning and keeps the basic HTML.
            try
            {
                string? ruta = await PlantillasPdf.ResolverRutaOrdenCompraAsync(db, ocId);
                if (ruta != null)
                {
                    // The template result replaces the basic page only when it is non-blank.
                    string? desdePlantilla = await BuildHtmlAsync(db, ruta, (object)cab, rs.ToList(), folio, moneda, emi, sub, iva, total);
                    if (!string.IsNullOrWhiteSpace(desdePlantilla))
                        html = desdePlantilla;
                }
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "[ORDEN-COMPRA] generar oc={Id}", ocId);
            }

            // The footer is injected after the choice between template and basic HTML, so both
            // variants carry it.
            string htmlFinal = _logos.InyectarPieGeneradoPor(html);

            // On a render exception the PDF stays null; the returned document still has the HTML.
            byte[]? pdf = null;
            try { pdf = await _pdf.RenderAsync(htmlFinal, new PdfOpciones { Etiqueta = "orden-compra" }); }
            catch (Exception ex) { _log.LogError(ex, "[ORDEN-COMPRA] render falló oc={Id}", ocId); }

            // Supplier and contact emails are trimmed, and a null email becomes an empty string
            // for the caller.
            return new OrdenCompraDocumento
            {
                OcId = ocId, Folio = folio,
                Proveedor = (string)cab.ProveedorNombre,
                ProveedorRfc = (string)cab.ProveedorRfc,
                EmailProveedor = ((string)cab.ProveedorEmail)?.Trim() ?? "",
                EmailContacto = ((string)cab.ContactoEmail)?.Trim() ?? "",
                Total = total, Moneda = moneda, Html = htmlFinal, Pdf = pdf, Anulada = anulada
            };
        }

        /// <summary>
        /// Escapes only &amp;, &lt; and &gt;. The ampersand is replaced first so the entities added
        /// by the later replacements are not escaped again.
        /// </summary>
        private static string Esc2(string? s) => (s ?? "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");

        /// <summary>Llena la plantilla HTML de la orden de compra con sus
        /// tokens y el bloque de partidas.</summary>
        private async Task<string?> BuildHtmlAsync(SqlConnection db, string ruta, object cab,
            IReadOnlyList<object> renglones, string folio, string moneda, EmisorFiscal emi,
            decimal sub, decimal iva, decimal total)
        {
            // Registering the code-pages provider is required before windows-1252 can be requested
            // from Encoding.GetEncoding; the template file is decoded with that code page.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            string tpl = await File.ReadAllTextAsync(ruta, Encoding.GetEncoding("windows-1252"));
            // Dapper's dynamic rows can be treated as string-keyed dictionaries, which is what V
            // reads from.
            var d = (IDictionary<string, object>)cab;
            // Company address tokens come from the first configuration row; with no row they all
            // resolve to empty strings through V.
            var conf = (await db.QueryFirstOrDefaultAsync<object>(@"SELECT TOP 1 * FROM dbo.ConfiguracionEmpresa")) as IDictionary<string, object>
                ?? new Dictionary<string, object>();

            // Serie and Folio are read again from the row so the template can place series and
            // number separately.
            string serie = V(d, "Serie"), numero = V(d, "Folio");
            string fechaStr = d.TryGetValue("FechaCreacion", out var fc) && fc is DateTime fd ? fd.ToString("dd/MM/yyyy", K) : "";

            // A null logo becomes an empty string, which then fails the data-URI check below and
            // yields an empty logo token.
            var logoDataUri = _logos.EmpresaLogo() ?? "";

            // Token values are escaped text except the amounts, which are formatted numbers.
            // OC_SERIE is blank and Folio holds the fallback "OC-{Id}" when the number is blank.
            // OC_TOTALTXT is filled only for MXN and is formatted with the current culture rather
            // than K.
            var tokens = new Dictionary<string, string>
            {
                ["OC_SERIE"] = Esc2(string.IsNullOrEmpty(numero) ? "" : serie),
                ["Folio"] = Esc2(string.IsNullOrEmpty(numero) ? folio : numero),
                ["OC_FECHA"] = Esc2(fechaStr),
                ["PROVEEDOR"] = Esc2(V(d, "ProveedorNombre")),
                ["PROV_NOMBRE"] = Esc2(V(d, "ProveedorNombre")),
                ["PROV_RFC"] = Esc2(V(d, "ProveedorRfc")),
                ["PROV_CONTACTO"] = Esc2(V(d, "ContactoNombre")),
                ["OC_TC"] = Esc2(moneda),
                ["O_NOMBRE"] = Esc2(emi.Nombre),
                ["O_RFC"] = Esc2(emi.Rfc),
                ["O_TEL"] = Esc2(emi.Telefono),
                ["O_EMAIL"] = Esc2(emi.Email),
                ["O_DOM"] = Esc2(V(conf, "Domicilio")),
                ["O_COL"] = Esc2(V(conf, "Colonia")),
                ["O_CIUDAD"] = Esc2(V(conf, "Ciudad")),
                ["O_EDO"] = Esc2(V(conf, "Estado")),
                ["O_CP"] = Esc2(V(conf, "CodigoPostal")),
                ["O_PAIS"] = Esc2(V(conf, "Pais")),
                ["O_LV"] = Esc2(V(conf, "LugarExpedicion")),
                ["O_RP"] = Esc2(V(conf, "RegimenFiscal")),
                ["Observaciones"] = Esc2(V(d, "Observaciones")),
                ["OC_TOTALTXT"] = Esc2(moneda == "MXN" ? total.ToString("$#,##0.00") : ""),
                ["OC_SUB"] = sub.ToString("#,##0.00", K),
                ["OC_SUBTXT"] = sub.ToString("#,##0.00", K),
                ["OC_IVA"] = iva.ToString("#,##0.00", K),
                ["OC_TOTAL"] = total.ToString("#,##0.00", K)
            };
            // Replacement is exact and case-sensitive on "{{KEY}}", with no spaces allowed inside
            // the braces.
            foreach (var kv in tokens)
                tpl = tpl.Replace("{{" + kv.Key + "}}", kv.Value);

            // Only data-URI images are placed in the logo token; any other logo value leaves it
            // empty.
            tpl = tpl.Replace("{{EMPRESA_LOGO}}",
                logoDataUri.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) ? logoDataUri : "");

            // ── Detalle OC — bucle {%for r in items%}…{%endfor%} ─────────
            var bucle = new Regex(@"\{%\s*for\s+r\s+in\s+items\s*%\}(.*?)\{%\s*endfor\s*%\}",
                RegexOptions.IgnoreCase | RegexOptions.Singleline, TimeSpan.FromSeconds(2));
            // The pattern matches lazily, so only the first loop block up to its nearest endfor is
            // expanded. A match taking more than two seconds throws, and the caller catches it.
            var m = bucle.Match(tpl);
            if (m.Success)
            {
                var rblock = new StringBuilder();
                foreach (var rrow in renglones)
                {
                    // Each row is the same Dapper dynamic object passed from GenerarAsync, read
                    // here by column name.
                    var r = (IDictionary<string, object>)rrow;
                    decimal cant = Convert.ToDecimal(r["Cantidad"], CultureInfo.InvariantCulture);
                    decimal precio = Convert.ToDecimal(r["PrecioUnitario"], CultureInfo.InvariantCulture);
                    decimal desc = Convert.ToDecimal(r["DescuentoPorc"], CultureInfo.InvariantCulture);
                    decimal importe = Math.Round(cant * precio * (1 - desc / 100m), 2);
                    // Each line repeats the loop body with its own values; the amount uses the
                    // same discount and rounding rule as the basic page.
                    rblock.Append(m.Groups[1].Value
                        .Replace("{{r.cantidad}}", Qty(cant))
                        .Replace("{{r.unidad}}", Esc2(V(r, "Unidad")))
                        .Replace("{{r.migo}}", Esc2(V(r, "MigoId")))
                        .Replace("{{r.entregado}}", Esc2(V(r, "EntregadoCantidad")))
                        .Replace("{{r.material}}", Esc2(V(r, "NumeroMaterial")))
                        .Replace("{{r.descripcion}}", Esc2(V(r, "Descripcion")))
                        .Replace("{{r.notas}}", Esc2(V(r, "Notas")))
                        .Replace("{{r.precio}}", precio.ToString("#,##0.00", K))
                        .Replace("{{r.importe}}", importe.ToString("#,##0.00", K)));
                }
                // The whole loop block, tags included, is replaced by the expanded rows; an order
                // with no lines leaves nothing in its place.
                tpl = tpl.Replace(m.Value, rblock.ToString());
            }

            // Any {{...}} left with no inner braces is removed, so unknown or unfilled tokens
            // never reach the PDF as literal text.
            tpl = Regex.Replace(tpl, @"\{\{[^{}]*\}\}", "", RegexOptions.None, TimeSpan.FromSeconds(2));

            return tpl;
        }
    }
}
