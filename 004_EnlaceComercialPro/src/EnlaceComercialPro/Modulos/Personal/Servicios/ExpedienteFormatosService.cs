/*
 * Written from its callers (ExpedientesFormatosController, PaquetePlantaService, the mobile API):
 * the print formats of an employee file. PdfAsync draws the labour contract or the badge of one file
 * (ExpedientesDatos.ObtenerAsync) as HTML and renders it through IHtmlToPdf; GafetesLoteAsync puts
 * the badges of many files in one PDF; CaratulaPlantaPdfAsync draws a work centre's cover (its files
 * in dbo.ExpedientesEmpleados.Centro, and the package text PaquetePlantaService passes). Results are
 * (bytes, mime): a null mime means no file was found; when the PDF server gives no bytes the bytes
 * are empty and the second value is JSON carrying the HTML, so the page can print it.
 */
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed class ExpedienteFormatosService
{
    /// <summary>
    /// PdfAsync only tests for TipoContrato. Any other tipo, not just TipoGafete, draws a badge.
    /// </summary>
    public const string TipoContrato = "contrato";
    public const string TipoGafete = "gafete";
    public static readonly string[] Tipos = { TipoContrato, TipoGafete };

    /// <summary>
    /// The es-MX culture drives every date, money value and number-to-text conversion in the HTML
    /// helpers below.
    /// </summary>
    private static readonly CultureInfo Es = CultureInfo.GetCultureInfo("es-MX");
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IHtmlToPdf _pdf;

    public ExpedienteFormatosService(IPersonalConnectionAccessor cs, IHtmlToPdf pdf) { _cs = cs; _pdf = pdf; }

    /// <summary>
    /// For example, ("gafete", 42) gives "gafete-42", which PdfAsync uses as the page title.
    /// </summary>
    public static string Nombre(string tipo, int id) => $"{tipo}-{id}";

    public static Task<IEnumerable<int>> EmpleadoIdsPorCentroAsync(SqlConnection db, int centro, bool pendientes) =>
        ExpedientesDatos.ActivosParaGafeteAsync(db, centro, pendientes);

    /// <summary>Nombre del centro de trabajo; null si no existe.</summary>
    public static Task<string?> ObtenerConexionPorCentroAsync(SqlConnection db, int centro) =>
        db.ExecuteScalarAsync<string?>("SELECT Nombre FROM dbo.CentrosTrabajo WHERE Id = @centro", new { centro });

    /// <summary>
    /// Converts the value with the es-MX culture and then HTML-encodes it, so a null value becomes
    /// "". Every field taken from an employee file or from the contract options goes through here.
    /// </summary>
    private static string H(object? v) => WebUtility.HtmlEncode(Convert.ToString(v, Es) ?? "");
    /// <summary>
    /// A non-null DateTime? arrives boxed as a DateTime, so nullable dates format too. Any other
    /// value, including null or a date stored as text, prints as "".
    /// </summary>
    private static string Fecha(object? v) => v is DateTime d ? d.ToString("dd/MM/yyyy", Es) : "";
    /// <summary>
    /// A value such as 350.5 prints as "$350.50". A value that cannot convert to decimal throws
    /// rather than printing blank.
    /// </summary>
    private static string Dinero(object? v) => v is null ? "" : Convert.ToDecimal(v, Es).ToString("C2", Es);

    /// <summary>
    /// Only the title is encoded here; cuerpo is inserted as given. The .gafete rule gives each
    /// badge a fixed card size and keeps one badge from splitting across a page break.
    /// </summary>
    private static string Pagina(string titulo, string cuerpo) =>
        "<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>" + H(titulo) + "</title><style>"
        + "body{font-family:Arial,sans-serif;font-size:11pt}table{border-collapse:collapse;width:100%}"
        + "td,th{border:1px solid #999;padding:4px;text-align:left}.gafete{display:inline-block;width:8.5cm;height:5.4cm;"
        + "border:1px solid #333;margin:4px;padding:8px;vertical-align:top;page-break-inside:avoid}</style></head><body>"
        + cuerpo + "</body></html>";

    /// <summary>
    /// e is the dynamic file row from ExpedientesDatos.ObtenerAsync. When o is null, the contract
    /// uses a default ContratoLaboralOpciones.
    /// </summary>
    internal static string Contrato(dynamic e, ContratoLaboralOpciones? o)
    {
        o ??= new ContratoLaboralOpciones();
        var s = new StringBuilder();
        // The start date uses o.FechaInicio and falls back to the hire date, and the "hasta"
        // clause appears only when FechaFin is set. The signing date is always today, not a stored
        // value.
        s.Append("<h2>Contrato individual de trabajo por ").Append(H(o.Tipo).ToLowerInvariant()).Append("</h2>")
         .Append("<p>Trabajador: <b>").Append(H(e.NombreCompleto)).Append("</b>, CURP ").Append(H(e.Curp))
         .Append(", RFC ").Append(H(e.Rfc)).Append(", NSS ").Append(H(e.Nss))
         .Append(", nacionalidad ").Append(H(o.Nacionalidad)).Append(", estado civil ").Append(H(o.EstadoCivil))
         .Append(", con domicilio en ").Append(H(o.DomicilioTrabajador)).Append(".</p>")
         .Append("<p>Puesto: ").Append(H(e.Puesto)).Append(". Departamento: ").Append(H(e.Departamento))
         .Append(". Lugar de trabajo: ").Append(H(o.LugarTrabajo)).Append(".</p>")
         .Append("<p>Vigencia: desde ").Append(Fecha(o.FechaInicio ?? (DateTime?)e.FechaIngreso))
         .Append(o.FechaFin is null ? "" : " hasta " + Fecha(o.FechaFin)).Append(".</p>")
         .Append("<p>Horario: ").Append(H(o.Horario)).Append(". Días de descanso: ").Append(H(o.DiasDescanso)).Append(".</p>")
         .Append("<p>Salario diario: ").Append(Dinero(e.SalarioDiario)).Append(". Forma de pago: ").Append(H(o.FormaPago)).Append(".</p>")
         .Append("<p>Lugar y fecha de firma: ").Append(H(o.LugarFirma)).Append(", ").Append(DateTime.Today.ToString("dd/MM/yyyy", Es)).Append(".</p>")
         .Append("<table><tr><td style=\"height:3cm;vertical-align:bottom\">").Append(H(o.Representante)).Append("<br>El patrón</td>")
         .Append("<td style=\"vertical-align:bottom\">").Append(H(e.NombreCompleto)).Append("<br>El trabajador</td></tr></table>");
        return s.ToString();
    }

    /// <summary>
    /// The badge number is CodigoNomina, or the file Id when CodigoNomina is null.
    /// </summary>
    internal static string Gafete(dynamic e) =>
        "<div class=\"gafete\"><h3>" + H(e.NombreCompleto) + "</h3><p>" + H(e.Puesto) + "<br>" + H(e.Departamento)
        + "</p><p>No. " + H(e.CodigoNomina ?? e.Id) + "<br>NSS " + H(e.Nss) + "</p></div>";

    /// <summary>
    /// A null or empty PDF gives empty bytes, and the mime slot carries JSON of the form {"html":
    /// ...} so the page can print the HTML itself.
    /// </summary>
    private async Task<(byte[]? bytes, string? mime)> RenderAsync(string html)
    {
        var pdf = await _pdf.RenderAsync(html);
        return pdf is { Length: > 0 } ? (pdf, "application/pdf") : ([], JsonSerializer.Serialize(new { html }));
    }

    public async Task<(byte[]? bytes, string? mime)> PdfAsync(string tipo, int id, ContratoLaboralOpciones? contrato)
    {
        // Each call opens its own connection from the ZALSAZO connection string.
        using var db = new SqlConnection(_cs.GetConexionZALSAZO());
        var e = await ExpedientesDatos.ObtenerAsync(db, id);
        if (e == null) return (null, null);
        string cuerpo = tipo == TipoContrato ? Contrato(e, contrato) : Gafete(e);
        return await RenderAsync(Pagina(Nombre(tipo, id), cuerpo));
    }

    /// <summary>
    /// Ids with no file are skipped, and total counts only the badges drawn. For example, ids [3,
    /// 7, 9] with 7 missing gives two badges and a total of 2. A repeated id gives a repeated
    /// badge.
    /// </summary>
    public async Task<(byte[]? bytes, string? mime, int total)> GafetesLoteAsync(List<int> ids)
    {
        using var db = new SqlConnection(_cs.GetConexionZALSAZO());
        var s = new StringBuilder();
        var total = 0;
        foreach (var id in ids)
        {
            var e = await ExpedientesDatos.ObtenerAsync(db, id);
            if (e == null) continue;
            // The dynamic argument makes the Gafete call dynamic, so the cast gives the Append
            // call a definite string.
            s.Append((string)Gafete(e));
            total++;
        }
        // When no id matched, the method returns without calling the PDF server.
        if (total == 0) return (null, null, 0);
        var (bytes, mime) = await RenderAsync(Pagina("Gafetes", s.ToString()));
        return (bytes, mime, total);
    }

    /// <summary>Carátula del centro: sus expedientes y el texto del paquete. (pdf, html); html null si el centro no tiene expedientes.</summary>
    public async Task<(byte[]? pdf, string? html)> CaratulaPlantaPdfAsync(int centroId, bool bajas, bool puesto, bool ingreso, string? source)
    {
        using var db = new SqlConnection(_cs.GetConexionZALSAZO());
        // This is null when the centre does not exist, and the cover then shows the centre id
        // instead.
        var nombre = await ObtenerConexionPorCentroAsync(db, centroId);
        // With bajas false, SQL's <> also drops rows whose Estatus is NULL, not only those marked
        // 'BAJA'.
        var filas = (await db.QueryAsync<(string? Nombre, string? Puesto, DateTime? Ingreso, string? Estatus)>(
            @"SELECT NombreCompleto, Puesto, FechaIngreso, Estatus FROM dbo.ExpedientesEmpleados
WHERE Centro = @centroId AND (@bajas = 1 OR Estatus <> 'BAJA') ORDER BY NombreCompleto", new { centroId, bajas })).ToList();
        // A centre with no files still gets a cover when there is package text.
        if (filas.Count == 0 && string.IsNullOrEmpty(source)) return (null, null);
        var html = Pagina("Carátula " + centroId, Caratula(nombre ?? centroId.ToString(Es), filas, bajas, puesto, ingreso, source));
        // Unlike RenderAsync, an empty PDF here comes back as null alongside the raw HTML, not as
        // JSON.
        var pdf = await _pdf.RenderAsync(html);
        return (pdf is { Length: > 0 } ? pdf : null, html);
    }

    /// <summary>
    /// The puesto and ingreso flags each add a column. The bajas flag both widens the query and
    /// adds the status column.
    /// </summary>
    internal static string Caratula(string centro, List<(string? Nombre, string? Puesto, DateTime? Ingreso, string? Estatus)> filas,
        bool bajas, bool puesto, bool ingreso, string? source)
    {
        var s = new StringBuilder("<h2>Centro de trabajo: ").Append(H(centro)).Append("</h2><table><tr><th>#</th><th>Nombre</th>");
        if (puesto) s.Append("<th>Puesto</th>");
        if (ingreso) s.Append("<th>Ingreso</th>");
        if (bajas) s.Append("<th>Estatus</th>");
        s.Append("</tr>");
        var n = 0;
        foreach (var f in filas)
        {
            // Rows are numbered from 1 in query order, which is alphabetical by name.
            s.Append("<tr><td>").Append(++n).Append("</td><td>").Append(H(f.Nombre)).Append("</td>");
            if (puesto) s.Append("<td>").Append(H(f.Puesto)).Append("</td>");
            if (ingreso) s.Append("<td>").Append(Fecha(f.Ingreso)).Append("</td>");
            if (bajas) s.Append("<td>").Append(H(f.Estatus)).Append("</td>");
            s.Append("</tr>");
        }
        s.Append("</table>");
        // El texto del paquete ya viene codificado para HTML.
        if (!string.IsNullOrEmpty(source)) s.Append("<p>").Append(source.Replace("\n", "<br>")).Append("</p>");
        return s.ToString();
    }
}
