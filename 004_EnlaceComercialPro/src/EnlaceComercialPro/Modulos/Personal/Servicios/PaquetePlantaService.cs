/*
 * Builds the text of a work center's cover sheet for one month and packs that cover, the payroll
 * receipts and the uploaded official documents into an in-memory ZIP. CargarAsync reads employees,
 * receipts and documents in one connection, and it first checks which optional tables and columns
 * exist. BuildSource turns those rows into the HTML-encoded source text that
 * ExpedienteFormatosService renders as the cover PDF. CaratulaAsync returns only that cover, while
 * PaqueteAsync loads the receipt XML too. It writes the cover, each receipt's XML, one merged
 * receipts PDF and each document file as ZIP entries, and falls back to HTML wherever a PDF comes
 * back empty.
 */
using System.IO.Compression;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Paquete de documentos por planta: arma la carátula del centro de trabajo
/// para un periodo y el ZIP con la carátula, los recibos de nómina (XML y un
/// PDF con todos los recibos) y los documentos oficiales cargados al centro.
/// </summary>
public sealed class PaquetePlantaService
{
    /// <summary>
    /// Supplies both the connection string used by CargarAsync and the slug used to locate uploaded
    /// files.
    /// </summary>
    private readonly IPersonalConnectionAccessor cs;
    private readonly IConfiguration config;
    private readonly ILogoAssetService logos;
    private readonly IHtmlToPdf pdf;
    private readonly ExpedienteFormatosService formatos;
    private readonly ILogger<PaquetePlantaService> log;

    public PaquetePlantaService(IPersonalConnectionAccessor cs, IConfiguration config,
        ICompanyContext company, ILogoAssetService logos, IHtmlToPdf pdf,
        ExpedienteFormatosService formatos, ILogger<PaquetePlantaService> log)
    {
        this.cs = cs; this.config = config;
        this.logos = logos; this.pdf = pdf; this.formatos = formatos; this.log = log;
    }

