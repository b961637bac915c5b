/*
 * Exposes the social-security movements module as a JSON API that every endpoint guards with the
 * same administration check before doing anything else. Employer settings, the signing certificate
 * and the contributions-file path are read and written through the per-company module
 * configuration service, while files, movements and receipts live in the personnel database. The
 * usual flow is to save the settings, generate a monthly file, then list, download, test, submit
 * and fetch its receipt by the file's numeric id. Results of the external services are wrapped
 * into plain objects, and every failure is logged and answered with the same generic message.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Administracion;
using EnlaceComercialPro.Modulos.Administracion.Servicios;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController : ControllerBase
{
    // ---------------------------------------------------------------------
    // Configuración del módulo: RP/Guía/UMF y ruta del archivo SUA.
    // ---------------------------------------------------------------------

    private bool EsEmpresaActual(NominaEmpresa x) =>
        string.Equals(x.Db, _cs.Empresa, StringComparison.OrdinalIgnoreCase);

    /// <summary>Guarda RP/Guía/UMF (FormData).</summary>
    [HttpPost("config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetConfig([FromForm] string? registroPatronal, [FromForm] string? guia, [FromForm] string? umf)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // The value must parse as an int between 1 and 99999999: "12345678" passes, while "0"
            // and "abc" are rejected with 400.
            if (!int.TryParse(registroPatronal, out var rp) || rp is < 1 or > 99999999) return BadRequest(new { message = "El RP debe ser 1–99999999." });
            // Parsing as a byte already rejects anything above 255, so "300" fails at the parse
            // step and still gets the same 1–3 message.
            if (!byte.TryParse(guia, out var g) || g is < 1 or > 3) return BadRequest(new { message = "La guía debe ser 1, 2 o 3." });
            // Only numbers from 100 to 999 pass, so "099" parses as 99 and is rejected even though
            // it has three characters.
            if (!int.TryParse(umf, out var u) || u is < 100 or > 999) return BadRequest(new { message = "La UMF debe ser de 3 dígitos (100–999)." });
            // Each value is stored by its own call, in order. If a later call throws, the earlier
            // values stay saved and the request ends in the 500 branch.
            await NominaEmpresaModuloConfigService.GuardarBlobAsync(
                _cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH", "DispmagRegistroPatronal", rp, Usuario, Ip);   // top-level por ambiente
            await NominaEmpresaModuloConfigService.GuardarBlobAsync(
                _cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH", "DispmagGuia", g, Usuario, Ip);   // top-level por ambiente
            await NominaEmpresaModuloConfigService.GuardarBlobAsync(
                _cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH", "DispmagUMF", u, Usuario, Ip);   // top-level por ambiente
            return Ok(new { message = "Configuración guardada." });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.SetConfig] error"); return StatusCode(500, new { message = MsgError }); }
    }

    // ---------------------------------------------------------------------
    // DISPMAG: GENERAR → listado de archivos → descargar → movimientos → ensayo IDSE (Playwright)
    // ---------------------------------------------------------------------

    /// <summary>DTO cerrado del formulario de captura de movimientos.</summary>
    public sealed partial class MovimientoDto
    {
        /// <summary>
        /// Every property is nullable so that a partially filled form still binds, and missing
        /// values are left for later code to reject or default.
        /// </summary>
        public int? Id { get; set; }
        public string? TipoMovimiento { get; set; }
        public string? Nss { get; set; }
        public string? ApellidoPaterno { get; set; }
        public string? ApellidoMaterno { get; set; }
        public string? Nombre { get; set; }
        public string? Curp { get; set; }
        public decimal? Sbc { get; set; }
        public int? TipoTrabajador { get; set; }
        public int? TipoSalario { get; set; }
        public int? Jornada { get; set; }
    }

    /// <summary>Genera la DISPMAG: <c>tipo</c> = DIA/SEM/QNA u <c>OPERACION</c>. Valida antes de escribir el archivo; reemplaza el DISPMAG del mismo bloque.</summary>
    [HttpPost("dispmag")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GenerarDispmag([FromForm] string? tipo)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // An empty type falls back to the per-operation type, and any other input is trimmed
            // and upper-cased, so " sem " is treated as "SEM".
            tipo = string.IsNullOrWhiteSpace(tipo) ? EnlaceComercialPro.Modulos.Administracion.ModuleKeys.TipoOperacion : tipo.Trim().ToUpperInvariant();
            // Only the three period codes and the operation type are accepted, and this is checked
            // before any file is generated.
            if (tipo is not ("DIA" or "SEM" or "QNA" or EnlaceComercialPro.Modulos.Administracion.ModuleKeys.TipoOperacion)) return BadRequest(new { message = "Tipo de DISPMAG inválido." });
            var res = await MovimientosService.GenerarAsync(_cs.GetConexionIBC(), RaizDispmag(), tipo);
            // When validation fails, the response carries the error list together with ok and
            // logId, and no audit entry is written.
            if (res.Errores.Count > 0) return BadRequest(new { message = "El archivo no pasó la validación SUA; corrige lo indicado.", errores = res.Errores, ok = res.Ok, logId = res.LogId });
            // The audit entry is written only after a successful generation and records the type
            // and the number of movements.
            await EnlaceComercialPro.Modulos.Plataforma.Servicios.AppAuditoriaService.RegistrarAsync(_cs.ControlConnectionString, Usuario, Ip, "Administracion", "DispmagGenerar", new { tipo, m = res.Movimientos.Count });
            return Ok(new { message = $"DISPMAG {res.ArchivoNombre} generado con {res.Movimientos.Count} movimiento(s).", archivo = res.ArchivoNombre, movimientos = res.Movimientos.Count, ok = res.Ok, logId = res.LogId });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.GenerarDispmag] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Listado de DISPMAG por lote (meta + estado del ensayo IDSE + movimientos incluidos).</summary>
    [HttpGet("dispmag")]
    public async Task<IActionResult> Archivos()
    {
        if (!PuedeAdministrar()) return Forbid();
        // Each entry is projected to a fixed shape that includes the IDSE state, the batch, the
        // error count and the ids of the included movements.
        try { return Ok(new { archivos = (await MovimientosService.ArchivosAsync(_cs.GetConexionIBC())).Select(a => new { a.Id, a.ArchivoNombre, a.Tipo, a.Registros, a.Generado, a.GeneradoPor, estado = a.Estado, lote = a.LoteIdse, erroresCount = a.Errores, movimientos = a.MovimientoIds }) }); }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.Archivos] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Descarga el UMFxxx.TXT guardado → fallback a disco (App_Data/Dispmag) si la fila no tiene blob.</summary>
    [HttpGet("dispmag/{id:int}")]
    public async Task<IActionResult> DescargarArchivo(int id)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            var arc = await MovimientosService.ObtenerAsync(_cs.GetConexionIBC(), id);
            if (arc is null) return NotFound();
            // Uses the stored content first and falls back to the file on disk only when the row
            // names one. A missing disk file throws and ends in the 500 branch, while a row with
            // neither source gives an empty array and then 404.
            byte[] bytes = arc.Contenido ?? (!string.IsNullOrEmpty(arc.Fichero) ? System.IO.File.ReadAllBytes(Path.Combine(RaizDispmag(), arc.Fichero)) : Array.Empty<byte>());
            if (bytes.Length == 0) return NotFound();
            // Decodes as Latin-1, which maps every byte to one character, so any content decodes
            // without failure whatever its bytes are.
            var texto = System.Text.Encoding.Latin1.GetString(bytes);
            // With a raw query parameter of any value, the text is returned as plain text and the
            // receipt lookup is skipped.
            if (Request.Query.ContainsKey("raw")) return Content(texto, "text/plain; charset=utf-8");
            var acuse = await MovimientosService.TextoAcuseAsync(_cs.GetConexionIBC(), arc);   // texto del acuse IMSS aprobado (Contenido del log) o null
            return Ok(new { archivo = arc.ArchivoNombre, fichero = texto, acuse });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.DescargarArchivo] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Movimientos de un archivo (para el drill-down del grid): los del lote o, por defecto, los generados por las fechas del archivo.</summary>
    [HttpGet("dispmag/{id:int}/movimientos")]
    public async Task<IActionResult> MovimientosDeArchivo(int id)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            var arc = await MovimientosService.ObtenerAsync(_cs.GetConexionIBC(), id);
            if (arc is null) return NotFound();
            // Maps movement type ids to display names. A type missing from this map is shown as
            // its number.
            var mapa = await MovimientosService.TiposMovAsync(_cs.GetConexionIBC());      // Id → nombre (Alta, Baja, Reingreso…)
            // Prefers the movements of the registered IDSE batch and uses the generation date
            // range only when the file has no batch ids.
            var lista = arc.IdsLote.Count > 0
                ? await MovimientosService.MovimientosPorLoteAsync(_cs.GetConexionIBC(), arc.IdsLote)
                : await MovimientosService.MovimientosPorRangoGeneradoAsync(_cs.GetConexionIBC(), arc.FDesde ?? arc.Generado ?? DateTime.MinValue, arc.FHasta ?? arc.Generado ?? DateTime.MaxValue);
            // The name is trimmed twice so that empty parts leave no stray spaces: a first
            // surname, an empty second surname and a given name give "first given". The date falls
            // back to the generation time.
            var items = lista.Select(m => new { m.Id, Tipo = m.TipoMovimiento, TipoNombre = mapa.TryGetValue(m.TipoMovimiento, out var n) ? n : m.TipoMovimiento.ToString(), m.Nss, Nombre = ((m.ApellidoPaterno + " " + m.ApellidoMaterno).Trim() + " " + m.Nombre).Trim(), m.Curp, m.ClaveTrabajador, Fecha = m.Fecha ?? m.Generado, m.Sbc });
            return Ok(new { archivo = arc.ArchivoNombre, origen = arc.IdsLote.Count > 0 ? "lote" : "fechas", movimientos = items });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.MovimientosDeArchivo] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Ensayo IDSE vía Playwright: respuesta IDSE → movimientos aceptados/observados. Puede tardar.</summary>
    [HttpPost("dispmag/{id:int}/ensayo-idse")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> EnsayoIdse(int id)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // The same connection string is reused for the test run and for the callback that
            // fetches the spreadsheet of each file id.
            var db = _cs.GetConexionIBC();
            // The service receives a delegate instead of the file itself, so it fetches the
            // spreadsheet by id when it needs it.
            var res = await IdseValidacionService.EnsayarAsync(db, id, idArchivo => MovimientosService.ObtenerXlsxIdseAsync(db, idArchivo));
            // The audit is written before the receipt is saved, so it is recorded even if saving
            // the receipt fails later.
            await EnlaceComercialPro.Modulos.Plataforma.Servicios.AppAuditoriaService.RegistrarAsync(_cs.ControlConnectionString, Usuario, Ip, "Administracion", "DispmagEnsayoIdse", new { id, total = res.Total, aceptados = res.Aceptados, observados = res.Observados, errores = res.Errores.Count });
            // Only a receipt with non-empty text is stored. Storing it here lets the history and
            // download endpoints find it afterwards.
            if (res.Acuse is { } ens && !string.IsNullOrEmpty(ens.Texto))   // el ensayo también devuelve acuse → histórico y monitor lo listan después
                await GuardarAcuseAsync(new SqlConnection(db), id, ens.Lote, ens.Texto);
            // Zero movements with no errors is reported as an empty file with a separate flag
            // instead of as a test result.
            if (res.Total == 0 && res.Errores.Count == 0) return Ok(new { message = $"El archivo {res.Archivo} no tiene movimientos SUA (vacío: solo se valida la hora).", sinMovimientos = true });
            return Ok(new { message = $"Ensayo IDSE {res.Archivo}: {res.Aceptados} aceptado(s), {res.Observados} observado(s) de {res.Total}.", ok = res.Ok, errores = res.Errores });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.EnsayoIdse] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Guarda el acuse IDSE (texto) en el log de archivos → a la par del lote, descargable de inmediato.
    /// El fallo se loguea: el ensayo no se rompe si el Contenido no se puede guardar.</summary>
    private async Task GuardarAcuseAsync(SqlConnection db, int dispmagId, long lote, string html)
    {
        try
        {
            // When the file record no longer exists, nothing is stored and nothing is logged.
            var meta = await MovimientosService.ObtenerAsync(db, dispmagId);
            if (meta is null) return;
            // The duplicate check looks for an entry with the same load type, batch and file name,
            // so a repeated test never overwrites the receipt already stored.
            if (await EnlaceComercialPro.Modulos.Personal.Servicios.AcuseImssService.YaExisteAsync(
                db, EnlaceComercialPro.Modulos.Administracion.TipoCarga.DispmagAcuse, lote, meta.ArchivoNombre))
            {   // carga previa: no anular el histórico/descarga
                _log.LogInformation("[IDSE] acuse lote {Lote} la consulta {Arch} ya existía; omito guardado para no perder histórico", lote, meta.ArchivoNombre);
                return;
            }
            // The stored name is the file name, the batch suffix and the batch number joined
            // together, and the receipt text is written as UTF-8 bytes.
            await EnlaceComercialPro.Modulos.Plataforma.Servicios.LogArchivoService.RegistrarAsync(
                await TipoCargaService.GetIdPorClaveAsync(db, EnlaceComercialPro.Modulos.Administracion.TipoCarga.DispmagAcuse),
                lote, meta.ArchivoNombre + EnlaceComercialPro.Modulos.Administracion.ModuleKeys.SuffixAcuseLote + lote,
                EnlaceComercialPro.Modulos.Administracion.ModuleKeys.ExtAcuse, Encoding.UTF8.GetBytes(html), Usuario, Ip);
        }
        catch (Exception ex) { _log.LogError(ex, "[IDSE] guardar acuse lote {Lote} para Dispmag {Id} falló", lote, dispmagId); }
    }

    /// <summary>Acuse IMSS aprobado de una generación: devuelve el Contenido del log de la presentación del lote.</summary>
    [HttpGet("dispmag/{id:int}/acuse")]
    public async Task<IActionResult> VerAcuse(int id)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // The same connection string is used both for the file lookup and for reading its
            // receipt.
            var db = _cs.GetConexionIBC();
            var arc = await MovimientosService.ObtenerAsync(db, id);
            if (arc is null) return NotFound();
            var html = await MovimientosService.TextoAcuseAsync(db, arc);
            // A file without a stored receipt gets 404, the same answer as an id that does not
            // exist.
            if (string.IsNullOrEmpty(html)) return NotFound();
            return Ok(new { archivo = arc.ArchivoNombre, acuse = html });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.VerAcuse] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Trae el acuse IDSE bajo demanda para el lote del Dispmag: consulta por lote y guarda.
    /// No borra nada si ya existe.</summary>
    [HttpPost("dispmag/{id:int}/acuse-idse")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> TraerAcuse(int id)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            var db = _cs.GetConexionIBC();
            var a = await MovimientosService.ObtenerAsync(db, id);
            if (a is null) return NotFound();
            // Without IDSE batch ids there is nothing to query, so the request is rejected before
            // calling the external service.
            if (a.IdsLote.Count == 0) return BadRequest(new { message = "Este archivo no tiene lote IDSE registrado." });
            // The service saves whatever receipts it finds; the returned count is what drives the
            // message and the audit entry.
            var acuses = await IdseValidacionService.ConsultarAcusesLoteAsync(db, a.IdsLote, dispMagId: id);
            // The audit records how many receipts were saved, including zero when IDSE returned
            // none.
            await EnlaceComercialPro.Modulos.Plataforma.Servicios.AppAuditoriaService.RegistrarAsync(_cs.ControlConnectionString, Usuario, Ip, "Administracion", "DispmagTraerAcuse", new { id, lote = a.LoteIdse, guardados = acuses.Count });
            return Ok(new { message = acuses.Count > 0 ? $"Acuse IDSE traído y guardado ({acuses.Count} lote(s))." : "IDSE no devolvió acuse para este lote (sigue en procesamiento o sin respuesta).", guardados = acuses.Count });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.TraerAcuse] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Presentar en línea (multi-patrón): por patrón con su FIEL; <c>confirmado=true</c> = firmar y cerrar (irreversible).</summary>
    [HttpPost("dispmag/{id:int}/presentar-idse")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> PresentarEnIdse(int id, [FromForm] bool confirmado = false)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // With confirmado false this only prepares and signs per employer; with true it also
            // submits and closes the file.
            var res = await IdseValidacionService.PresentarEnLineaMultipatronAsync(_cs.GetConexionIBC(), id, confirmado, Usuario, Ip);
            // An exception reported by the service is only logged, and the outcome still depends
            // on the Ok flag below.
            if (res.Exception is { } exP) _log.LogError(exP, "[MovimientosImss.PresentarEnIdse] error MX interno");
            // A failure passes the service's own HTTP status and error message through to the
            // client unchanged.
            if (!res.Ok) return StatusCode((int)res.HttpStatus, new { message = res.Error });
            if (confirmado)
            {
                // Receipts are registered only on confirmed submissions, and any notices from that
                // step are returned as avisos.
                var r = await MovimientosAcusesService.RegistrarYCancelarSiClaveAsync(_cs.GetConexionIBC(), res.Acuses, Usuario, Ip);
                return Ok(new { message = "Presentado (confirmado): firmas onsite generadas por patrón; MX en línea confirmado.", resultado = "CONFIRMADO", exito = true, avisos = r.Mensajes, confirmado, acuses = res.Acuses });
            }
            return Ok(new { message = "Firmas onsite generadas por patrón; MX en línea previo. No presentar sin revisar y usar Cancelar cala clave si toca.", resultado = res.Resultado, exito = true, confirmado, acuses = res.Acuses });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.PresentarEnIdse] error"); return StatusCode(500, new { message = MsgError }); }
    }

    // ---------------------------------------------------------------------
    // Certificado FIEL para firmar los envíos SUA→IDSE
    // ---------------------------------------------------------------------

    /// <summary>Fin de vigencia del certificado (.cer); null si no hay o no se puede leer.</summary>
    internal static DateTime? ExtraerVigenciaCert(byte[]? c)
    {
        // Any parse failure, such as a non-certificate or a damaged file, is swallowed and
        // reported as null.
        try
        {
            if (c is null) return null;
            using var cert = new System.Security.Cryptography.X509Certificates.X509Certificate2(c);
            // NotAfter is the end of validity expressed in local time, and it is returned as is.
            return cert.NotAfter;
        }
        catch { return null; }
    }

    /// <summary>Certificado FIEL del módulo SUA (solo estado/vigencia — el .cer/.key no regresan al navegador).</summary>
    [HttpGet("fiel")]
    public async Task<IActionResult> GetFiel()
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // Reads the same module configuration that SetFiel writes, but returns only status
            // fields and never the certificate or key bytes.
            var cfg = await NominaEmpresaModuloConfigService.ObtenerAsync(_cs.ControlConnectionString, ModuleKeys.Sua);
            var cer = cfg?.TryGetBlob("CfdiFielCertB64");
            // configurado is true whenever certificate bytes exist, even if they cannot be parsed
            // and certVigenteAl is null.
            return Ok(new
            {
                configurado = cer is not null,
                certVigenteAl = ExtraerVigenciaCert(cer),
                fechaModifica = cfg?.TryGetBlob("CfdiFielGuardado") is { Length: > 0 } g ? System.Text.Encoding.UTF8.GetString(g) : null
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.GetFiel] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Importa el .cer/.key/contraseña de la FIEL del SUA (el .DSA no aplica aquí).</summary>
    [HttpPost("fiel")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(200_000)]
    public async Task<IActionResult> SetFiel(IFormFile? cer, IFormFile? key, [FromForm] string? password)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // All three inputs are required together, and a missing part is rejected before
            // anything is read.
            if (cer is null || key is null || string.IsNullOrWhiteSpace(password)) return BadRequest(new { message = "Sube el .cer, la .key y la contraseña." });
            // Checks the original name of the uploaded key file, so a file that is not an
            // importable key is turned away before its content is read.
            if (!RhFirmaService.EsKeyImportable(RhFirmaService.NombreOriginal(key.FileName))) return BadRequest(new { message = "Sube el archivo .key de la llave privada (el .DSA no aplica aquí)." });
            byte[] cb, kb;
            // Each upload is copied fully into memory; the 200,000-byte request limit keeps this
            // small.
            using (var ms = new MemoryStream()) { await cer.CopyToAsync(ms); cb = ms.ToArray(); }
            using (var ms = new MemoryStream()) { await key.CopyToAsync(ms); kb = ms.ToArray(); }
            // Empty uploads are rejected here, after copying, because a file can be present in the
            // form while having zero length.
            if (cb.Length == 0 || kb.Length == 0) return BadRequest(new { message = "Archivos vacíos o ilegibles." });
            // Certificate and key are written in a single call so the two entries are updated
            // together.
            await NominaEmpresaModuloConfigService.GuardarBlobsAsync(_cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH",
                new Dictionary<string, object?> { ["CfdiFielCertB64"] = cb, ["CfdiFielKeyB64"] = kb },
                Usuario, Ip);   // top-level por ambiente
            return Ok(new { message = "FIEL del SUA guardada." });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.SetFiel] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Quita la FIEL del módulo.</summary>
    [HttpPost("fiel/quitar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> QuitarFiel()
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // Writing null to both entries in one call clears the certificate and the key
            // together.
            await NominaEmpresaModuloConfigService.GuardarBlobsAsync(_cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH",
                new Dictionary<string, object?> { ["CfdiFielCertB64"] = null, ["CfdiFielKeyB64"] = null },
                Usuario, Ip);   // top-level por ambiente
            return Ok(new { message = "FIEL del SUA quitada." });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.QuitarFiel] error"); return StatusCode(500, new { message = MsgError }); }
    }

    // ─── SUA: ruta del archivo, cruce y trabajadores ───

    /// <summary>Estado del .SUA: ruta configurada, disponibilidad y tamaño.</summary>
    [HttpGet("sua")]
    public async Task<IActionResult> GetSua()
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            var cfg = await NominaEmpresaModuloConfigService.ObtenerAsync(_cs.ControlConnectionString, ModuleKeys.Sua);
            // The stored path is read through the shared safe reader, so the same value is used
            // here, in GetConfig and in CruceSua.
            var ruta = EnlaceComercialPro.Modulos.Facturacion.CambioAltaBajaModuleController.LeerRutaSegura(cfg?.TryGetBlob("DispmagRuta"));
            // A blank path and a path that does not exist both count as unavailable, and
            // File.Exists also returns false when the path cannot be accessed.
            var disp = !string.IsNullOrWhiteSpace(ruta) && System.IO.File.Exists(ruta);
            return Ok(new
            {
                ruta,
                disponible = disp,
                tamano = disp ? new System.IO.FileInfo(ruta!).Length : (long?)null
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.GetSua] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Guarda la ruta del .SUA para la empresa en curso (por ambiente).</summary>
    [HttpPost("sua")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetSua([FromForm] string? ruta)
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            if (string.IsNullOrWhiteSpace(ruta)) return BadRequest(new { message = "La ruta del archivo es requerida." });
            // Rejected when it ends in a slash or backslash after trimming, for example "C:\SUA\".
            if (ruta.TrimEnd().EndsWith("\\") || ruta.TrimEnd().EndsWith("/")) return BadRequest(new { message = "La ruta debe terminar en el nombre del archivo, no en carpeta." });
            // The trimmed value is the one that is checked, saved and returned.
            var n = ruta.Trim();
            // Relative paths such as "datos.sua" are rejected, so only absolute paths are saved.
            if (!System.IO.Path.IsPathRooted(n)) return BadRequest(new { message = "La ruta debe ser absoluta." });
            await NominaEmpresaModuloConfigService.GuardarBlobAsync(_cs.ControlConnectionString, ModuleKeys.Sua, _cs.Empresa, "DRH", EnlaceComercialPro.Modulos.Facturacion.CambioAltaBajaModuleController.RutaKey, n, Usuario, Ip);
            return Ok(new { message = "Ruta del archivo guardada.", ruta = n });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.SetSua] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>Cruce del .SUA configurado con los movimientos IMSS; después traslada las actualizaciones a Movimientos IMSS.</summary>
    [HttpPost("sua/cruce")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> CruceSua()
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            var cfgSua = await NominaEmpresaModuloConfigService.ObtenerAsync(_cs.ControlConnectionString, ModuleKeys.Sua);
            var ruta = EnlaceComercialPro.Modulos.Facturacion.CambioAltaBajaModuleController.LeerRutaSegura(cfgSua?.TryGetBlob("DispmagRuta"));
            // Checks that the file exists at the time of the request and not only that a path is
            // configured.
            if (string.IsNullOrWhiteSpace(ruta) || !System.IO.File.Exists(ruta)) return BadRequest(new { message = "Configura y verifica la ruta del archivo .SUA." });
            // The employer number comes from the payroll module's configuration, and it may be
            // null when that entry is missing.
            var patron = (await NominaEmpresaModuloConfigService.ObtenerAsync(_cs.ControlConnectionString, ModuleKeys.Nom))?.TryGetBlob("NominaNumeroPatronal");
            // Generates and cross-checks in one service call, and its result supplies the batch,
            // counts and differences for the response.
            var r = await MovimientosService.GenerarYCruzarSuaAsync(_cs.GetConexionIBC(), _cs.Empresa, ruta, patron, Usuario, Ip);
            // Stays 0 when the tables are missing or the procedure returns no row.
            int pasados = 0;   // SP de Catalogos_Procesos: traslada las actualizaciones del SUA → Movimientos IMSS
            // The procedure runs on a single connection supplied by the helper and only after the
            // table check passes.
            await EnlaceComercialPro.Modulos.Facturacion.CfdiServicio.ConConexionUnicaAsync(_cs.GetConexionIBC(), async cn =>
            {
                if (!await TablaAsync(cn))
                    return;
                await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("EXEC Catalogos_Procesos.dbo.usp_TrasladarActualizaciones_SUA_MovimientosIMSS_Migrar", cn);
                await using var rd = await cmd.ExecuteReaderAsync();
                // Only the first column of the first row is read, and a database null counts as 0.
                if (await rd.ReadAsync())
                    pasados = rd.IsDBNull(0) ? 0 : Convert.ToInt32(rd.GetValue(0));
            });
            // The audit records the batch, whether the run was global and the number of movements,
            // but not the count moved.
            await EnlaceComercialPro.Modulos.Plataforma.Servicios.AppAuditoriaService.RegistrarAsync(_cs.ControlConnectionString, Usuario, Ip, "Administracion", "CruceSua", new
            {
                lote = r.LoteId,
                global = r.EsGlobal,
                movs = r.Movimientos
            });
            // The message depends on whether the file was global or per employer, and the
            // remaining fields come directly from the cross-check result.
            return Ok(new
            {
                message = r.EsGlobal
                    ? $"SUA global: {r.Movimientos} movimiento(s) validados y presentados en línea (RP del selector identificado)."
                    : $"SUA por patrón: {r.Movimientos} movimiento(s) cruzados (ContenidoCFDI + alertas); impresión al cierre del SUA.",
                lote = r.LoteId,
                movimientos = r.Movimientos,
                diferencias = r.Diferencias,
                esGlobal = r.EsGlobal,
                ags = r.RpAg,
                sucursal = r.EmpleadosSucursal,
                noEncontradosBD = r.MovEnSuaSinEmpleadoBd,
                pasaMovimientos = pasados
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.CruceSua] error"); return StatusCode(500, new { message = MsgError }); }
    }

    /// <summary>
    /// Trabajadores del .SUA activo por patrón de esta empresa, con coincidencia exacta de RP.
    /// </summary>
    [HttpGet("sua/trabajadores")]
    public async Task<IActionResult> TrabajadoresSua()
    {
        if (!PuedeAdministrar()) return Forbid();
        try
        {
            // Looks only for the active contributions file, and returns null when there is none.
            var sua = await EnlaceComercialPro.Modulos.Personal.Servicios.SuaParserService.LeerActivoAsync(_cs.GetConexionIBC());
            // With no active file the answer is still 200, with disponible false and an empty
            // list.
            if (sua is null) return Ok(new { disponible = false, trabajadores = Array.Empty<object>(), message = "No hay un archivo SUA activo (solo el del mes en curso)." });
            var db = _cs.GetConexionIBC();
            // Lists active payroll providers, keeps the current company's rows and drops any
            // without an employer number.
            var nominas = (await EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaProveedorService.ListarActivosPorEmpresaAsync(_cs.ControlConnectionString))
                .Where(x => EsEmpresaActual(x))   // solo patrones de ESTA empresa
                .Select(x => new
                {
                    n = x.Nombre,
                    rp = NominaEmpresaModuloConfigService.ParsearDatosImss(NominaEmpresaModuloConfigService.LeerSua(x.ConfigJson)).RegistroPatronal
                })
                .Where(x => !string.IsNullOrWhiteSpace(x.rp)).ToList();
            // One connection is opened and reused for every employer query below.
            await using var cn = new Microsoft.Data.SqlClient.SqlConnection(db);
            await cn.OpenAsync();
            var trabajadores = new List<object>();
            // One query runs per employer, so each employer contributes up to 200 workers to the
            // list.
            foreach (var n in nominas)
            {
                // solo coincidencia EXACTA de RP, nunca por prefijo.
                await using var cmd = new Microsoft.Data.SqlClient.SqlCommand(
                    "SELECT TOP (200) catMovNombresPatron,catMovNss,catMovCurp,catMovApellido1,catMovApellido2,catMovNombre " +
                    "FROM " + EnlaceComercialPro.Modulos.Administracion.ModuleKeys.DbCatalogosProcesos + ".dbo.catMovImss WHERE catMovNombresPatron = @rp ORDER BY catMovApellido1, catMovApellido2, catMovNombre", cn);   // cross-database
                // The number is sent as a parameter and compared by equality, so partial numbers
                // never match other employers.
                cmd.Parameters.AddWithValue("@rp", n.rp);
                await using var rd = await cmd.ExecuteReaderAsync();
                while (await rd.ReadAsync())
                    trabajadores.Add(new { patron = n.n, rp = rd.GetString(0), nss = rd.GetString(1), curp = rd.GetString(2), nombre = $"{rd.GetString(3)} {rd.GetString(4)} {rd.GetString(5)}".Trim() });
            }
            return Ok(new
            {
                disponible = true,
                archivo = sua.NombreArchivo,
                rpArchivo = sua.Lineas.Count > 0 ? sua.Lineas[0].RegistroPatronal : "",
                trabajadores
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[MovimientosImss.TrabajadoresSua] error"); return StatusCode(500, new { message = MsgError }); }
    }
}
