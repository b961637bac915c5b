/*
 * Pulls IMSS emissions and IDSE receipts from the portal through the scrapers, lists them, serves
 * the files they stored, compares a stored emission against the session's SUA data, and keeps the
 * auto-refresh flag. Every handler opens its own SqlConnection from the session's connection
 * accessor. Every served file is resolved under Storage:Root/Personal/<folder>/<session slug>
 * before it is read. Portal fetches and comparisons share the HeavyOpPolicy rate limit, and
 * state-changing posts need an antiforgery token. Failures are logged with the exception and
 * answered with a generic 500, while validation problems come back as 200 with an error field.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// Validador de Emisión IMSS vs DETALLE SUA, más la descarga de emisiones y constancias IDSE.
[ApiController]
[Route("api/validador-sua")]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_SUA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("ValidadorSua.*")]
[RequierePersonal]
public class ValidadorSuaController : ControllerBase
{
    private readonly IValidadorSuaService _validador;
    /// <summary>
    /// Supplies both the session's connection string and its slug, so the file folder and the
    /// database are chosen from the same session.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<ValidadorSuaController> _log;

    public ValidadorSuaController(
        IValidadorSuaService validador,
        IPersonalConnectionAccessor cs,
        IConfiguration config,
        ILogger<ValidadorSuaController> log)
    {
        _validador = validador;
        _cs = cs;
        _config = config;
        _log = log;
    }

    // Slug de LA SESIÓN ACTUAL (nunca del body) para la carpeta de archivos.
    private string SlugEmpresa()
    {
        HttpContext?.RequestServices?.GetService(typeof(ICompanyContext));
        // El slug de la carpeta se alinea con la BD de la sesión.
        return _cs.Slug;
    }

    // ===================== IDSE EMISIÓN (emision-idse) =====================

    [RequiresPermission("ValidadorSua.Validador")]
    [HttpPost("emision-idse")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> TraerEmisionIdse()
    {
        try
        {
            // The scraper gets the session connection, the storage root (empty when Storage:Root
            // is unset), the slug, the user name or "sistema", a module tag, the logger and the
            // request's abort token, so a closed browser tab can cancel the portal run.
            var (ok, mensaje, emisiones) = await IdseEmisionTareas.DescargarYGuardarAsync(_cs.GetConexionIBC(), _config["Storage:Root"] ?? "", SlugEmpresa(), User.Identity?.Name ?? "sistema", "ValidadorSua", _log, HttpContext.RequestAborted);
            // A failed run still answers 200 with success false and the scraper's own message,
            // plus whatever emissions it returned, each flattened to its id, registro, period,
            // both balances and its error.
            return Ok(new
            {
                success = ok,
                mensaje = ok ? "Emisión IDSE actualizada." : mensaje,
                emisiones = emisiones.Select(e => new { id = e.Id, registroPatronal = e.RegistroPatronal, anio = e.Anio, mes = e.Mes, saldoEma = e.SaldoEma, saldoEba = e.SaldoEba, error = e.Error })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló TraerEmisionIdse (Emision IDSE)");
            // The exception detail stays in the log; the client only sees a fixed message.
            return StatusCode(500, new { success = false, mensaje = "No fue posible completar la consulta a IDSE." });
        }
    }

    [RequiresPermission("ValidadorSua.Validador")]
    [HttpGet("emisiones")]
    public async Task<IActionResult> Emisiones()
    {
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            // The repository's list is returned as is, with no reshaping, so its field names reach
            // the client unchanged.
            var lista = await EmisionIdseDb.ListarAsync(con);
            return Ok(lista);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló Emisiones (Emision IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    [RequiresPermission("ValidadorSua.Validador")]
    [HttpGet("emisiones/{id:int}/archivo")]
    public async Task<IActionResult> ArchivoEmision(int id)
    {
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            // A null path means no record for this id, which answers 404 with no body.
            var (rutaArchivo, registro, anio, mes) = await EmisionIdseDb.ObtenerAsync(con, id);
            if (rutaArchivo == null) return NotFound();
            // Both paths are normalized with GetFullPath before comparing, so ".." segments in the
            // stored path are resolved first. Adding the separator to the base means a sibling
            // folder whose name merely starts with the slug, such as "<slug>X", does not pass, and
            // neither does the base folder itself.
            var carpetaBase = Path.GetFullPath(Path.Combine(_config["Storage:Root"] ?? "", "Personal", "IMSS_Emision", SlugEmpresa()));
            var ruta = Path.GetFullPath(rutaArchivo);
            if (!ruta.StartsWith(carpetaBase + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(ruta)) return NotFound();
            var bytes = await System.IO.File.ReadAllBytesAsync(ruta);
            // The download name joins registro, year and a two-digit month, so month 3 is written
            // as 03; the content type is generic octet-stream.
            return File(bytes, "application/octet-stream", $"EmisionImss_{registro}_{anio}{mes:00}.xls");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló ArchivoEmision (Emision IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    // Compara la emisión guardada contra los datos de SUA de la BD de la sesión.
    [RequiresPermission("ValidadorSua.Validador")]
    [HttpPost("emisiones/{id:int}/vs-sua")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> EmisionVsSua(int id)
    {
        try
        {
            // The connection string is kept because LeerSuaAsync takes the string itself, while the
            // emission lookup and the audit row use the open SqlConnection.
            var conexionIbc = _cs.GetConexionIBC();
            using var con = new SqlConnection(conexionIbc);
            var (rutaArchivo, registro, anio, mes) = await EmisionIdseDb.ObtenerAsync(con, id);
            // Unlike ArchivoEmision, the 404s here carry an error text so the screen can say why
            // the comparison did not run.
            if (rutaArchivo == null) return NotFound(new { error = "No se encontró la emisión." });
            var carpetaBase = Path.GetFullPath(Path.Combine(_config["Storage:Root"] ?? "", "Personal", "IMSS_Emision", SlugEmpresa()));
            var ruta = Path.GetFullPath(rutaArchivo);
            if (!ruta.StartsWith(carpetaBase + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(ruta))
                return NotFound(new { error = "El archivo de la emisión ya no está disponible." });

            // SUA data is read from the same session database; a failed load answers 200 with the
            // loader's message plus a period, or a default text when it gave none.
            var (ok, error, datos) = await MovimientosImssService.LeerSuaAsync(conexionIbc, _log, true, HttpContext.RequestAborted);
            if (!ok || datos == null) return Ok(new { error = (error ?? "No fue posible leer los datos de SUA") + "." });
            // The emission's registro, trimmed, must be a case-insensitive prefix of SUA's
            // registro. A null registro becomes an empty string, and an empty prefix matches any
            // SUA registro.
            if (!datos.RegistroPatronal.StartsWith((registro ?? "").Trim(), StringComparison.OrdinalIgnoreCase))
                return Ok(new { error = $"El registro patronal de la emisión ({registro}) no coincide con el de SUA ({datos.RegistroPatronal})." });

            EmisionImss em;
            // The file is parsed inside its own using block, so the handle is released before the
            // comparison and the audit run.
            await using (var fs = System.IO.File.OpenRead(ruta))
            {
                em = EmisionImssParser.Parse(fs, Path.GetFileName(ruta));
            }
            // The comparison takes the stored emission's year and month, not values from SUA, as
            // the period to check.
            var resultado = SuaVsEmision.Comparar(datos, em, anio, mes);

            try
            {
                // The audit text records the period and the sum of ConDiferencias across all
                // sections. For example, sections with 2 and 0 workers with differences log
                // "diferencias: 2".
                await Bitacora.RegistrarAsync(con, User.Identity?.Name, "ValidadorSua.EmisionVsSua",
                    $"Periodo {anio}-{mes:00}; diferencias: {resultado.Secciones.Sum(s => s.ConDiferencias)}.",
                    HttpContext?.Connection?.RemoteIpAddress?.ToString(), null);
            }
            catch { }

            // modoDatos marks that SUA came from the database rather than uploaded ZIPs. Sections
            // are flattened into plain objects, with per-field differences and the workers found
            // on only one side.
            return Ok(new
            {
                ok = true,
                modoDatos = true,
                periodo = resultado.Periodo,
                registro = resultado.Registro,
                archivoEmision = resultado.ArchivoEmision,
                archivosSua = resultado.ArchivosSua,
                advertencias = resultado.Advertencias,
                hayDiferencias = resultado.HayDiferencias,
                secciones = resultado.Secciones.Select(s => new
                {
                    tipo = s.Tipo,
                    titulo = s.Titulo,
                    totalEmision = s.TotalEmision,
                    totalSua = s.TotalSua,
                    delta = s.Delta,
                    trabajadoresOk = s.TrabajadoresOk,
                    conDiferencias = s.ConDiferencias,
                    difs = s.Difs.Select(d => new { nss = d.Nss, nombre = d.Nombre, campo = d.Campo, emision = d.Emision, sua = d.Sua, delta = d.Delta, nivel = d.Nivel, diagnostico = d.Diagnostico }),
                    soloEmision = s.SoloEmision.Select(t => new { nss = t.Nss, nombre = t.Nombre, dias = t.Dias, total = t.Total }),
                    soloSua = s.SoloSua.Select(t => new { nss = t.Nss, nombre = t.Nombre, dias = t.Dias, total = t.Total })
                })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló EmisionVsSua (Emision IDSE)");
            return StatusCode(500, new { error = "No fue posible ejecutar la validación." });
        }
    }

    // ===================== IDSE CONSTANCIAS =====================

    [RequiresPermission("ValidadorSua.Constancias")]
    [HttpPost("constancias-idse")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> TraerConstanciasIdse()
    {
        try
        {
            // The scraper's tuple is passed through unchanged: a success flag, a message, and the
            // counts of new and pending items.
            var (success, mensaje, nuevos, pendientes) = await IdseLotesTareas.DescargarYGuardarAsync(_cs.GetConexionIBC(), _config["Storage:Root"] ?? "", SlugEmpresa(), User.Identity?.Name ?? "sistema", "ValidadorSua", _log, HttpContext.RequestAborted);
            return Ok(new { success, mensaje, nuevos, pendientes });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló TraerConstanciasIdse (Constancias IDSE)");
            return StatusCode(500, new { success = false, mensaje = "No fue posible completar la consulta a IDSE." });
        }
    }

    [RequiresPermission("ValidadorSua.Constancias")]
    [HttpGet("lotes")]
    public async Task<IActionResult> Lotes()
    {
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            var lista = await ConstanciasIdseDb.ListarLotesAsync(con);
            return Ok(lista);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló Lotes (Constancias IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    [RequiresPermission("ValidadorSua.Constancias")]
    [HttpGet("lotes/movimientos")]
    public async Task<IActionResult> MovimientosLotes()
    {
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            var movimientos = await ConstanciasIdseDb.MovimientosAsync(con);
            // Rows are sorted newest Lote first, then by Rechazado ascending, then by name. Dates
            // become strings with minutes for reception and day only for the movement date; a null
            // date stays null.
            return Ok(movimientos
                .OrderByDescending(x => x.Lote)
                .ThenBy(x => x.Rechazado)
                .ThenBy(x => x.Nombre)
                .Select(x => new
                {
                    loteId = x.LoteId,
                    lote = x.Lote,
                    folio = x.Folio,
                    recepcion = x.Recepcion?.ToString("yyyy-MM-dd HH:mm"),
                    tipo = x.Tipo,
                    nss = x.Nss,
                    nombre = x.Nombre,
                    fecha = x.Fecha?.ToString("yyyy-MM-dd"),
                    salario = x.Salario,
                    umf = x.Umf,
                    tipoSalario = x.TipoSalario,
                    tipoTrabajador = x.TipoTrabajador,
                    causaBaja = x.CausaBaja,
                    rechazado = x.Rechazado,
                    error = x.ErrorImss,
                    datoImss = x.DatoImss
                }));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló MovimientosLotes (Constancias IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    // Descarga del archivo del lote: "pdf" se muestra en línea, "zip" se descarga.
    [RequiresPermission("ValidadorSua.Constancias")]
    [HttpGet("lotes/{id:int}/{formato}")]
    public async Task<IActionResult> ArchivoLote(int id, string formato)
    {
        // The format is lowercased first, so "PDF" works. Anything other than pdf or zip answers
        // 404 before the database is touched.
        formato = (formato ?? "").ToLowerInvariant();
        if (formato != "pdf" && formato != "zip") return NotFound();
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            var (rutaPdf, rutaZip, lote, registro) = await ConstanciasIdseDb.ObtenerArchivosAsync(con, id);
            var rutaArchivo = formato == "pdf" ? rutaPdf : rutaZip;
            // A lote may have only one of the two files; a missing path for the requested format
            // answers 404.
            if (string.IsNullOrEmpty(rutaArchivo)) return NotFound();
            // This is the same containment check as for emissions, rooted in the IMSS_Constancias
            // folder instead.
            var carpetaBase = Path.GetFullPath(Path.Combine(_config["Storage:Root"] ?? "", "Personal", "IMSS_Constancias", SlugEmpresa()));
            var ruta = Path.GetFullPath(rutaArchivo);
            if (!ruta.StartsWith(carpetaBase + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(ruta)) return NotFound();
            var bytes = await System.IO.File.ReadAllBytesAsync(ruta);
            // The zip gets a download name built from registro and lote number. The pdf is sent
            // with no file name, so the browser can show it inline.
            return formato != "pdf"
                ? File(bytes, "application/zip", $"ConstanciasIdse_{registro}_lote{lote}.zip")
                : File(bytes, "application/pdf");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló ArchivoLote (Constancias IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    // ===================== CONFIG (auto-refresh IDSE) =====================

    [RequiresPermission("ValidadorSua.Validador", "ValidadorSua.Constancias")]
    [HttpGet("emision-idse-config")]
    public async Task<IActionResult> GetConfigIdse()
    {
        try
        {
            using var con = new SqlConnection(_cs.GetConexionIBC());
            // Only these three keys are read. ToDictionary throws if a key comes back twice, and
            // the catch below turns that into a 500.
            var filas = await EmisionIdseDb.LeerConfigAsync(con, new[] { "IDSE_EMISION_AUTO", "IDSE_EMISION_ULTIMO_INTENTO", "IDSE_EMISION_ULTIMO_RESULTADO" });
            var config = filas.ToDictionary(x => x.Item1, x => x.Item2 ?? "");
            config.TryGetValue("IDSE_EMISION_AUTO", out var auto);
            config.TryGetValue("IDSE_EMISION_ULTIMO_INTENTO", out var ultimoIntento);
            config.TryGetValue("IDSE_EMISION_ULTIMO_RESULTADO", out var ultimoResultado);
            // auto is true only when the stored value is exactly "1". A missing key or a null
            // value becomes an empty string, which reads as off with no last attempt.
            return Ok(new { auto = auto == "1", ultimoIntento = ultimoIntento ?? "", ultimoResultado = ultimoResultado ?? "" });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló GetConfigIdse (Emision IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    [RequiresPermission("ValidadorSua.Validador", "ValidadorSua.Constancias")]
    [HttpPost("emision-idse-config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetConfigIdse([FromForm] bool auto)
    {
        try
        {
            using var sqlConnection = new SqlConnection(_cs.GetConexionIBC());
            // Stores "1" or "0", the values GetConfigIdse compares against. The posted form field
            // is bound to a bool before this runs.
            await EmisionIdseDb.GuardarConfigAsync(sqlConnection, "IDSE_EMISION_AUTO", auto ? "1" : "0");
            // The audit row records "on" or "off"; if it fails, the setting is already saved and
            // the response still reports success.
            try { await Bitacora.RegistrarAsync(sqlConnection, User.Identity?.Name, "ValidadorSua.AutoRefresh", auto ? "on" : "off", HttpContext?.Connection?.RemoteIpAddress?.ToString(), null); } catch { }
            return Ok(new { success = true, auto });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Falló SetConfigIdse (Emision IDSE)");
            return StatusCode(500, new { mensaje = "No fue posible completar la operación." });
        }
    }

    // ===================== upload + validar =====================

    // Recibe EXACTAMENTE 1 archivo de emisión y 1..n "DETALLE SUA" (ZIP). Llama
    // ValidadorSuaService; no guarda nada en BD ni archivos. Límite total 20 MB.
    [RequiresPermission("ValidadorSua.Validador")]
    [HttpPost("validar")]
    [RequestSizeLimit(20 * 1024 * 1024)]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Validar(List<IFormFile> archivos)
    {
        // A null list becomes empty, and empty or null entries are dropped, so the count checks
        // below only see files with content.
        archivos ??= new List<IFormFile>();
        archivos = archivos.Where(f => f != null && f.Length > 0).ToList();
        // Files are sorted by extension alone, and names with any other extension are silently
        // ignored. For example, one .xlsx, two .zip and one .pdf go on to validation with the pdf
        // left out.
        var emision = archivos.Where(f => TieneExt(f, ".xls", ".xlsx")).ToList();
        var suas = archivos.Where(f => TieneExt(f, ".zip")).ToList();
        // Every rule failure answers 200 with Error set on ValidacionSuaResultado, so the client
        // reads one response shape for all outcomes. The order is: count of emissions, at least
        // one ZIP, at most 50 ZIPs, then file signatures.
        if (emision.Count != 1) return Ok(new ValidacionSuaResultado { Error = "Debe seleccionar exactamente 1 archivo de emisión Imss (.xls/.xlsx)." });
        if (suas.Count == 0) return Ok(new ValidacionSuaResultado { Error = "Seleccione al menos un archivo DETALLE SUA (ZIP)." });
        if (suas.Count > 50) return Ok(new ValidacionSuaResultado { Error = "Máximo 50 archivos DETALLE SUA por validación." });
        if (!FirmaOk(emision[0])) return Ok(new ValidacionSuaResultado { Error = "El archivo de emisión no es un archivo Excel válido." });
        if (suas.Any(p => !FirmaOk(p))) return Ok(new ValidacionSuaResultado { Error = "Uno de los archivos DETALLE SUA no es un ZIP válido." });

        // The emission is buffered in memory and rewound to position 0; without the rewind the
        // service would start reading at the end of the stream.
        using var stream = new MemoryStream();
        await emision[0].CopyToAsync(stream);
        stream.Position = 0;

        // Each SUA ZIP is copied to its own byte array and kept with its original name, since the
        // service receives bytes and names rather than open uploads.
        var sua = new List<(byte[] Bytes, string FileName)>();
        foreach (var p in suas)
        {
            using var m = new MemoryStream();
            await p.CopyToAsync(m);
            sua.Add((m.ToArray(), p.FileName));
        }

        var resultado = await _validador.ValidarAsync(stream, emision[0].FileName, sua);
        return Ok(resultado);
    }

    private static bool TieneExt(IFormFile f, params string[] exts)
    {
        // A null file name is treated as empty, which has no extension and matches nothing.
        var ext = Path.GetExtension(f.FileName ?? "");
        return exts.Any(e => string.Equals(ext, e, StringComparison.OrdinalIgnoreCase));
    }

    // .zip / .xlsx = firma "PK"; .xls antiguo = OLE (D0 CF 11 E0).
    private static bool FirmaOk(IFormFile f)
    {
        // The check depends on the lowercased extension, so the caller must already have sorted
        // files by extension.
        var ext = Path.GetExtension(f.FileName ?? "").ToLowerInvariant();
        try
        {
            using var s = f.OpenReadStream();
            var buf = new byte[8];
            // The loop reads up to 8 bytes, because a single Read may return fewer than asked; it
            // stops early at end of stream.
            int leido = 0, n;
            while (leido < 8 && (n = s.Read(buf, leido, 8 - leido)) > 0) leido += n;
            // A .zip needs all four signature bytes. A .xlsx only needs the first two, and any
            // other extension is rejected. A read error also counts as a bad signature rather than
            // an exception.
            if (ext == ".zip") return leido >= 4 && buf[0] == 0x50 && buf[1] == 0x4B && buf[2] == 0x03 && buf[3] == 0x04;
            if (ext == ".xls") return leido >= 4 && buf[0] == 0xD0 && buf[1] == 0xCF && buf[2] == 0x11 && buf[3] == 0xE0;
            if (ext == ".xlsx") return leido >= 2 && buf[0] == 0x50 && buf[1] == 0x4B;
            return false;
        }
        catch { return false; }
    }
}