    /// <summary>
    /// HTML-encodes text bound for the cover source, and null becomes an empty string so Append
    /// never receives null.
    /// </summary>
    private static string S(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");
    /// <summary>
    /// Formats dates as day/month/year with the es-MX culture; a null date yields an empty string,
    /// which leaves a blank field in the cover line.
    /// </summary>
    private static string F(DateTime? d) => d is { } v ? v.ToString("dd/MM/yyyy", CulturaEs) : "";
    private string Slug() => cs.Slug;

    /// <summary>
    /// Shared culture for month names, dates and amounts, so output does not depend on the server's
    /// current culture.
    /// </summary>
    private static readonly System.Globalization.CultureInfo CulturaEs =
        System.Globalization.CultureInfo.GetCultureInfoByIetfLanguageTag("es-MX");

    /// <summary>Nombre completo del mes del periodo ("yyyy-MM"), con la
    /// inicial en mayúscula.</summary>
    public static string NombreMes(string periodo)
    {
        // Throws FormatException unless the period parses exactly as a four-digit year, a hyphen
        // and a two-digit month.
        var baseMes = DateTime.ParseExact(periodo, "yyyy-MM", System.Globalization.CultureInfo.InvariantCulture);
        var nombre = baseMes.ToString("MMMM", CulturaEs);
        // es-MX month names come out in lower case, so only the first character is uppercased and
        // the rest is kept as is.
        return char.ToUpper(nombre[0]) + nombre[1..];
    }

    /// <summary>Carga las personas del centro y, si se pidieron y su origen
    /// existe en la base, los recibos de nómina y los documentos oficiales del
    /// periodo. <paramref name="conXml"/> trae además el XML comprimido de
    /// cada recibo.</summary>
    private async Task<PaqueteDatos> CargarAsync(int centroId, string periodo, bool recibos,
        bool docs, bool conXml)
    {
        var m = new PaqueteDatos();
        // inicio is the first day of the month and fin its last day; for a 30-day month fin is day
        // 30, because AddMonths(1) reaches the next month's first day and AddDays(-1) steps back
        // one.
        var inicio = DateTime.ParseExact(periodo, "yyyy-MM", System.Globalization.CultureInfo.InvariantCulture);
        var fin = inicio.AddMonths(1).AddDays(-1);
        using var conn = new SqlConnection(cs.GetConexionIBC());
        // Probes whether the report-date column exists, which decides below whether employees are
        // filtered by activity in the period or all assigned employees are taken.
        var conFechasReporte = (await conn.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('dbo.Empleado', 'FechaReportBaja') IS NULL THEN 0 ELSE 1 END")) == 1;

        // Con fechas de reporte, solo personas activas en ese periodo (alta
        // antes del fin y, si tienen baja, posterior al inicio).
        var sqlEmpleados = conFechasReporte
            ? """
              SELECT ide.id AS Id,
                     LTRIM(RTRIM(ISNULL(ide.ap, '') + ISNULL(' ' + ide.am, '') + ISNULL(' ' + ide.nom, ''))) AS NombreCompleto,
                     ide.Curp
              FROM dbo.Empleado ide
              INNER JOIN dbo.Adscripcion ads ON ads.IdE = ide.id
              WHERE ads.Cct = @centroId
                AND ide.Curp IS NOT NULL AND LEN(ide.Curp) > 0
                AND (ide.FechaReportAlta IS NULL OR ide.FechaReportAlta <= @fin)
                AND (ide.FechaReportBaja IS NULL OR ide.FechaReportBaja > @ini)
              """
            : """
              SELECT ide.id AS Id,
                     LTRIM(RTRIM(ISNULL(ide.ap, '') + ISNULL(' ' + ide.am, '') + ISNULL(' ' + ide.nom, ''))) AS NombreCompleto,
                     ide.Curp
              FROM dbo.Empleado ide
              INNER JOIN dbo.Adscripcion ads ON ads.IdE = ide.id
              WHERE ads.Cct = @centroId
                AND ide.Curp IS NOT NULL AND LEN(ide.Curp) > 0
              """;
        // Sorted by full name in memory, so the cover's order does not depend on which of the two
        // queries ran.
        m.Empleados = (await conn.QueryAsync<EmpleadoFila>(sqlEmpleados,
            new { centroId, ini = inicio, fin })).OrderBy(p => p.NombreCompleto).ToList();

        // Only distinct non-blank CURPs are used to match receipts; if none remain, the receipts
        // lookup is skipped entirely.
        var curps = m.Empleados.Select(p => p.Curp).Where(c => !string.IsNullOrWhiteSpace(c)).Distinct().ToList();

        // The && chain short-circuits, so the table-existence probe runs only when receipts were
        // requested and there is at least one CURP.
        var hayRecibos = recibos && curps.Count > 0
            && (await conn.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID('otros_nomina.dbo.Recibos') IS NULL THEN 0 ELSE 1 END")) == 1;
        if (hayRecibos)
        {
            // When the status column is missing, NULL is selected in its place, every EstadoSat
            // stays null and the cancellation filter removes nothing.
            var conEstadoSat = (await conn.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN COL_LENGTH('otros_nomina.dbo.Recibos', 'EstadoSat') IS NULL THEN 0 ELSE 1 END")) == 1;
            // Dapper expands @curps into an IN list. The upper bound is the next month's first day
            // with a strict <, so payments at any time on the last day still count. XmlGz is
            // selected only when conXml is set and otherwise stays null.
            m.Recibos = (await conn.QueryAsync<ReciboFila>(
                "SELECT r.Id, r.UUID AS Uuid, r.CURP AS Curp, r.NombreReceptor, r.TipoNomina, r.FechaPago, "
                + "r.FechaInicialPago, r.FechaFinalPago, r.Total" +
                (conEstadoSat ? ", r.EstadoSat" : ", CAST(NULL AS varchar(20)) AS EstadoSat") +
                (conXml ? ", r.XmlGz" : "") +
                " FROM otros_nomina.dbo.Recibos r WHERE r.CURP IN @curps AND r.FechaPago >= @ini AND r.FechaPago < @sig "
                + "ORDER BY r.NombreReceptor, r.FechaPago",
                new { curps, ini = inicio, sig = fin.AddDays(1) })).ToList();
            // Los recibos cancelados ante el SAT no se listan ni se descargan.
            m.Recibos.RemoveAll(x => string.Equals(x.EstadoSat, "Cancelado", StringComparison.OrdinalIgnoreCase));
        }

        // Documents are read only when requested and when the table exists. Rows are matched on
        // ProveedorId, must not be deleted, and must have a PeriodoNomina starting with the period
        // text; types beginning with NOM- are excluded.
        if (docs && (await conn.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID('docsprov.DocumentoProveedor') IS NULL THEN 0 ELSE 1 END")) == 1)
        {
            m.Documentos = (await conn.QueryAsync<DocumentoFila>(
                "SELECT Id, TipoDocumento, Descripcion, NombreOriginal, RutaArchivo, ContentType, FechaSubida, "
                + "CentroTrabajoId FROM docsprov.DocumentoProveedor "
                + "WHERE ProveedorId=@centroId AND TipoDocumento NOT LIKE 'NOM-%' "
                + "AND EliminadoUtc IS NULL AND PeriodoNomina LIKE @periodo + '%'",
                new { periodo, centroId })).ToList();
        }

        // Lists that were not loaded keep their empty initial value, so callers never receive null
        // collections.
        return m;
    }

    /// <summary>Texto de la carátula con las secciones pedidas: relación de
    /// recibos y de documentos oficiales, con los avisos de personas sin
    /// recibo y de documentos obligatorios faltantes.</summary>
    private static string BuildSource(string periodo, PaqueteDatos m, PaquetePlantaOpciones o)
    {
        // Text from the database passes through S before it is appended; counts, amounts and
        // formatted dates are appended directly.
        var src = new StringBuilder();
        src.Append("Paquete del centro de trabajo con corte al período ")
           .Append(S(NombreMes(periodo))).Append(":\n\n");

        if (o.Recibos)
        {
            src.Append("Recibos de nómina (").Append(m.Recibos.Count).Append("):\n");
            if (m.Recibos.Count == 0)
                src.Append("- No se encontraron recibos de nómina en el período.\n");
            else
            {
                src.Append("Relación de recibos de nómina:\n").Append("(Nombre; Tipo; Período de pago; Fecha de pago)\n");
                // A TipoNomina of TRAB is labeled Trabajador, and any other value, null included,
                // is labeled Funcionario. A null Total is shown and summed as zero, and N2 with
                // es-MX gives two decimals with group separators, e.g. 12345.5 becomes 12,345.50.
                foreach (var r in m.Recibos)
                    src.Append(" - ").Append(S(r.NombreReceptor)).Append("; ")
                       .Append(r.TipoNomina == "TRAB" ? "Trabajador" : "Funcionario")
                       .Append("; ").Append(F(r.FechaInicialPago)).Append(" al ").Append(F(r.FechaFinalPago))
                       .Append("; ").Append(F(r.FechaPago))
                       .Append("; UUID: ").Append(S(r.Uuid)).Append("; Neto: $")
                       .Append((r.Total ?? 0).ToString("N2", CulturaEs)).Append(";\n");
                src.Append("\nMonto total: $").Append(m.Recibos.Sum(x => x.Total ?? 0).ToString("N2", CulturaEs)).Append('\n');
            }

            // Case-insensitive set of CURPs that have a receipt; a null CURP is stored as an empty
            // string.
            var conRecibo = new HashSet<string>(m.Recibos.Select(x => x.Curp ?? ""), StringComparer.OrdinalIgnoreCase);
            // Personas activas del centro que no aparecen con recibo en el periodo.
            var sinRecibo = m.Empleados.Where(p => !string.IsNullOrWhiteSpace(p.Curp) && !conRecibo.Contains(p.Curp!)).Select(p => p.NombreCompleto).ToList();
            // Because the list comes from the loaded receipts, every employee is reported here
            // when the receipts table is absent or no receipt matched. The same happens for a
            // person whose only receipts were cancelled.
            if (sinRecibo.Count > 0)
                src.Append("Atención: ").Append(sinRecibo.Count).Append(" persona(s) activa(s) en el centro no tienen recibos en el período: ")
                   .Append(S(string.Join(", ", sinRecibo))).Append(".\n");
        }

        if (o.Documentos)
        {
            src.Append("\nDocumentos oficiales cargados al centro para el período (").Append(m.Documentos.Count).Append("):\n");
            if (m.Documentos.Count == 0)
                src.Append("- No se encontraron documentos oficiales en el período.\n");
            else
            {
                src.Append("Relación de documentos oficiales:\n");
                foreach (var d in m.Documentos)
                    src.Append(" - ").Append(S(CentrosDocumentosController.Tipos.TryGetValue(d.TipoDocumento, out var n) ? n : d.TipoDocumento))
                       .Append(string.IsNullOrWhiteSpace(d.Descripcion) ? "" : "; Descripción: " + S(d.Descripcion))
                       .Append("; ").Append(S(d.NombreOriginal)).Append("; ").Append(d.CentroTrabajoId is null ? "Institucional" : "Centro").Append("; ").Append(F(d.FechaSubida)).Append(";\n");
                src.Append('\n');
            }

            // TFC and CAE are the required types; each one with no document in the period is named
            // in the warning by its label from the same Tipos map.
            var tiposFaltantes = new[] { "TFC", "CAE" }
                .Where(t => !m.Documentos.Any(d => d.TipoDocumento == t)).Select(t => CentrosDocumentosController.Tipos[t]).ToList();
            if (tiposFaltantes.Count > 0)
                src.Append("Atención: faltan documentos oficiales obligatorios: ").Append(S(string.Join(", ", tiposFaltantes))).Append(".\n");
        }

        return src.ToString();
    }

    /// <summary>Carátula del centro. Sin un periodo válido o sin secciones
    /// pedidas se genera sin texto de relación.</summary>
    public async Task<(byte[]? pdf, string? html)> CaratulaAsync(int centroId,
        PaquetePlantaOpciones o)
    {
        // Without a well-formed period or a requested section, no data is loaded and a null source
        // is passed, so the cover is rendered without the listing. Receipt XML is not needed here,
        // so it is not fetched.
        var source = Periodo(o.Periodo) && (o.Recibos || o.Documentos)
            ? BuildSource(o.Periodo, await CargarAsync(centroId, o.Periodo, o.Recibos, o.Documentos, conXml: false), o) : null;

        return await formatos.CaratulaPlantaPdfAsync(centroId, o.Bajas, o.Puesto, o.Ingreso, source);
    }

    /// <summary>
    /// Shape check only: seven characters with a hyphen in the fifth position, the layout of
    /// yyyy-MM.
    /// </summary>
    private static bool Periodo(string p) => p.Length == 7 && p[4] == '-';

    /// <summary>Paquete (zip) del centro: carátula, recibos de nómina (XML de
    /// cada recibo y un solo PDF con todos) y documentos oficiales cargados.
    /// Si un PDF no se pudo generar se incluye su HTML.</summary>
    public async Task<(byte[]? zip, string? nombre)> PaqueteAsync(int centroId,
        string nombrePlanta, PaquetePlantaOpciones o)
    {
        // Returns an empty byte array and empty name, not null, when there is nothing to package.
        if (!Periodo(o.Periodo) || (!o.Recibos && !o.Documentos)) return ([], "");

        var periodo = o.Periodo;
        var m = await CargarAsync(centroId, periodo, o.Recibos, o.Documentos, conXml: true);
        var source = BuildSource(periodo, m, o);

        var (pdfBytes, html) = await formatos.CaratulaPlantaPdfAsync(centroId, o.Bajas, o.Puesto, o.Ingreso, source);
        // A null HTML from the cover renderer means no cover could be produced, and the whole
        // package is abandoned with a null ZIP.
        if (html is null) return (null, "");

        // Carpeta por planta: se conserva el valor real (puede llevar acentos),
        // solo se quitan los caracteres que Windows/ZIP no aceptan en un nombre
        // de archivo.
        var carpeta = Regex.Replace(nombrePlanta, @"[\\/:*?""<>|]+", "-").Trim('-');
        var nombreZip = $"Paquete-{carpeta}-{periodo}.zip";

        using var ms = new MemoryStream();
        // leaveOpen keeps the MemoryStream usable after the archive is disposed, and disposal is
        // what writes the ZIP's central directory. That is why ToArray is called only after this
        // block ends.
        using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, leaveOpen: true))
        {
            // Agrega un archivo del paquete dentro del zip.
            void AgregarArchivo(string ruta, byte[] datos)
            {
                // Disposing the entry stream finishes that entry before the next CreateEntry call.
                using var s = zip.CreateEntry(ruta, CompressionLevel.Optimal).Open();
                s.Write(datos, 0, datos.Length);
            }

            // The 00_ prefix sorts the cover first; an empty or null PDF falls back to the cover
            // HTML.
            if (pdfBytes is { Length: > 0 })
                AgregarArchivo($"00_Caratula-{carpeta}-{periodo}.pdf", pdfBytes);
            else
                AgregarArchivo($"00_Caratula-{carpeta}-{periodo}.html", Encoding.UTF8.GetBytes(html));

            if (o.Recibos && m.Recibos.Count > 0)
            {
                // The logo is fetched once and reused for every receipt.
                var logo = logos.EmpresaLogo();
                string? estilos = null;
                var cuerpos = new List<string>();
                foreach (var r in m.Recibos)
                {
                    // Rows without stored XML contribute neither a file nor a page.
                    if (r.XmlGz is null) continue;
                    try
                    {
                        var xml = Descomprimir(r.XmlGz);
                        var doc = XDocument.Load(new MemoryStream(xml));
                        // Each receipt's XML goes under a folder per receiver, named from
                        // NombreReceptor, then the CURP, then SIN-NOMBRE, and sanitized like the
                        // plant folder.
                        var receptor = Regex.Replace(r.NombreReceptor ?? r.Curp ?? "SIN-NOMBRE", @"[\\/:*?""<>|]+", "-").Trim('-');
                        AgregarArchivo("Recibos/" + receptor + "/" + FacturasRecibosHelper.NombreArchivo(doc, r.Uuid).Replace(".pdf", ".xml"), xml);

                        // El PDF de recibos se arma con los estilos del primer
                        // recibo y el cuerpo de cada uno, una página por recibo.
                        var reciboHtml = FacturasRecibosHelper.facturaSatRecibo(doc, r.Uuid, logo);
                        // The regexes take the inner text of the first style and body blocks.
                        // Singleline lets the pattern span lines, and the lazy match stops at the
                        // first closing tag.
                        var estilo = Regex.Match(reciboHtml, @"<style[^>]*>(.*?)</style>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                        var cuerpo = Regex.Match(reciboHtml, @"<body[^>]*>(.*?)</body>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                        // A receipt whose HTML has no body block gets no page, though its XML
                        // entry was already written above.
                        if (!cuerpo.Success) continue;
                        // ??= keeps the styles of the first receipt that produced a body; later
                        // receipts' styles are ignored.
                        estilos ??= estilo.Success ? estilo.Groups[1].Value : "";
                        cuerpos.Add(cuerpo.Groups[1].Value);
                    }
                    catch (Exception ex)
                    {
                        log.LogWarning(ex, "Paquete: no se pudo incluir el recibo {Uuid}.", r.Uuid);
                    }
                }

                if (cuerpos.Count > 0)
                {
                    // The bodies are joined with a page-break div, so N receipts give N-1 breaks
                    // and each receipt starts on its own page.
                    var recibosHtml = string.Concat("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><style>", estilos,
                        "</style></head><body>", string.Join("<div style=\"page-break-after:always\"></div>", cuerpos), "</body></html>");
                    var recibosPdf = await pdf.RenderAsync(recibosHtml, new PdfOpciones
                    {
                        Formato = "Letter",
                        MargenTop = "10mm",
                        MargenBottom = "10mm",
                        MargenLeft = "10mm",
                        MargenRight = "10mm",
                        Etiqueta = "paquete-recibos"
                    });
                    // As with the cover, an empty or null render result is replaced by the merged
                    // HTML under the same base name.
                    if (recibosPdf is { Length: > 0 })
                        AgregarArchivo($"01_Recibos-{carpeta}-{periodo}.pdf", recibosPdf);
                    else
                        AgregarArchivo($"01_Recibos-{carpeta}-{periodo}.html", Encoding.UTF8.GetBytes(recibosHtml));
                }
            }

            if (o.Documentos)
            {
                // The three-digit counter keeps attachment names unique and in query order even
                // when two documents share type and original name.
                int seq = 0;
                foreach (var d in m.Documentos)
                {
                    // A file that cannot be read is skipped, and because seq is only incremented
                    // in the entry name, numbering stays continuous.
                    var bytes = Paths.LeerArchivo(config, Slug(), d.RutaArchivo);
                    if (bytes is null) continue;

                    // The extension comes from the stored path, while the base name comes from the
                    // original upload name after sanitizing.
                    var ext = Path.GetExtension(d.RutaArchivo);
                    var n = Regex.Replace(Path.GetFileNameWithoutExtension(d.NombreOriginal), @"[\\/:*?""<>|]+", "-").Trim('-');
                    AgregarArchivo($"Adjuntos/{++seq:D3}-{d.TipoDocumento}-{n}{ext}", bytes);
                }
            }
        }

        return (ms.ToArray(), nombreZip);
    }

    private static byte[] Descomprimir(byte[] gz)
    {
        // Inflates the stored gzip bytes fully into memory and returns the receipt XML bytes.
        using var entrada = new GZipStream(new MemoryStream(gz), CompressionMode.Decompress);
        using var salida = new MemoryStream();
        entrada.CopyTo(salida);
        return salida.ToArray();
    }

    /// <summary>
    /// Dapper maps the receipt query's columns by name; XmlGz is null when the XML was not
    /// selected, and EstadoSat is null when the status column is absent.
    /// </summary>
    private sealed class ReciboFila
    {
        public int Id { get; set; }
        public string Uuid { get; set; } = "";
        public string? Curp { get; set; }
        public string? NombreReceptor { get; set; }
        public string? TipoNomina { get; set; }
        public DateTime? FechaPago { get; set; }
        public DateTime? FechaInicialPago { get; set; }
        public DateTime? FechaFinalPago { get; set; }
        public decimal? Total { get; set; }
        public string? EstadoSat { get; set; }
        public byte[]? XmlGz { get; set; }
    }

    /// <summary>
    /// A document row from the query; a null CentroTrabajoId is what makes the cover label it
    /// Institucional.
    /// </summary>
    private sealed class DocumentoFila
    {
        public int Id { get; set; }
        public string TipoDocumento { get; set; } = "";
        public string? Descripcion { get; set; }
        public string NombreOriginal { get; set; } = "";
        public string RutaArchivo { get; set; } = "";
        public string ContentType { get; set; } = "";
        public DateTime FechaSubida { get; set; }
        public int? CentroTrabajoId { get; set; }
    }

    /// <summary>
    /// Employee row; NombreCompleto is assembled in SQL from the surname and name columns with
    /// blanks trimmed.
    /// </summary>
    private sealed class EmpleadoFila
    {
        public int Id { get; set; }
        public string NombreCompleto { get; set; } = "";
        public string? Curp { get; set; }
    }

    /// <summary>
    /// Holds everything CargarAsync loaded; each list starts empty so that skipped sections read as
    /// having no rows.
    /// </summary>
    private sealed class PaqueteDatos
    {
        public List<EmpleadoFila> Empleados = new();
        public List<ReciboFila> Recibos = new();
        public List<DocumentoFila> Documentos = new();
    }
}
