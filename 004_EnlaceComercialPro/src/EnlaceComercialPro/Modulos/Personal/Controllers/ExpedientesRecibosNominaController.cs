/*
 * Serves three read-only endpoints over an employee's payroll receipts: a list, a detail view and
 * an XML download. The list opens its own connection, checks that the HR tables exist, resolves
 * the employee by id and returns their receipts with the latest receipt date. A failure resolving
 * the commercial company only sets a flag. Detail and download both fetch the stored gzip bytes
 * through XmlDeAsync, decompress them with a size cap and parse them with DTDs prohibited before
 * anything reaches the client. Any exception in an action is logged and turned into a 500 with one
 * generic message.
 */
using System.IO.Compression;
using System.Xml;
using System.Xml.Linq;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesRecibosNominaController : ControllerBase
{
    /// <summary>
    /// Supplies the connection string through GetConexionIBC and the company value passed to
    /// ComercialMismoRfc.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly ILogger<ExpedientesRecibosNominaController> _log;
    /// <summary>
    /// Every 500 response carries only this text, so exception details stay in the log.
    /// </summary>
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    public ExpedientesRecibosNominaController(IPersonalConnectionAccessor cs, ILogger<ExpedientesRecibosNominaController> log)
    { _cs = cs; _log = log; }

    /// <summary>
    /// Returns a new, unopened connection on each call; the caller owns it and must dispose it.
    /// </summary>
    private Microsoft.Data.SqlClient.SqlConnection Db() => new(_cs.GetConexionIBC());

    private static Task<bool> TablasAsync(Microsoft.Data.SqlClient.SqlConnection db) => ExpedientesQueries.TablasExisten(db);

    /// <summary>
    /// GET api/rrhh/expedientes/{id}/recibos-nomina
    /// Lista los recibos de nómina disponibles de una empleada/o.
    /// </summary>
    [HttpGet("{id:int}/recibos-nomina")]
    public async Task<IActionResult> Recibos(int id)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db))
                return StatusCode(503, new { mensaje = "Módulo RRHH no inicializado." });

            // Null for both values means no row was found; blank strings mean a row exists but has
            // no usable identifier.
            var (rfc, nombre) = await ExpedientesQueries.EmpleadaPorId(db, id);
            if (rfc is null && nombre is null)
                return NotFound(new { mensaje = "Empleada/o no encontrado." });
            // Without an RFC or a name there is nothing to match receipts against, so the response
            // is an empty list flagged sinIdentificador rather than an error.
            if (string.IsNullOrWhiteSpace(rfc) && string.IsNullOrWhiteSpace(nombre))
                return Ok(new { recibos = Array.Empty<object>(), nuevos = 0, sinIdentificador = true });

            int nuevos = 0;
            bool sinSincronizar = false;
            // Any failure here, including the service not being registered, is contained. The
            // listing still runs with nuevos left at 0 and sinSincronizar set to true.
            try
            {
                var bases = HttpContext.RequestServices.GetRequiredService<PersonalBases>();
                nuevos = await ExpedientesQueries.EmpresaComercialId(db, bases.ComercialMismoRfc(_cs.Empresa));
            }
            catch (Exception ex)
            {
                // Degradar sin romper.
                sinSincronizar = true;
                _log.LogWarning(ex, "ExpRRHH.Recibos: sin resolver empresa comercial (degrada sin recibos)");
            }

            // The result is a flag that is handed to RecibosProducto for this connection.
            var soportaImporteLiquido = await ExpedientesQueries.SoportaImporteLiquido(db);
            var items = await ExpedientesQueries.RecibosProducto(db, rfc, nombre, soportaImporteLiquido);
            var ultimo = await ExpedientesQueries.UltimoRecibo(db);
            return Ok(new { recibos = items, nuevos, ultimaFechaEmpresa = ultimo, sinSincronizar });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpRRHH.Recibos({Id}) EMPRESA={Empresa}");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// GET api/rrhh/expedientes/recibos-nomina/{id}
    /// Detalle del recibo: cabecera, emisor, receptor, periodo, conceptos y totales.
    /// </summary>
    [HttpGet("recibos-nomina/{reciboId:int}")]
    public async Task<IActionResult> Detalle(int reciboId)
    {
        try
        {
            // A null uuid means there is no receipt row or the tables are missing. A null raw with
            // a uuid means the row exists but has no stored XML, which gets its own message.
            var (raw, uuid) = await XmlDeAsync(reciboId);
            if (uuid is null)
                return NotFound(new { mensaje = "Recibo no encontrado." });
            if (raw is null)
                return NotFound(new { mensaje = "El recibo no tiene XML disponible." });

            // Decompression or parse errors throw and end in the catch below as a 500.
            var root = CargarXmlSeguro(Descomprimir(raw)).Root;
            var emisor = E(root, "Emisor");
            var receptor = E(root, "Receptor");
            // E returns null for a null parent. If Complemento is absent, every lookup chained
            // from it yields null, and its attributes come out as null or 0.
            var nomina = E(E(root, "Complemento"), "Nomina");
            var timbre = E(E(root, "Complemento"), "TimbreFiscalDigital");
            var nominaEmisor = E(nomina, "Emisor");
            var nominaReceptor = E(nomina, "Receptor");
            var percepciones = E(nomina, "Percepciones");
            var deducciones = E(nomina, "Deducciones");
            var otrosPagos = E(nomina, "OtrosPagos");

            // Both total and totales.neto read the root Total attribute, so they always match.
            return Ok(new
            {
                uuid,
                serie = Attr(root, "Serie"),
                folio = Attr(root, "Folio"),
                fecha = Attr(root, "Fecha"),
                total = Dec(root, "Total"),
                fechaTimbrado = Attr(timbre, "FechaTimbrado"),
                emisor = new
                {
                    rfc = Attr(emisor, "Rfc"),
                    nombre = Attr(emisor, "Nombre"),
                    registroPatronal = Attr(nominaEmisor, "RegistroPatronal")
                },
                receptor = new
                {
                    rfc = Attr(receptor, "Rfc"),
                    nombre = Attr(receptor, "Nombre"),
                    curp = Attr(nominaReceptor, "Curp"),
                    nss = Attr(nominaReceptor, "NumSeguridadSocial"),
                    numEmpleado = Attr(nominaReceptor, "NumEmpleado"),
                    puesto = Attr(nominaReceptor, "Puesto"),
                    departamento = Attr(nominaReceptor, "Departamento"),
                    fechaInicio = Attr(nominaReceptor, "FechaInicioRelLaboral"),
                    antiguedad = Attr(nominaReceptor, "Antigüedad"),
                    salarioBase = Dec(nominaReceptor, "SalarioBaseCotApor"),
                    sdi = Dec(nominaReceptor, "SalarioDiarioIntegrado"),
                    periodicidad = Attr(nominaReceptor, "PeriodicidadPago")
                },
                periodo = new
                {
                    tipo = Attr(nomina, "TipoNomina"),
                    fechaPago = Attr(nomina, "FechaPago"),
                    inicial = Attr(nomina, "FechaInicialPago"),
                    final = Attr(nomina, "FechaFinalPago"),
                    dias = Dec(nomina, "NumDiasPagados")
                },
                percepciones = Es(percepciones, "Percepcion").Select(x => new
                {
                    tipo = Attr(x, "TipoPercepcion"),
                    clave = Attr(x, "Clave"),
                    concepto = Attr(x, "Concepto"),
                    gravado = Dec(x, "ImporteGravado"),
                    exento = Dec(x, "ImporteExento")
                }),
                deducciones = Es(deducciones, "Deduccion").Select(x => new
                {
                    tipo = Attr(x, "TipoDeduccion"),
                    clave = Attr(x, "Clave"),
                    concepto = Attr(x, "Concepto"),
                    importe = Dec(x, "Importe")
                }),
                otrosPagos = Es(otrosPagos, "OtroPago").Select(x => new
                {
                    tipo = Attr(x, "TipoOtroPago"),
                    clave = Attr(x, "Clave"),
                    concepto = Attr(x, "Concepto"),
                    importe = Dec(x, "Importe"),
                    subsidioCausado = Dec(E(x, "SubsidioAlEmpleo"), "SubsidioCausado")
                }),
                totales = new
                {
                    percepciones = Dec(nomina, "TotalPercepciones"),
                    deducciones = Dec(nomina, "TotalDeducciones"),
                    otrosPagos = Dec(nomina, "TotalOtrosPagos"),
                    neto = Dec(root, "Total")
                }
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpRRHH.Detalle({Id}) EMPRESA={Empresa}");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// GET api/rrhh/expedientes/recibos-nomina/{id}/xml
    /// Descarga del XML CFDI del recibo (descomprimido).
    /// </summary>
    [HttpGet("recibos-nomina/{reciboId:int}/xml")]
    public async Task<IActionResult> Xml(int reciboId)
    {
        try
        {
            var (gz, uuid) = await XmlDeAsync(reciboId);
            // Unlike Detalle, both missing cases give the same not-found message here.
            if (uuid is null || gz is null) return NotFound(new { mensaje = "Recibo no encontrado." });

            var xml = Descomprimir(gz);
            // The parsed document is discarded; parsing runs only so that malformed XML or a
            // DOCTYPE throws before any bytes are sent.
            _ = CargarXmlSeguro(xml); // valida antes de exponer bytes
            Response.Headers["X-Content-Type-Options"] = "nosniff";
            // Keeps only letters, digits and hyphens from the uuid, so separators and quotes never
            // reach the file name; for example "A1-b/../c" becomes "A1-bc".
            var archivo = "Nomina_" + new string(uuid.Where(ch => char.IsLetterOrDigit(ch) || ch == '-').ToArray()) + ".xml";
            return File(xml, "application/xml", archivo);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpRRHH.Xml({Id}) EMPRESA={Empresa}");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    // ── helpers XML ───────────────────────────────────────────────
    internal static byte[] Descomprimir(byte[] gz)
    {
        using var inMs = new MemoryStream(gz);
        using var gz2 = new GZipStream(inMs, CompressionMode.Decompress);
        using var outMs = new MemoryStream();
        // Reads in 81920-byte chunks, and each Read may return fewer bytes than that.
        var chunk = new byte[81920];
        int n;
        long total = 0;
        while ((n = gz2.Read(chunk, 0, chunk.Length)) > 0)
        {
            total += n;
            // The check runs before writing, so the output never exceeds 5,000,000 bytes. With
            // full chunks, 61 reads total 4,997,120 bytes and the 62nd read (5,079,040) throws.
            if (total > 5_000_000) throw new InvalidDataException("XML excede el tamaño máximo permitido.");
            outMs.Write(chunk, 0, n);
        }

        return outMs.ToArray();
    }

    internal static XDocument CargarXmlSeguro(byte[] xml)
    {
        // Any DOCTYPE causes an XmlException, no external resource is resolved, and documents over
        // 1,000,000 characters are rejected.
        var settings = new XmlReaderSettings
        {
            DtdProcessing = DtdProcessing.Prohibit,
            XmlResolver = null,
            MaxCharactersFromEntities = 1024,
            MaxCharactersInDocument = 1_000_000
        };
        using var ms = new MemoryStream(xml);
        using var reader = XmlReader.Create(ms, settings);
        return XDocument.Load(reader);
    }

    private async Task<(byte[]? Xml, string? Uuid)> XmlDeAsync(int reciboId)
    {
        using var db = Db();
        // Missing tables yield (null, null), which callers report as not found.
        if (!await TablasAsync(db)) return (null, null);
        return await ExpedientesQueries.XmlReciboInfo(db, reciboId);
    }

    /// <summary>
    /// Matches a child by local name only, so namespaces are ignored. Returns the first match or
    /// null, and a null parent passes straight through.
    /// </summary>
    internal static XElement? E(XElement? p, string n) =>
        p is null ? null : p.Elements().FirstOrDefault(x => x.Name.LocalName == n);

    /// <summary>
    /// A null parent gives an empty sequence, so a receipt without Deducciones lists none instead
    /// of throwing.
    /// </summary>
    internal static IEnumerable<XElement> Es(XElement? p, string n) =>
        p?.Elements().Where(x => x.Name.LocalName == n) ?? Enumerable.Empty<XElement>();

    /// <summary>
    /// Looks up the attribute by unqualified name; a null element or a missing attribute yields
    /// null.
    /// </summary>
    internal static string? Attr(XElement? x, string n) => x?.Attribute(n)?.Value;

    /// <summary>
    /// Parses with invariant culture, so "1234.56" gives 1234.56. A missing or unparsable attribute
    /// gives 0, which cannot be told apart from a real zero.
    /// </summary>
    internal static decimal Dec(XElement? x, string n)
        => decimal.TryParse(Attr(x, n), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var d) ? d : 0m;
}
