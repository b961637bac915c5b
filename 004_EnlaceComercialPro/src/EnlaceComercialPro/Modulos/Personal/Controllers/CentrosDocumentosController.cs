/*
 * Serves an HTTP API for documents attached to work centres by pay period, backed by SQL Server
 * tables and files on disk under a per-slug root directory. An upload is validated, its content
 * type is detected from its bytes, and it is hashed with SHA-256. If the same period, hash and
 * centre already exist, the existing id is returned; otherwise the bytes are written to a random
 * file name, then a row and an audit entry are inserted. Viewing reads the stored path back only
 * if it still resolves under the same root, and deletion only cancels the row. Every action first
 * checks that the document table exists and answers 503 if not.
 */
using System.Data; using System.Net; using System.Security.Cryptography; using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization; using Microsoft.AspNetCore.Mvc; using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient; using Microsoft.Extensions.Configuration;
namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Documentos de los centros de trabajo por periodo, con verificación anti-traversal al servirlos.
/// Ámbito: Nomina | Empleados.Centros | Empleados.Expedientes.
/// </summary>
[ApiController]
[Route("api/rrhh/centros/documentos")]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Centros", "Empleados.Expedientes")]
[RequierePersonal]
public class CentrosDocumentosController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<CentrosDocumentosController> _log;
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";
    /// <summary>
    /// This is 15 MiB, or 15,728,640 bytes, checked per file; the action's 16 MiB request limit
    /// covers the whole multipart body.
    /// </summary>
    private const long MaxArchivo = 15L * 1024 * 1024;

    /// <summary>
    /// Only these keys are accepted as a document type on upload, and the pairs are returned by
    /// Lista for display.
    /// </summary>
    internal static readonly IReadOnlyDictionary<string, string> Tipos = new Dictionary<string, string>
        { ["CARATULA"] = "Carátula", ["RESUMEN"] = "Resumen de nómina", ["COMPROBANTE"] = "Comprobante de pago", ["UNIFORME"] = "Constancia de uniforme", ["OTRO"] = "Otro" };
    public CentrosDocumentosController(IPersonalConnectionAccessor cs, IConfiguration config, ILogger<CentrosDocumentosController> log)
    { _cs = cs; _config = config; _log = log; }

    private SqlConnection Db() => new(_cs.GetConexionIBC());
    /// <summary>
    /// Falls back to "Admin" when the request has no identity name, so audit rows always get a
    /// user.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "Admin";
    private string? Ip => HttpContext?.Connection?.RemoteIpAddress?.ToString();
    private string? Slug()
    {
        var ctx = HttpContext?.RequestServices?.GetService(typeof(ICompanyContext)) as ICompanyContext;
        return _cs.Slug;
    }
    /// <summary>
    /// The root is normalized with GetFullPath so that LeerSeguro compares absolute paths against
    /// it.
    /// </summary>
    internal static string Raiz(IConfiguration cfg, string? slug) => Path.GetFullPath(Path.Combine(cfg.Rutas().ArchivosCentrosDocumentos, slug.Ruta()));
    /// <summary>
    /// Checks the shape only, four digits, a dash and two digits, as in "2024-05"; it also names
    /// the upload subfolder.
    /// </summary>
    internal static bool PeriodoValido(string? p) => p != null && Regex.IsMatch(p, @"^\d{4}-\d{2}$");
    private static Task<bool> TablaAsync(SqlConnection db) => db.TablaCentroDocumentoExisteAsync();
    /// <summary>
    /// Returned instead of querying when the table is absent, so the caller gets 503 rather than a
    /// SQL error.
    /// </summary>
    private IActionResult SinTabla() => StatusCode(StatusCodes.Status503ServiceUnavailable, new { mensaje = "Módulo pendiente de desplegar en esta cuenta (falta RRP_CentroDocumento)." });

    /// <summary>Lista por periodo y centro.</summary>
    [HttpGet("")]
    public async Task<IActionResult> Lista([FromQuery] string? periodo, [FromQuery] int centro = 0)
    {
        if (!PeriodoValido(periodo)) return BadRequest(new { mensaje = "Periodo inválido." });

        try { await using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            var filas = (await db.DocumentosCentroListarAsync(periodo!, centro)).ToList();
            // The type list is sent with the rows so the client can offer the same keys the upload
            // accepts.
            return Ok(new { documentos = filas, tipos = Tipos.Select(t => new { clave = t.Key, nombre = t.Value }) });
        } catch (Exception ex) { _log.LogError(ex, "Error al listar los documentos de centros."); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    /// <summary>Recibe el archivo y lo guarda en disco. 16 MB.</summary>
    [HttpPost("subir")]
    [ValidateAntiForgeryToken, EnableRateLimiting("UploadPolicy"), RequestSizeLimit(16 * 1024 * 1024)]
    public async Task<IActionResult> Subir(IFormFile? archivo, [FromForm] string? periodo,
        [FromForm] int centro, [FromForm] string? tipo, [FromForm] string? descripcion)
    {
        if (!PeriodoValido(periodo)) return BadRequest(new { mensaje = "Periodo inválido." });
        if (archivo == null || archivo.Length == 0) return BadRequest(new { mensaje = "Seleccione un archivo." });
        if (archivo.Length > MaxArchivo) return BadRequest(new { mensaje = "El archivo excede el tamaño máximo (15 MB)." });
        // A missing type becomes OTRO, and " comprobante " becomes "COMPROBANTE" before the
        // lookup.
        tipo = (tipo ?? "OTRO").Trim().ToUpperInvariant();
        if (!Tipos.ContainsKey(tipo)) return BadRequest(new { mensaje = "Tipo de documento no permitido." });
        // Keeps at most the first 300 characters of the trimmed text, so a 400-character
        // description is cut to 300; blank input becomes null.
        var desc = string.IsNullOrWhiteSpace(descripcion) ? null : descripcion!.Trim()[..Math.Min(300, descripcion!.Trim().Length)];
        // GetFileName drops any directory part of the client name, and the result is only stored
        // as metadata, never used as the disk path.
        var origen = Path.GetFileName(archivo.FileName ?? "archivo");
        if (string.IsNullOrWhiteSpace(origen)) origen = "archivo";
        if (origen.Length > 255) origen = origen[..255];
        string? ruta = null;
        try
        {
            using var ms = new MemoryStream();
            await archivo.CopyToAsync(ms); var cont = ms.ToArray();
            // The detected signature decides both the stored extension and the MIME type, so
            // content that is not recognized is rejected before any database or disk work.
            var magic = Documento.DetectarMagicBytes(cont); if (magic == null) return BadRequest(new { mensaje = "Contenido no reconocido." });
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // A centro of 0 or less means a general document with no centre, shown as "[General]"
            // in the audit text.
            int? centroId = centro > 0 ? centro : null;
            if (centroId.HasValue && !await db.CentroExisteAsync(centroId.Value)) return NotFound(new { mensaje = "Centro de trabajo inexistente." });
            // Gives 64 lowercase hex characters, the key used for de-duplication.
            var hash = Convert.ToHexString(SHA256.HashData(cont)).ToLowerInvariant();
            int? dup = await db.DocumentosCentroHashAsync(periodo!, hash, centroId);
            // A duplicate writes nothing and returns the earlier id with duplicado set.
            if (dup != null) return Ok(new { success = true, id = dup, duplicado = true, mensaje = "El archivo ya fue cargado previamente (deduplicado por hash)." });
            var dir = Path.Combine(Raiz(_config, Slug()), periodo!); Directory.CreateDirectory(dir);
            // A GUID in "N" format gives 32 hex characters, so the file name never depends on user
            // input.
            ruta = Path.Combine(dir, $"{Guid.NewGuid():N}{magic.Value.extension}");
            await System.IO.File.WriteAllBytesAsync(ruta, cont);
            // The insert runs only after the file is written, so a stored row always points to a
            // written path.
            var id = await db.DocumentosCentroInsertarAsync(periodo!, centroId, tipo!, desc, origen, ruta, magic.Value.mime, cont.Length, hash, Usuario);
            await db.BitacoraRegistrarAsync(Usuario, "Documento subido", $"{periodo} | {(centroId.HasValue ? "centro " + centroId.ToString() : "[General]")} | {tipo} | {origen}", Ip);
            return Ok(new { success = true, id });
        }
        catch (Exception ex) { if (ruta != null) try { System.IO.File.Delete(ruta); } catch { } _log.LogError(ex, "Error al subir el documento del centro."); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    /// <summary>Sirve el archivo; verifica que la ruta permanezca bajo la raíz.</summary>
    [HttpGet("{id:int}")]
    public async Task<IActionResult> Ver(int id, [FromQuery] bool descargar = false)
    {
        try { await using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            var doc = await db.DocumentosCentroObtenerAsync(id);
            // Item1 is the stored path; LeerSeguro returns null for an empty path, a path outside
            // the root, or a missing file, and each of these becomes 404.
            var bin = LeerSeguro(_config, Slug(), doc.Item1);
            if (bin == null) return NotFound();
            Response.Headers["X-Content-Type-Options"] = "nosniff";
            // With descargar set, Item3 is passed as the download name; otherwise the file is
            // served inline with the stored MIME type.
            return descargar ? File(bin, doc.Item2!, doc.Item3) : File(bin, doc.Item2!);
        } catch (Exception ex) { _log.LogError(ex, "Error al obtener el documento del centro."); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }
    // ---- Verificación anti-traversal ----
    internal static byte[]? LeerSeguro(IConfiguration cfg, string? slug, string? ruta)
    {
        if (string.IsNullOrEmpty(ruta)) return null;

        var raiz = Raiz(cfg, slug);
        var full = Path.GetFullPath(ruta);
        // Appending the separator means a root like ...\acme does not accept ...\acme2\x, and the
        // path must be strictly below the root.
        if (!full.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) return null;
        if (!System.IO.File.Exists(full)) return null;
        return System.IO.File.ReadAllBytes(full);
    }

    /// <summary>Cancelación lógica del documento.</summary>
    [HttpPost("{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        try { await using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            var d = await db.DocumentosCentroObtenerParaBorrarAsync(id);
            // A null first item is treated as missing or already cancelled.
            if (d.Item1 == null) return NotFound(new { mensaje = "El documento no existe o ya fue eliminado." });
            // Only the row is marked cancelled by the user; the file on disk is left in place.
            await db.DocumentosCentroCancelarAsync(id, Usuario);
            await db.BitacoraRegistrarAsync(Usuario, "Documento eliminado", $"{d.Item1} | {d.Item2} | {d.Item3}", Ip);
            return Ok(new { success = true });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al eliminar el documento del centro."); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }
}
