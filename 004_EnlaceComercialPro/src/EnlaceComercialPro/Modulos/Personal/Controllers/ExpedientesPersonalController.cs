/*
 * Serves an internal HTTP API for employee files: it lists and searches records, returns one
 * record with its documents, links records to payroll codes, and stores, serves and deletes
 * scanned documents. Each action builds its own SQL connection through Db(), checks that the
 * HRM_Expediente table exists and answers 428 if it does not, then calls data methods on that
 * connection. Normalizar cleans and validates incoming employee data in place, and is static so it
 * can run outside a request. Uploaded files are typed by their leading bytes, hashed with SHA-256
 * to skip duplicates, and written under a per-company, per-employee folder from Raiz();
 * VerDocumento uses the same root to refuse paths outside it. Every action catches its own
 * exceptions, logs them and returns a generic 500 message.
 */
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// RRHH — Expedientes de personal: lista y ficha del empleado, vínculo con el código de
/// nómina y documentos digitalizados (PDF/imagen) guardados en una carpeta por expediente.
/// </summary>
[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
[RequierePersonal]
public partial class ExpedientesPersonalController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    /// <summary>
    /// Read only for the document root setting Expedientes:Directorio.
    /// </summary>
    private readonly IConfiguration _config;
    private readonly ILogger<ExpedientesPersonalController> _log;

    public ExpedientesPersonalController(IPersonalConnectionAccessor cs,
        IConfiguration config, ILogger<ExpedientesPersonalController> log)
    {
        _cs = cs; _config = config; _log = log;
    }

    /// <summary>
    /// Returns a new, unopened SqlConnection on every call, so each action owns its own connection
    /// and disposes it.
    /// </summary>
    private SqlConnection Db() => new(_cs.GetConexionZALSAZO());
    /// <summary>
    /// Falls back to "sistema" when the request carries no identity name; this value goes into the
    /// audit and activity records.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "sistema";
    /// <summary>
    /// May be null when no remote address is known; it is passed as is to the activity log calls.
    /// </summary>
    private string? Ip => HttpContext?.Connection?.RemoteIpAddress?.ToString();

    /// <summary>Empresa (slug de la ruta) del flujo personal.</summary>
    private string SlugEmpresa()
    {
        _ = HttpContext?.RequestServices?.GetService(typeof(ICompanyContext)); // garantiza resuelto
        return _cs.Slug;
    }

    /// <summary>Raíz de los archivos digitalizados de la empresa.</summary>
    private string Raiz()
    {
        // When Expedientes:Directorio is not configured, files go under the application's base
        // directory.
        var ruta = _config["Expedientes:Directorio"] ?? AppContext.BaseDirectory;
        // Example: directory D:\datos and slug emp1 give D:\datos\_Expedientes\Personal\emp1;
        // GetFullPath normalizes the result so VerDocumento can compare path prefixes reliably.
        return Path.GetFullPath(Path.Combine(ruta, "_Expedientes", "Personal", SlugEmpresa()));
    }

    /// <summary>
    /// This is the only error text clients see; exception details go to the log.
    /// </summary>
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";
    /// <summary>
    /// 15 MB; SubirDocumento rejects larger files before it reads them into memory.
    /// </summary>
    private const long MaxArchivo = 15 * 1024 * 1024;

    /// <summary>Tipos documentales de la plantilla del expediente.</summary>
    internal static readonly string[] TiposDocumento =
    {
        "IDENTIFICACION", "CURP", "RFC", "NSS", "COMPROBANTE_DOMICILIO", "CONTRATO", "ACUSE_IMSS",
        "RECIBO_INFONAVIT", "CRONOLOGIA", "CAMBIO_NSS", "CAMBIO_DATOS", "OTRO"
    };

    /// <summary>¿Existe el esquema del expediente en la base activa?</summary>
    private static Task<bool> TablaAsync(SqlConnection db) =>
        Datos.ExpedientesDatos.ExisteTablaAsync(db);

    /// <summary>
    /// 428 tells the client that the database lacks the expediente schema, which is different from
    /// a 404 for a missing record.
    /// </summary>
    private IActionResult SinTabla() => StatusCode(428, new { mensaje = "El esquema del expediente (0028_personal_expedientes) aún no se ha desplegado en esta base de datos." });

    /// <summary>Trim + tope de largo (y mayúsculas/upper_invariant cuando aplica).</summary>
    private static string? Limpio(string? s, int max, bool mayus = false, bool sinEspacios = false)
    {
        // Null and empty input give null; whitespace-only input trims to an empty string, which is
        // returned as an empty string rather than null.
        if (string.IsNullOrEmpty(s)) return null;
        s = s.Trim();
        // Whitespace is removed before the length cap. Example: Limpio("  abc  de ", 4, true,
        // true) trims to "abc  de", strips to "abcde", upper-cases to "ABCDE" and cuts to "ABCD".
        if (sinEspacios) s = Regex.Replace(s, @"\s+", "");
        if (mayus) s = s.ToUpperInvariant();
        // Overlong text is cut to max characters and is never rejected.
        return s.Length <= max ? s : s[..max];
    }

    /// <summary>
    /// Normaliza y valida el DTO (mutándolo in-place). Devuelve los errores de validación.
    /// Lógica pura (testeable).
    /// </summary>
    internal static List<string> Normalizar(ExpedienteDto d)
    {
        // Every error is collected instead of stopping at the first one, so the client can show
        // them all.
        var e = new List<string>();
        d.ApellidoPaterno = Limpio(d.ApellidoPaterno, 128, true);
        d.ApellidoMaterno = Limpio(d.ApellidoMaterno, 128, true);
        d.Nombre = Limpio(d.Nombre, 128, true);
        // When no full name is given, it is built from the already upper-cased parts in the order
        // name, paternal, maternal, and blanks are skipped: Nombre "Ana", ApellidoPaterno "Ruiz"
        // and no ApellidoMaterno give "ANA RUIZ".
        d.NombreCompleto = Limpio(d.NombreCompleto, 256, true)
            ?? Limpio(string.Join(" ", new[] { d.Nombre, d.ApellidoPaterno, d.ApellidoMaterno }
                .Where(x => !string.IsNullOrWhiteSpace(x))), 256, true);
        // CURP, RFC, NSS, postal code and UMF lose all spaces and are cut to their field length
        // before the format checks below, so an overlong value is validated in its truncated form.
        d.Curp = Limpio(d.Curp, 18, true, true);
        d.Rfc = Limpio(d.Rfc, 13, true, true);
        d.Nss = Limpio(d.Nss, 11, false, true);
        d.CodigoPostal = Limpio(d.CodigoPostal, 5, false, true);
        d.Correo = Limpio(d.Correo, 256, false, false);
        d.Telefono = Limpio(d.Telefono, 32, false, false);
        d.Periodicidad = Limpio(d.Periodicidad, 2, false, false);
        d.Puesto = Limpio(d.Puesto, 80, false, false);
        d.Departamento = Limpio(d.Departamento, 80, false, false);
        d.Entidad = Limpio(d.Entidad, 3, true, false);
        d.Umf = Limpio(d.Umf, 3, false, true);
        d.Notas = Limpio(d.Notas, 512, false, false);
        // Estatus por defecto: activo. La fecha de baja sólo aplica si está de baja.
        d.Estatus = (Limpio(d.Estatus, 10, true, false) ?? "ACTIVO") == "BAJA" ? "BAJA" : "ACTIVO";
        if (d.Estatus == "ACTIVO") d.FechaBaja = null;

        if (string.IsNullOrWhiteSpace(d.NombreCompleto)) e.Add("Indica el nombre del trabajador.");
        // Format checks run only on values that are present; a null field counts as not provided
        // and passes.
        if (d.Curp != null && !Regex.IsMatch(d.Curp, @"^[A-Z0-9]{18}$"))
            e.Add("La CURP debe tener 18 caracteres alfanuméricos.");
        // Accepts 12 or 13 characters: three or four letters (including & and Ñ), six digits and
        // three alphanumerics, which fits the 13-character cap from the cleaning step.
        if (d.Rfc != null && !Regex.IsMatch(d.Rfc, @"^[A-Z&Ñ]{3,4}\d{6}[A-Z0-9]{3}$"))
            e.Add("El RFC no tiene un formato válido (3-4 letras, 6 dígitos de fecha y homoclave).");
        if (d.Nss != null && !Regex.IsMatch(d.Nss, @"^\d{11}$"))
            e.Add("El NSS debe ser numérico de 11 dígitos.");
        if (d.CodigoPostal != null && !Regex.IsMatch(d.CodigoPostal, @"^\d{5}$"))
            e.Add("El código postal debe ser numérico de 5 dígitos.");
        if (d.Correo != null && !Regex.IsMatch(d.Correo, @"^[^\s@]+@[^\s@]+\.[^\s@]+$"))
            e.Add("El correo no es válido.");
        if (d.Umf != null && !Regex.IsMatch(d.Umf, @"^\d{1,3}$"))
            e.Add("La UMF del IMSS debe ser numérica (1 a 3 dígitos).");
        // A payroll code that is empty after trimming is kept as an empty string and not reported.
        // Only a non-empty code that is non-numeric or longer than nine digits counts as an error.
        if (d.CodigoNomina != null)
        {
            d.CodigoNomina = d.CodigoNomina.Trim();
            if (d.CodigoNomina.Length > 0 && !Regex.IsMatch(d.CodigoNomina, @"^\d{1,9}$"))
                e.Add("El código de nómina debe ser numérico (hasta 9 dígitos).");
        }
        // These range patterns on nullable numbers do not match null, so a missing value raises no
        // error; only values that are present and out of range do.
        if (d.SalarioDiario is < 0 or > 99_999_999) e.Add("El sueldo diario está fuera de rango.");
        if (d.Sdi is < 0 or > 99_999_999) e.Add("El SDI está fuera de rango.");
        if (d.Periodicidad != null && d.Periodicidad is not ("01" or "02" or "03" or "04" or "99"))
            e.Add("La periodicidad de pago no es válida (01 sem., 02 cat., 03 mens., 04 decenal, 99 otra).");
        if (d.Riesgo is < 1 or > 5) e.Add("El grado de riesgo laboral debe estar entre 1 y 5.");
        if (d.DiasSemana is < 1 or > 7) e.Add("Los días laborales por semana deben estar entre 1 y 7.");
        if (d.TipoTrabajador is < 1 or > 4) e.Add("El tipo de trabajador no es válido.");
        if (d.TipoSalario is < 0 or > 2) e.Add("El tipo de jornada/salario no es válido.");
        // This runs after status normalization, so only a BAJA record without a leaving date fails
        // here.
        if (d.Estatus == "BAJA" && d.FechaBaja == null) e.Add("Indica la fecha de baja del trabajador.");
        return e;
    }

    /// <summary>Lista/búsqueda de expedientes de personal.</summary>
    [HttpGet("")]
    public async Task<IActionResult> Lista([FromQuery] string? q, [FromQuery] string? estatus, [FromQuery] int? centro = null)
    {
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // The search text is trimmed, upper-cased and capped at 128 characters, the same way
            // Normalizar cleans stored names.
            q = Limpio(q, 128, true);
            estatus = Limpio(estatus, 10, true);
            var conComercial = await db.TieneVinculoComercialAsync();
            // A failed commercial synchronization is logged as a warning, and the list is still
            // returned from what is already in the database.
            if (conComercial)
            {
                try
                {
                    await db.SincronizarComercialAsync(HttpContext.RequestServices
                        .GetRequiredService<PersonalBases>().ComercialMismoRfc(_cs.Empresa));
                }
                catch (Exception syncEx)
                { _log.LogWarning(syncEx, "expedientes sincronizar comercial"); }
            }
            var conNomina = await db.TieneVinculoNominaAsync(null);
            return Ok(await db.ListExpedientesAsync(q, estatus, centro, conComercial, conNomina));
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes lista"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Vincula los expedientes sin código de nómina con la nómina de la empresa enlazada,
    /// por coincidencia de identidad (CURP/RFC/NSS). Los códigos repetidos o ya asignados
    /// se reportan como conflicto, igual que los códigos que ya no están en la nómina.
    /// </summary>
    [HttpPost("vincular-nomina")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularNomina()
    {
        // The payroll catalog service is optional. When it is registered it is listed first, and
        // any failure only logs a warning, so linking still continues.
        var catalogo = HttpContext.RequestServices.GetService(typeof(INominaEmpresaCatalog))
            as INominaEmpresaCatalog;
        try
        {
            if (catalogo is not null)
                await catalogo.ListAsync(false);
        }
        catch (Exception refreshEx)
        {
            _log.LogWarning(refreshEx, "personal.nomina.admin.refresh_fail");
        }

        // Without a resolved payroll company context the request stops with 400 before any
        // database work.
        if (HttpContext.RequestServices.GetService(typeof(INominaCompanyContext))
            is not INominaCompanyContext nomina || !nomina.Resolved)
            return BadRequest(new { mensaje = "Indica primero la empresa de Comercial (/…/control) para ubicar su empresa en nómina, o entra por el enlace #/nomina-RFC desde la tarjeta." });

        try
        {
            IndiceNomina indice;
            // The payroll identity index is built on its own connection, which is disposed before
            // the employee database is opened.
            using (var cn = new SqlConnection(nomina.ConnectionString))
                indice = await NominaIdentidad.IndexacionAsync(cn);
            using var db = Db(); await db.OpenAsync();
            // Without the expediente table, or when the payroll-code check fails, the call answers
            // 428 like the other actions.
            if (!await TablaAsync(db) || !await db.TieneCodigoNominaAsync(null)) return SinTabla();
            List<(int Id, string? Nombre, string? Curp, string? Rfc, string? Nss, string? Codigo, string? Estatus)> emps =
                (await db.ListExpedientesIdentidadAsync()).ToList();
            // This holds the codes already held by any record, compared ignoring case, so a match
            // to one of them becomes a conflict and never a second owner.
            var yaTenian = emps.Where(x => !string.IsNullOrEmpty(x.Codigo)).Select(x => x.Codigo!.Trim())
                .ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Only records without a code are matched. Coincidencia returns a code, or null, along
            // with a por value that is passed on to the client.
            var candidatos = emps.Where(x => string.IsNullOrEmpty(x.Codigo))
                .Select(x =>
                {
                    var (codigo, por) = NominaIdentidad.Coincidencia(indice, x.Curp, x.Rfc, x.Nss);
                    return (Exp: x, Codigo: codigo, Por: por);
                })
                .ToList();
            // A code matched by two or more unlinked records is ambiguous, and none of them gets
            // it. Example: A and B both match 105, D matches 200 which C already holds, and E
            // matches nothing; A, B and D become conflicts, E is listed without a match if ACTIVO,
            // and nothing is linked.
            var repetidos = candidatos.Where(t => t.Codigo != null)
                .GroupBy(t => t.Codigo!, StringComparer.OrdinalIgnoreCase)
                .Where(g => g.Count() > 1).Select(g => g.Key)
                .ToHashSet(StringComparer.OrdinalIgnoreCase);
            var vinculados = new List<object>();
            var conflictos = new List<string>();
            var sinCoincidencia = new List<string>();
            // All links are written in one transaction that is committed after the loop; if an
            // exception occurs before Commit, disposing the uncommitted transaction rolls the
            // links back.
            using var tx = db.BeginTransaction();
            foreach (var (e, codigo, por) in candidatos)
            {
                if (codigo == null)
                {
                    // Unmatched records are reported only when active; the name falls back to #
                    // followed by the id.
                    if (e.Estatus == "ACTIVO") sinCoincidencia.Add(e.Nombre ?? "#" + e.Id);
                    continue;
                }
                if (repetidos.Contains(codigo) || yaTenian.Contains(codigo))
                {
                    conflictos.Add(e.Nombre + " (" + codigo + "): código ya asignado o repetido");
                    continue;
                }
                await db.VincularCodigoNominaAsync(tx, e.Id, codigo);
                vinculados.Add(new { id = e.Id, nombre = e.Nombre, codigo, por, britevex = indice.Nombres.GetValueOrDefault(codigo) });
            }
            tx.Commit();
            // Codes that records held before this call and that are absent from the payroll index
            // are also reported as conflicts; the check uses the snapshot read before linking.
            var huerfanos = emps.Where(x => !string.IsNullOrEmpty(x.Codigo) && !indice.Codigos.Contains(x.Codigo!.Trim()))
                .Select(x => x.Nombre + " (" + x.Codigo + "): el código no está en la nómina")
                .ToList();
            _log.LogInformation("personal.nomina.vincular {Db}: {Vinculados} por {Usuario}", nomina.Db, vinculados.Count, Usuario);
            // yaTenian is sent as a count of distinct existing codes, not as a list.
            return Ok(new { ok = true, nomina = nomina.Db, vinculados, yaTenian = yaTenian.Count, sinCoincidencia,
                conflictos = conflictos.Concat(huerfanos) });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "personal.nomina.hijo.error");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Centros de trabajo y turnos disponibles, con los permisos del usuario para
    /// administrarlos.
    /// </summary>
    [HttpGet("catalogos")]
    public async Task<IActionResult> Catalogos()
    {
        try
        {
            using var db = Db(); await db.OpenAsync();
            // A missing catalog table yields an empty list instead of an error, so clients still
            // get a response.
            var centros = await db.TablaExisteAsync("CentrosTrabajo", null)
                ? await db.ListCentrosAsync()
                : Enumerable.Empty<object>();
            var turnos = await db.TablaExisteAsync("Turnos", null)
                ? await db.ListTurnosAsync()
                : Enumerable.Empty<object>();
            // Administrators and holders of Catalogos.Editar may edit both catalogs; the specific
            // roles each grant one.
            var admin = User.EsAdmin() || User.IsInRole("Catalogos.Editar");
            var puedeCentro = admin || User.IsInRole("Centros.Editar");
            var puedeTurno = admin || User.IsInRole("Turnos.Editar");
            return Ok(new { centros, turnos, puedeCentro, puedeTurno });
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes catalogos"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Ficha de un empleado con los documentos de su expediente.</summary>
    [HttpGet("{id:int}")]
    public async Task<IActionResult> Obtener(int id)
    {
        try
        {
            using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            var e = await db.GetExpedienteAsync(id);
            // An unknown id answers 404 with a message; the documents are read only after the
            // record is found.
            if (e == null) return NotFound(new { mensaje = "No se encontró el empleado." });
            var docs = await db.ListExpedienteDocsAsync(id);
            return Ok(new { expediente = e, documentos = docs });
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes obtener"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Quita el acceso a la app de un expediente dado de baja.</summary>
    private async Task QuitarAppPorBajaAsync(int id)
    {
        try
        {
            using var db = new SqlConnection(_config.GetConnectionString("DefaultConnection"));
            await db.OpenAsync();
            if (await db.TieneAccesoAppAsync()
                && await db.QuitarAccesoAppAsync(_cs.Empresa ?? "", id, "Baja de expediente por " + Usuario) > 0)
            {
                await db.RegistrarAuditoriaAsync(Usuario, "QUITAR_ACCESO_APP",
                    $"Expediente #{id} dado de baja: se quitó el acceso a la app en {_cs.Empresa}.", Ip);
            }
        }
        catch (Exception ex)
        { _log.LogWarning(ex, "expedientes quitar-app #{Id}", id); }
    }

    /// <summary>
    /// Detecta el tipo real de un archivo por su firma (magic bytes): PDF, JPEG, PNG o WEBP.
    /// El nombre/extensión que da el cliente y el Content-Type NO se usan.
    /// </summary>
    internal static (string ext, string mime)? DetectarTipo(byte[] h)
    {
        // Each check first makes sure the buffer is long enough for the bytes it reads, so a short
        // or empty buffer falls through to null instead of throwing.
        if (h.Length >= 5 && h[0] == 0x25 && h[1] == 0x50 && h[2] == 0x44 && h[3] == 0x46 && h[4] == 0x2D)
            return (".pdf", "application/pdf");
        if (h.Length >= 3 && h[0] == 0xFF && h[1] == 0xD8 && h[2] == 0xFF)
            return (".jpg", "image/jpeg");
        if (h.Length >= 8 && h[0] == 0x89 && h[1] == 0x50 && h[2] == 0x4E && h[3] == 0x47
            && h[4] == 0x0D && h[5] == 0x0A && h[6] == 0x1A && h[7] == 0x0A)
            return (".png", "image/png");
        // The WEBP check reads bytes 0 to 3 and 8 to 11 and skips 4 to 7, so it needs at least 12
        // bytes.
        if (h.Length >= 12 && h[0] == 0x52 && h[1] == 0x49 && h[2] == 0x46 && h[3] == 0x46
            && h[8] == 0x57 && h[9] == 0x45 && h[10] == 0x42 && h[11] == 0x50)
            return (".webp", "image/webp");
        // Anything else, including other image formats, gives null, and the upload is refused.
        return null;
    }

    /// <summary>
    /// Sube y registra un documento digitalizado. Multipart: file + tipo (de la plantilla) +
    /// descripción. Guarda en carpeta por persona y registra su SHA-256; un archivo idéntico
    /// ya registrado en el expediente no se vuelve a guardar.
    /// </summary>
    [HttpPost("{id:int}/documentos")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("UploadPolicy")]
    [RequestSizeLimit(16 * 1024 * 1024)]
    public async Task<IActionResult> SubirDocumento(int id, IFormFile? archivo,
        [FromForm] string? tipo, [FromForm] string? descripcion)
    {
        // Both size checks use the file's reported length before anything is read into memory.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { mensaje = "El archivo está vacío." });
        // The action's request limit is 16 MB, so the whole multipart body, with its other fields,
        // can carry a file up to this 15 MB cap.
        if (archivo.Length > MaxArchivo) return BadRequest(new { mensaje = "El archivo excede el límite de 15 MB." });
        // A missing type defaults to OTRO; the value is upper-cased and must match an entry of
        // TiposDocumento exactly.
        tipo = (tipo ?? "OTRO").Trim().ToUpperInvariant();
        if (!TiposDocumento.Contains(tipo)) return BadRequest(new { mensaje = "Tipo de documento no válido." });
        descripcion = Limpio(descripcion, 256);
        // Only the file-name part of the client's name is kept, as a display and download name; it
        // never becomes part of the stored path.
        var nombre = Limpio(Path.GetFileName(archivo.FileName ?? "documento"), 255) ?? "documento";
        string? rutaDestino = null;
        try
        {
            byte[] bytes;
            // The whole file is buffered once, and the same bytes feed type detection, hashing and
            // the disk write.
            using (var ms = new MemoryStream()) { await archivo.CopyToAsync(ms); bytes = ms.ToArray(); }
            var tipoReal = DetectarTipo(bytes);
            if (tipoReal == null) return BadRequest(new { mensaje = "El contenido del archivo no es un PDF o imagen permitido." });
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            if (!await db.ExpedienteExisteAsync(id)) return NotFound(new { mensaje = "No se encontró el empleado." });

            // The hash is lowercase hex SHA-256; an identical file already in this expediente
            // returns its existing id with duplicado true, and nothing new is written.
            var sha256 = Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant();
            var (existenteId, _) = await db.GetExpDocIgualAsync(id, sha256);
            if (existenteId > 0)
                return Ok(new { success = true, id = existenteId, duplicado = true,
                    mensaje = "Documento encontrado" });

            var dir = Path.Combine(Raiz(), id.ToString());
            Directory.CreateDirectory(dir);
            // A fresh GUID name with the detected extension avoids collisions in the employee's
            // folder.
            rutaDestino = Path.Combine(dir, $"{Guid.NewGuid():N}{tipoReal.Value.ext}");
            // The file is written before the database row, so if the insert fails the catch block
            // removes the file.
            await System.IO.File.WriteAllBytesAsync(rutaDestino, bytes);

            var docId = await db.InsertExpedienteDocAsync(id, tipo, descripcion, nombre, rutaDestino, tipoReal.Value.mime,
                bytes.Length, sha256, Usuario);
            await db.MarcarExpedienteModificadoAsync(id, Usuario);
            await db.RegistrarActividadAsync(Usuario, "EXPEDIENTE_DOC_ALTA",
                $"Expediente #{id} · {tipo} · {nombre}", Ip);
            return Ok(new { success = true, id = docId });
        }
        catch (Exception ex)
        {
            // rutaDestino is set only just before the write, so earlier failures leave nothing to
            // remove; a failed delete is ignored so the 500 response still goes out.
            if (rutaDestino != null) { try { System.IO.File.Delete(rutaDestino); } catch { } }
            _log.LogError(ex, "expedientes subir-documento");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>Ver o descargar un documento digitalizado.</summary>
    [HttpGet("documentos/{docId:int}")]
    public async Task<IActionResult> VerDocumento(int docId, [FromQuery] bool descargar = false)
    {
        try
        {
            using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            var (path, mime, nombre, _) = await db.GetExpedienteDocPathAsync(docId);
            if (string.IsNullOrWhiteSpace(path)) return NotFound();
            var raiz = Raiz();
            // The stored path is normalized and must lie under the current company root. The
            // separator is appended so that a root ending in emp1 does not accept a sibling folder
            // such as emp10.
            var ruta = Path.GetFullPath(path);
            if (!ruta.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(ruta))
                return NotFound();
            var bytes = await System.IO.File.ReadAllBytesAsync(ruta);
            // Document bytes are marked so the client does not cache them.
            Response.Headers["Cache-Control"] = "no-store, no-cache, must-revalidate";
            // With descargar, the file name is sent, and ASP.NET Core turns it into an attachment
            // download; otherwise the file is returned without a name for inline display.
            return descargar
                ? File(bytes, mime, nombre)
                : File(bytes, mime);
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes ver-documento"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Elimina un documento del expediente.</summary>
    [HttpPost("documentos/{docId:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarDocumento(int docId)
    {
        try
        {
            using var db = Db();
            if (!await TablaAsync(db)) return SinTabla();
            // The expediente, type and name are read first; an expediente id of 0 means the
            // document was not found, and nothing is deleted.
            var (expedienteId, tipo, nombre) = await db.GetExpedienteDocInfoAsync(docId);
            if (expedienteId == 0) return NotFound(new { mensaje = "No se encontró el documento." });
            await db.EliminarExpedienteDocAsync(docId, Usuario);
            // The activity entry uses the values read before the delete.
            await db.RegistrarActividadAsync(Usuario, "EXPEDIENTE_DOC_BAJA",
                $"Expediente #{expedienteId} · {tipo} · {nombre}", Ip);
            return Ok(new { success = true });
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes borrar-documento"); return StatusCode(500, new { mensaje = MsgError }); }
    }
}
