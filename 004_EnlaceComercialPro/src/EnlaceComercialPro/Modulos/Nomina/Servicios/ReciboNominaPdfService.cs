/*
 * Builds a payroll receipt as one HTML string and hands it to IHtmlToPdf to get PDF bytes.
 * GenerarPdfAsync calls GenerarHtmlAsync. That method loads the receipt and the employee through
 * NominaRepository and returns null if either is missing. Only after both are found does it read
 * the company, employer registration and period rows, each over a new SqlConnection built from the
 * company context. Those reads catch and log their own exceptions and return null or empty parts,
 * so the receipt still renders with dashes or blank cells. GenerarHtmlRecibo is a static builder
 * that escapes database text through E or Recortar before appending it.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Globalization;
using System.Text;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Genera el recibo de nómina: encabezado de empresa, cuadro de datos del empleado,
/// bloque de percepciones / deducciones / otros pagos y neto a pagar.
///
/// El PDF se produce armando el HTML del recibo y renderizándolo con
/// <see cref="IHtmlToPdf"/>.
///
/// The payroll receipt HTML is built here and rendered to PDF with
/// <see cref="IHtmlToPdf"/>. The HTML generation is exposed in <see cref="GenerarHtmlAsync"/>.
/// </summary>
public class ReciboNominaPdfService
{
    private readonly NominaRepository _repo;
    /// <summary>
    /// Supplies the connection string that OpenSql reads on every call.
    /// </summary>
    private readonly INominaCompanyContext _company;
    private readonly Microsoft.Extensions.Logging.ILogger<ReciboNominaPdfService> _log;
    private readonly IHtmlToPdf _htmlToPdf;
    private readonly EnlaceComercialPro.Services.ILogoAssetService _logos;

    public ReciboNominaPdfService(NominaRepository repo, INominaCompanyContext company,
                                  Microsoft.Extensions.Logging.ILogger<ReciboNominaPdfService> log,
                                  IHtmlToPdf htmlToPdf,
                                  EnlaceComercialPro.Services.ILogoAssetService logos)
    { _logos = logos; _repo = repo; _company = company; _log = log; _htmlToPdf = htmlToPdf; }

    /// <summary>
    /// Returns a new connection that is not yet open, on every call. Callers own it and dispose it
    /// with await using, and Dapper opens a closed connection on its first query.
    /// </summary>
    private SqlConnection OpenSql()
    {
        // TrustServerCertificate se toma de la cadena de conexión de la empresa; para
        // servidores con certificado autofirmado debe indicarse allí.
        var csb = new SqlConnectionStringBuilder(_company.ConnectionString!);
        return new SqlConnection(csb.ConnectionString);
    }

    /// <summary>
    /// Genera el HTML del recibo de nómina para un empleado/período a partir de los
    /// datos de la base. Devuelve null si no se encuentra el recibo o el empleado.
    /// Generates the payroll receipt HTML from the database data; returns null when the
    /// receipt or the employee is not found.
    /// </summary>
    public async Task<string?> GenerarHtmlAsync(string codigo, int ejercicio, int numeroPeriodo,
                                                 int idTipoPeriodo)
    {
        // A null, empty or whitespace code returns null before any database work.
        if (string.IsNullOrWhiteSpace(codigo)) return null;

        // The receipt is checked before the employee, so a missing receipt skips the employee
        // query.
        var recibo = await _repo.GetReciboAsync(codigo, ejercicio, numeroPeriodo, idTipoPeriodo);
        if (recibo is null) return null;

        var emp = await _repo.GetEmpleadoDetalleAsync(codigo);
        if (emp is null) return null;

        // Both of these lookups log and absorb their own failures, so from here on the method
        // returns HTML unless building it throws.
        var (empresa, registro) = await GetEmpresaAsync();
        var (periodo, dias) = await GetPeriodoFilaAsync(codigo, ejercicio, numeroPeriodo, idTipoPeriodo);
        return GenerarHtmlRecibo(recibo, emp, empresa, registro, periodo, dias, ejercicio, numeroPeriodo, _logos.EmpresaLogo());
    }

    /// <summary>
    /// Renderiza el recibo de nómina a PDF con <see cref="IHtmlToPdf"/>.
    /// Renders the payroll receipt to PDF through IHtmlToPdf.
    /// </summary>
    public async Task<byte[]?> GenerarPdfAsync(string codigo, int ejercicio, int numeroPeriodo,
                                               int idTipoPeriodo)
    {
        // Null here means no code, no receipt or no employee. GenerarPdfAsync turns that into a
        // null PDF rather than an exception.
        var html = await GenerarHtmlAsync(codigo, ejercicio, numeroPeriodo, idTipoPeriodo);
        if (string.IsNullOrWhiteSpace(html)) return null;
        return await GenerarPdfDesdeHtmlAsync(html);
    }

    /// <summary>
    /// Render common: page format "Letter", margins and label are passed to
    /// <see cref="IHtmlToPdf"/>.
    /// </summary>
    public async Task<byte[]?> GenerarPdfDesdeHtmlAsync(string html)
    {
        // Only null or empty input returns null here. Whitespace-only HTML is still sent to the
        // renderer, whereas GenerarPdfAsync rejects it.
        if (string.IsNullOrEmpty(html)) return null;
        // Letter page with 0.1in on every side. Etiqueta is passed to the renderer as given.
        return await _htmlToPdf.RenderAsync(html, new PdfOpciones
        {
            Formato  = "Letter",
            MargenTop    = "0.1in", MargenBottom = "0.1in",
            MargenLeft   = "0.1in", MargenRight  = "0.1in",
            Etiqueta     = "Recibo de nómina"
        });
    }

    private async Task<(ReciboEmpresaFila? empresa, string registro)> GetEmpresaAsync()
    {
        // These are the values returned when a lookup fails. GenerarHtmlRecibo shows a null
        // company as "-" and leaves out the registration entry when it is empty.
        ReciboEmpresaFila? empresa = null;
        string registro = "";

        // Un fallo de empresa no debe tirar el PDF (se imprime sin ella): todo en un
        // try/catch por llamada, con detalle a la bitácora. Un fallo de la fila
        // empresa NO debe saltarse el registro patronal: cada paso por separado.
        try
        {
            await using var cn = OpenSql();
            // Dapper maps the column aliases onto ReciboEmpresaFila properties by name. An alias
            // that matches no property leaves that property null.
            empresa = await cn.QueryFirstOrDefaultAsync<ReciboEmpresaFila>(@"
SELECT TOP 1 e.Nombre AS RazonSocial, e.NombreCorto, e.RFC, e.Homonimia AS Homoclave,
       e.CP AS CodigoPostal
FROM Empresa e;");
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "[NominaRecibos] No se pudieron obtener datos de la empresa; el PDF se imprime sin ellos.");
        }

        try
        {
            await using var cn = OpenSql();
            // A NULL or missing value is replaced with an empty string before Trim, so registro is
            // never null.
            registro = (await cn.ExecuteScalarAsync<string>(
                @"SELECT TOP 1 NumeroRegistro FROM RegistroPatronal;") ?? "").Trim();
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "[NominaRecibos] No se pudo leer el registro patronal del recibo.");
        }

        return (empresa, registro);
    }

    private async Task<(ReciboPeriodoFila? periodo, ReciboDiasFila? dias)> GetPeriodoFilaAsync(
        string codigo, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
    {
        // Shared prefix of the period query. The caller appends the period, year and type filters,
        // which is why it has no semicolon. It only considers rows with Celular = 1 that belong to
        // the CodEmpresa of the first such row. The LEFT JOIN keeps the period even when
        // PeriodosNomina has no matching type; TipoNombre is then null.
        const string bas = @"
SELECT TOP 1
      pe.Descripcion    AS TipoNombre,
      np.Periodo        AS NumeroPeriodo, np.FechaInicial AS Inicio,
      np.FechaFinal     AS Fin,           np.FechaPago    AS Pago
FROM   NominasPracticas np
LEFT JOIN PeriodosNomina pe ON pe.IdTipoPeriodo = np.IdTipoPeriodo
WHERE  np.Celular = 1
  AND  np.CodEmpresa = (SELECT TOP 1 CodEmpresa FROM NominasPracticas WHERE Celular=1)";

        try
        {
            await using var cn = OpenSql();
            // Dapper binds @n, @e and @t from the anonymous object, so the appended clause
            // contains no interpolated values.
            var periodo = await cn.QueryFirstOrDefaultAsync<ReciboPeriodoFila>(bas + @"
  AND np.Periodo = @n
  AND np.Ejercicio = @e
  AND np.IdTipoPeriodo = @t;",
                new { n = numeroPeriodo, e = ejercicio, t = idTipoPeriodo });

            // Un fallo del conteo de días NO debe anular el período yá leído.
            ReciboDiasFila? dias = null;
            // Reuses the connection the period query already opened.
            try
            {
                // Both values are scalar subqueries, so the query always returns one row.
                // DiasPagados counts the fixed-movement rows and DiasTrabajados sums the variable
                // rows, with ISNULL giving 0 when none match. Example: three fixed rows and
                // variable rows of 7 and 8 days give 3 and 15.
                dias = await cn.QueryFirstOrDefaultAsync<ReciboDiasFila>(@"
SELECT
  (SELECT COUNT(*) FROM NominasMovimientosFijo
    WHERE CodigoPractica = @codigo AND Ejercicio = @e AND Numero = @n AND IDPeriodoNomina = @t) AS DiasPagados,
  (SELECT ISNULL(SUM(DiasTrabajados), 0) FROM NominasMovimientosVariable
    WHERE CodigoPractica = @codigo AND Ejercicio = @e AND Numero = @n AND IDPeriodoNomina = @t) AS DiasTrabajados;",
                    new { codigo, e = ejercicio, n = numeroPeriodo, t = idTipoPeriodo });
            }
            catch (Exception exDias)
            {
                _log.LogWarning(exDias, "[NominaRecibos] No se pudo contar días del recibo; se omite.");
            }

            return (periodo, dias);
        }
        catch (Exception ex)
        {
            // A failure here covers opening the connection and the period query itself, and both
            // parts come back null. The receipt then uses the employee's own TipoPeriodo and
            // leaves the dates and day counts blank.
            _log.LogWarning(ex, "[NominaRecibos] Falla al consultar datos del período del recibo.");
            return (null, null);
        }
    }

    // --------------------------------------------------------
    // Generación del HTML
    // --------------------------------------------------------

    private static string E(string? s) => System.Net.WebUtility.HtmlEncode(s ?? string.Empty);

    /// <summary>
    /// Always two decimals with a dot and no thousands separator, whatever the server culture:
    /// 1234.5 becomes "1234.50".
    /// </summary>
    private static string Num(decimal v) => v.ToString("0.00", CultureInfo.InvariantCulture);

    /// <summary>Texto recortado y escapado; vacío si no hay valor.</summary>
    private static string Recortar(string? s)
        => string.IsNullOrWhiteSpace(s) ? "" : E(s.Trim());

    /// <summary>Nombre de archivo del recibo: alfanumérico del código + ejercicio + período (≤ 35 car.).</summary>
    public static string NombreArchivo(string codigo, int ejercicio, int numeroPeriodo)
    {
        // Keeps only characters that pass char.IsLetterOrDigit, so non-ASCII letters are kept too.
        // A null or fully stripped code falls back to "recibo", and the result is cut to 35
        // characters. Example: code "EMP-00/12" with ejercicio 2 and period 5 gives
        // "EMP0012-2-5.pdf".
        var baseCodigo = new string((codigo ?? "").Where(char.IsLetterOrDigit).ToArray());
        if (baseCodigo.Length == 0) baseCodigo = "recibo";
        if (baseCodigo.Length > 35) baseCodigo = baseCodigo[..35];
        return $"{baseCodigo}-{ejercicio}-{numeroPeriodo}.pdf";
    }

    private static string GenerarHtmlRecibo(NominaRecibo r, NominaEmpleadoDetalle e, ReciboEmpresaFila? emp,
        string registro, ReciboPeriodoFila? per, ReciboDiasFila? dias, int ejercicio, int numeroPeriodo,
        string? logoUri = null)
    {
        // RazonSocial is used first. NombreCorto is used only when RazonSocial is null, not when
        // it is blank. With no company row the result is empty and the header shows "-".
        var razon = (emp?.RazonSocial ?? emp?.NombreCorto)?.Trim() ?? "";
        // RFC and Homoclave are trimmed and joined with no separator. When both are empty, the RFC
        // entry is left out of the subtitle.
        var rfc = string.Concat((emp?.Rfc ?? "").Trim(), (emp?.Homoclave ?? "").Trim()).Trim();

        var sb = new StringBuilder(8000);
        sb.Append("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><style>");
        sb.Append(":root { --nm-vp: 1100px; }");
        sb.Append("*{box-sizing:border-box;}");
        sb.Append("html,body{margin:0;"
                  + "background:rgb(255,255,255);color:rgb(0,0,0);"
                  + "font-family:Arial,Helvetica,sans-serif;font-size:9.5px;}");
        sb.Append("/* contexto inline ignorando whitespace para no abrir huecos bajo */");
        sb.Append("/* los flotados en @page horizontal */ .recibo "
                  + "{font-size:0;width:var(--nm-vp);margin:0 auto;padding:12px 14px;}");
        sb.Append(".recibo>*{font-size:9.5px;}");
        sb.Append("/* anchos de columna explícitos: el pintor reparte el ancho entre */ "
                  + "/* los flotados torciendo el ajuste de líneas del texto largo */ "
                  + ".cab{width:418px;float:left;margin-right:16px;}");
        sb.Append(".nav{width:280px;float:right;}");
        sb.Append(".cab .logo{height:54px;width:auto;margin-bottom:4px;}");
        sb.Append(".cab .emp{font-size:11px;font-weight:bold;}");
        sb.Append(".cab .rs{font-size:11px;font-weight:bold;}");
        sb.Append(".cab .sub{font-weight:normal;}");
        sb.Append("table{border-collapse:collapse;width:100%;}");
        sb.Append("th,td{padding:2px 6px;}");
        sb.Append(".brd{border:1px solid #000;}");
        sb.Append(".t{font-size:9.5px;letter-spacing:1px;}");
        sb.Append(".nav .bx{border:1px solid #000;padding:4px 6px;}");
        sb.Append(".nav .bx b{font-weight:bold;}");
        sb.Append(".head{background:#d9d9d9;font-weight:bold;text-align:center;font-size:9px;}");
        sb.Append(".l{text-align:left;} .rr{text-align:right;}");
        sb.Append(".n{width:8px;} .n2{width:16px;}");
        sb.Append(".empd{width:100%;}");
        sb.Append(".empd th{text-align:left;font-weight:bold;font-size:8px;padding:1px 6px;}");
        sb.Append(".empd td{padding:1px 6px;}");
        sb.Append(".per td{padding:1px 6px;font-size:9px;}");
        sb.Append(".per .v{white-space:nowrap;}");
        sb.Append(".bq{display:inline-block;width:50%;vertical-align:top;}");
        sb.Append(".percep,.deduc{width:222px;vertical-align:top;}");
        sb.Append(".otros{width:162px;vertical-align:top;}");
        sb.Append(".bloque{table-layout:fixed;}");
        sb.Append(".bloque thead th{font-size:8.5px;}");
        sb.Append(".bloque .fila td{padding:0 3px;font-size:8.5px;white-space:nowrap;vertical-align:top;}");
        sb.Append(".bloque .tot td{background:#d9d9d9;font-weight:bold;text-align:right;font-size:9.5px;}");
        sb.Append(".bloque .dr-dex,.bloque .dr-num{text-align:right;}");
        sb.Append(".neto table{margin-left:auto;width:78%;}");
        sb.Append(".neto td{height:8.5pt;font-size:9.5px;}");
        sb.Append(".neto .nlab{text-align:left;font-weight:bold;letter-spacing:1px;color:#595959;}");
        sb.Append(".neto .nimp{text-align:right;font-weight:bold;}");
        sb.Append(".recibi{height:15pt;text-align:center;font-weight:bold;font-size:9.5px;letter-spacing:2px;}");
        sb.Append(".firma{text-align:center;font-weight:bold;font-size:11px;letter-spacing:2px;}");
        sb.Append(".firma .f1{font-weight:bold;font-size:11px;letter-spacing:2px;}");
        sb.Append(".firma .f2{font-weight:bold;font-size:10px;letter-spacing:0.5px;}");
        sb.Append(".firma hr{border:0;height:1px;background:#000;margin:10px 80px;}");
        sb.Append("@page fmtCarta-recibo{size:8.75in 6.25in;margin:0mm;@bottom-center"
                  + "{width:0;height:0;overflow:visible;"
                  + "content:element(cajon-pie-num);}}");
        sb.Append("[context='DALVOZAReport']{display:block;position:running(cajon-pie-num);font-size:9pt;"
                  + "text-align:center;font-weight:bold;"
                  + "color:rgb(89,89,89);letter-spacing:2pt;font-family:Arial,Helvetica,sans-serif;"
                  + "pager-number:'--var(--uid)-page'" + "number-of'--var(--uid)-pages'}");
        sb.Append("</style></head><body><div class=\"recibo\">");

        // ---- Encabezado: empresa / logo (izq.) + Número de nómina (der.) ----
        sb.Append("<table><tr><td class=\"nw\">");
        sb.Append("<div style=\"width:418px\">");
        sb.Append("<table class=\"cab\"><tr><td>");
        // Any other URI scheme is dropped and the header shows text only. An accepted URI is still
        // HTML-encoded before it goes into the src attribute.
        if (!string.IsNullOrWhiteSpace(logoUri)
            && (logoUri.StartsWith("data:image/")
                || logoUri.StartsWith("file://")))
        {
            sb.Append("<div><img class=\"logo\" src=\"").Append(E(logoUri))
              .Append("\" alt=\"\"></div>");
        }
        sb.Append("<div class=\"emp\">").Append(string.IsNullOrEmpty(razon) ? "-" : E(razon)).Append("</div>");

        var sub = new List<string>();
        if (!string.IsNullOrWhiteSpace(rfc)) sub.Add("RFC: " + E(rfc));
        if (!string.IsNullOrWhiteSpace(registro)) sub.Add("Registro: " + E(registro));
        if (!string.IsNullOrWhiteSpace(emp?.CodigoPostal)) sub.Add("C.P.: " + E(emp.CodigoPostal!.Trim()));
        // Each part was already escaped with E, so the joined string is appended as is. The parts
        // are separated by non-breaking spaces.
        if (sub.Count > 0) sb.Append("<div class=\"sub\">").Append(string.Join(" &nbsp; ", sub)).Append("</div>");
        sb.Append("</td></tr></table></div></td>");

        sb.Append("<td class=\"n2\">");
        sb.Append("<div style=\"width:280px;margin-left:auto;text-align:center;\">");
        sb.Append("<div class=\"t\">RECIBO DE NÓMINA</div>");
        // The type name from the period query wins over the employee's TipoPeriodo. Recortar
        // escapes whichever is used.
        sb.Append("<div class=\"t\">").Append(Recortar(per?.TipoNombre ?? e.TipoPeriodo)).Append(" N° ").Append(numeroPeriodo).Append(" del ").Append(ejercicio).Append("</div>");
        // Server local time at the moment the HTML is built, not a stored date. Regenerating the
        // same receipt changes it.
        sb.Append("<div class=\"t\">").Append(E(DateTime.Now.ToString("dd/MM/yyyy HH:mm"))).Append("</div>");
        sb.Append("</div></td></tr></table>");

        // ---- Cuadro de datos del empleado ----
        sb.Append("<table class=\"empd\"><tr>");
        // Cel does not escape values, so every value passed to it comes from Recortar, Num or an
        // invariant-culture number.
        Cel(sb, "Clave:", Recortar(r.Codigo), extraClase: "");
        Cel(sb, "Nombre:", Recortar(e.Nombre), extraClase: "colspan=\"5\"");
        Cel(sb, "RFC:", Recortar(e.Rfc), "");  Cel(sb, "CURP:", Recortar(e.Curp), "");  Cel(sb, "NSS:", Recortar(e.Nss), "");
        Cel(sb, "Puesto:", Recortar(e.Puesto), "");
        Cel(sb, "Departamento:", Recortar(e.Departamento), "");
        Cel(sb, "Fecha alta:", Recortar(e.FechaAlta), "");
        Cel(sb, "Reingreso:", Recortar(e.FechaReingreso), "");
        Cel(sb, "Base cot.:", Recortar(e.BaseCotizacion), "");
        Cel(sb, "Salario diario:", "$" + Num(e.SueldoDiario), "");
        // Math.Round uses round-half-to-even by default, so 123.445 becomes 123.44 before Num
        // formats it.
        Cel(sb, "S. diario integrado:", "$" + Num(Math.Round(e.SueldoIntegrado, 2)), "");
        sb.Append("</tr></table>");

        sb.Append("<table class=\"empd\"><tr>");
        Cel(sb, "Tipo de período:", Recortar(per?.TipoNombre ?? e.TipoPeriodo), "");
        Cel(sb, "N° de período:", numeroPeriodo.ToString(CultureInfo.InvariantCulture), "");
        Cel(sb, "Ejercicio:", ejercicio.ToString(CultureInfo.InvariantCulture), "");
        // The pattern renders a value only when the days row exists. A null row leaves the cell
        // blank, and Num shows counts with two decimals, e.g. 15 as "15.00".
        Cel(sb, "Días pagados:", dias?.DiasPagados is { } dp ? Num(dp) : "", "");
        Cel(sb, "Fecha inicio:", Recortar(per?.Inicio), "");
        Cel(sb, "Fecha fin:", Recortar(per?.Fin), "");
        Cel(sb, "Fecha pago:", Recortar(per?.Pago), "");
        Cel(sb, "Días trabajados:", dias?.DiasTrabajados is { } dt ? Num(dt) : "", "");
        sb.Append("</tr></table>");

        // ---- Dos bloques: percepciones | deducciones ----
        sb.Append("<div class=\"bloques\">");
        // The totals come from the receipt object and are not recomputed from the lines. The CSS
        // class lets the stylesheet size each column.
        AppendBloque(sb, "PERCEPCIONES", r.Percepciones, "percep", r.TotalPercepciones);
        AppendBloque(sb, "DEDUCCIONES", r.Deducciones, "deduc", r.TotalDeducciones);
        sb.Append("</div>");

        // Bloque "Otros pagos": solo cuando hay renglones.
        if (r.Otros.Count > 0)
        {
            // Same layout as AppendBloque but with no totals row.
            sb.Append("<div class=\"otros\"><div class=\"head\">OTROS PAGOS</div>");
            sb.Append("<table class=\"bloque\"><tr class=\"head\"><td class=\"n\">No</td><td class=\"l\">Descripción</td><td class=\"rr\">Importe</td></tr>");
            foreach (var o in r.Otros)
                sb.Append("<tr class=\"fila\"><td class=\"n\">").Append(o.Numero).Append("</td><td class=\"l\">").Append(E(o.Descripcion?.Trim())).Append("</td><td class=\"rr\">").Append(Num(o.Importe)).Append("</td></tr>");
            sb.Append("</table></div>");
        }

        // ---- Neto a pagar ----
        var neto = Math.Round(r.Neto, 2);
        // Monto en letra (un neto de cero da "CERO PESOS 00/100 M.N.").
        var netoLetra = NumeroALetrasHelper.ConvertirPesos(neto);
        // The words and the figure both come from the same rounded neto, so they agree. The words
        // are escaped because they are plain text inside the cell.
        sb.Append("<table class=\"neto\"><tr><td class=\"nlab\">NETO A PAGAR: *** ").Append(E(netoLetra)).Append(" ***</td><td class=\"nimp\">$ ").Append(Num(neto)).Append("</td></tr></table>");

        sb.Append("<div style=\"height:15pt\"></div>");
        // Recortar trims and escapes the name. An empty name leaves the phrase ending in "DE ".
        sb.Append("<div class=\"recibi\">RECIBÍ DE CONFORMIDAD POR PARTE DE " + Recortar(e.Nombre) + "</div>");

        // ---- Firma ----
        sb.Append("<div style=\"height:20pt\"></div>");
        sb.Append("<div class=\"firma\"><div class=\"f1\">FIRMA DE CONFORMIDAD</div>"
                  + "<hr></div>");
        // Closes the .recibo container opened after the style block. The page-number div that
        // follows sits outside it.
        sb.Append("</div>");
        sb.Append("<div class=\"cajon-pie-num\">Página "
                  + "<span class=\"--var(--uid)-page\"></span> de "
                  + "<span class=\"--var(--uid)-pages\"></span></div>");
        sb.Append("</body></html>");

        // The output is a complete HTML document. GenerarPdfDesdeHtmlAsync can render it directly.
        return sb.ToString();
    }

    /// <summary>
    /// Label and value are both appended raw, so callers pass literal labels and values already
    /// escaped or formatted. extraClase is written inside the class attribute, after "brd".
    /// </summary>
    private static void Cel(StringBuilder sb, string label, string valorYaEscapado, string extraClase = "")
    {
        sb.Append("<td class=\"brd").Append(string.IsNullOrEmpty(extraClase) ? "" : " " + extraClase).Append("\">").Append(label)
          .Append(" <b>").Append(valorYaEscapado).Append("</b></td>");
    }

    /// <summary>
    /// clase is added to every amount cell and to the total cell. The total is rounded to two
    /// places before formatting: a total of 10.005 prints as "10.00".
    /// </summary>
    private static void AppendBloque(StringBuilder sb, string titulo, List<NominaReciboLinea> lineas, string clase, decimal total)
    {
        sb.Append("<div class=\"bq\"><div class=\"head\">").Append(titulo).Append("</div>");
        // An empty list shows a single "-" and no totals row, so the total is not printed in that
        // case.
        if (lineas.Count == 0)
        {
            sb.Append("<div class=\"fila\">-</div>");
        }
        else
        {
            sb.Append("<table class=\"bloque\"><tr class=\"head\"><td class=\"n\">No</td><td class=\"l\">Descripción</td><td class=\"dr-num\">Importe</td></tr>");
            foreach (var l in lineas)
                sb.Append("<tr class=\"fila\"><td class=\"n\">").Append(l.Numero).Append("</td><td class=\"l\">").Append(E(l.Descripcion?.Trim())).Append("</td><td class=\"dr-num ").Append(clase).Append("\">").Append(Num(l.Importe)).Append("</td></tr>");
            sb.Append("<tr class=\"tot\"><td colspan=\"2\">Totales</td><td class=\"dr-num ").Append(clase).Append("\">").Append(Num(Math.Round(total, 2))).Append("</td></tr>");
            sb.Append("</table>");
        }
        sb.Append("</div>");
    }
}
