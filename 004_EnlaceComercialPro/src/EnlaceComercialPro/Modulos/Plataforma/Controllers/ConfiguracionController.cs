/*
 * Serves the settings panel's HTTP endpoints under api/configuracion. Each action checks its
 * input, hands the work to one of the injected services (_ayuda, _respaldos, _britevex,
 * _configuracion) or to the static ServicioCredencialesOperativo, and turns the result into a
 * status code. The only state shared across requests is the active company from _companyContext
 * and the static fields of RespaldoAutomaticoBackgroundService and RestoreDrillService. The forced
 * backup and the restore drill start work in the background and answer at once, so the client
 * polls the history or restore-drill/estado for the outcome. Response bodies differ by endpoint:
 * ok/msg, ok/error or success/mensaje.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using System.IO.Compression;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Route("api/configuracion")]
    [ApiController]
    [Authorize(Policy = "Interno")]
    public partial class ConfiguracionController : ControllerBase
    {
        /// <summary>
        /// These are constants because attribute arguments must be compile-time values.
        /// RolesAyudaAdmin and RolesRespaldo hold the same three roles. RolesRestoreDrill leaves
        /// out "Administrador", so only Admin and SuperAdmin can start or poll a drill.
        /// </summary>
        private const string RolesAyudaAdmin = "Admin,SuperAdmin,Administrador";
        /// <summary>
        /// The title limit applies to the trimmed title. The content limit applies to the raw
        /// content as sent, so its leading and trailing whitespace counts toward the 100000
        /// characters.
        /// </summary>
        private const int MaxTituloAyuda = 200;
        private const int MaxContenidoAyuda = 100000;
        private const string RolesRespaldo = "Admin,SuperAdmin,Administrador";
        private const string RolesRestoreDrill = "Admin,SuperAdmin";

        /// <summary>
        /// Gives both the active company's connection string (through _connectionString) and
        /// EmpresaActual, which SubirLogo uses for the panel logo.
        /// </summary>
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read only by SubirLogo, to find the web root and content root when saving the client
        /// logo.
        /// </summary>
        private readonly Microsoft.AspNetCore.Hosting.IWebHostEnvironment _env;
        private readonly ConfiguracionServicio _configuracion;
        private readonly ConfiguracionBritevexServicio _britevex;
        private readonly RespaldosServicio _respaldos;
        private readonly AyudaServicio _ayuda;

        /// <summary>
        /// SQL Server error 208 means an invalid object name. In this controller it is treated as
        /// "the help table does not exist yet", so the help endpoints answer with an empty list
        /// instead of an error.
        /// </summary>
        private static bool SinTablaAyuda(Exception ex) =>
            ex is Microsoft.Data.SqlClient.SqlException sql && sql.Number == 208;

        // Ayuda de campos (ayuda documentada por módulo + campo).
        [HttpGet("ayuda/{claveModulo}")]
        public async Task<IActionResult> ObtenerAyuda(string claveModulo)
        {
            if (string.IsNullOrEmpty(claveModulo)) return Ok(Array.Empty<AyudaTema>());
            // The filtered catch comes before the general one. A missing table therefore produces
            // an empty list without a log entry, while any other failure is logged and answered
            // with 500.
            try
            {
                return Ok(await _ayuda.TemasAsync(claveModulo));
            }
            catch (Exception ex) when (SinTablaAyuda(ex))
            {
                // Schema aún no aplicado: tooltips fail-soft sin romper la app.
                return Ok(Array.Empty<AyudaTema>());
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Ayuda.Obtener", "Error al leer ayuda de campos");
                return StatusCode(500, new { ok = false, error = "Error interno al leer la ayuda" });
            }
        }

        // Administración de la ayuda de campos.
        [Authorize(Roles = RolesAyudaAdmin)]
        [HttpGet("ayuda-admin")]
        public async Task<IActionResult> ObtenerAyudaAdmin()
        {
            // Works like ObtenerAyuda, but returns every help row for the admin grid. A missing
            // table gives an empty AyudaFila array, so the grid opens with no rows instead of
            // failing.
            try
            {
                return Ok(await _ayuda.TodasAsync());
            }
            catch (Exception ex) when (SinTablaAyuda(ex))
            {
                return Ok(Array.Empty<AyudaFila>());
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Ayuda.ObtenerAdmin", "Error al listar ayuda de campos");
                return StatusCode(500, new { ok = false, error = "Error interno al listar la ayuda" });
            }
        }

        /// <summary>
        /// Checks run in this order: a request without a module key, an empty title or empty
        /// content, a title that is too long, content that is too long, and finally a negative Id.
        /// Only after all of these pass is the database touched.
        /// </summary>
        [Authorize(Roles = RolesAyudaAdmin)]
        [HttpPost("ayuda-guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarAyuda([FromBody] AyudaRequest req)
        {
            if (req == null || string.IsNullOrWhiteSpace(req.ClaveModulo))
                return BadRequest(new { ok = false, msg = "Datos incompletos" });

            // The title is trimmed before both the empty check and the length check. For example,
            // "  Alta  " becomes "Alta", which has length 4. The content is trimmed only for the
            // blank check and is otherwise passed on unchanged.
            string titulo = (req.Titulo ?? "").Trim();
            string contenido = req.ContenidoMD ?? "";
            if (titulo.Length == 0 || contenido.Trim().Length == 0)
                return BadRequest(new { ok = false, msg = "Título y contenido son obligatorios" });
            if (titulo.Length > MaxTituloAyuda)
                return BadRequest(new { ok = false, msg = $"Título inválido (máx {MaxTituloAyuda} caracteres)" });
            if (contenido.Length > MaxContenidoAyuda)
                return BadRequest(new { ok = false, msg = "Contenido demasiado largo" });
            // An Id of zero passes here, whereas EliminarAyuda requires a positive Id.
            if (req.Id < 0)
                return BadRequest(new { ok = false, msg = "Datos incompletos" });

            try
            {
                // The trimmed title and the unchanged content are passed separately from req. A
                // false result is reported as 404, because the topic being edited is gone.
                bool ok = await _ayuda.GuardarAsync(req, titulo, contenido);
                if (!ok) return NotFound(new { ok = false, error = "El tema ya no existe" });
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Ayuda.Guardar", "Error al guardar el tema de ayuda");
                return StatusCode(500, new { ok = false, error = "Error interno al guardar la ayuda" });
            }
        }

        [Authorize(Roles = RolesAyudaAdmin)]
        [HttpPost("ayuda-eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarAyuda([FromBody] AyudaRequest req)
        {
            // A null body or an Id of zero or less never reaches the service.
            if (req == null || req.Id <= 0)
                return BadRequest(new { ok = false, msg = "Datos incompletos" });
            try
            {
                // A false result means no row matched the Id, and the caller gets 404 instead of
                // 200.
                bool ok = await _ayuda.EliminarAsync(req.Id);
                return ok
                    ? Ok(new { ok = true })
                    : NotFound(new { ok = false, error = "El tema ya no existe" });
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Ayuda.Eliminar", "Error al eliminar el tema de ayuda");
                return StatusCode(500, new { ok = false, error = "Error interno al eliminar la ayuda" });
            }
        }

        // ── Respaldos automáticos ──
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("backup-settings")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetBackupSettings()
        {
            // This endpoint and the other backup read endpoints share three rules. Each requires
            // the MOD_RESPALDOS or MOD_RESPALDOS_GRP module switch through ModuloActivo. Each
            // requires RolesRespaldo. Any exception is swallowed without logging and answered with
            // 500 in the success/mensaje shape.
            try
            {
                return Ok(await _respaldos.PoliticaAsync());
            }
            catch (Exception)
            {
                return StatusCode(500, new { success = false, mensaje = "Error al obtener política de respaldo automático" });
            }
        }

        /// <summary>
        /// Returns the automatic backup history from the service unchanged. Its gates and error
        /// shape are the same as GetBackupSettings.
        /// </summary>
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("backup-history")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetBackupHistory()
        {
            try
            {
                return Ok(await _respaldos.HistorialAsync());
            }
            catch (Exception)
            {
                return StatusCode(500, new { success = false, mensaje = "Error al obtener histórico de respaldos automáticos" });
            }
        }

        /// <summary>
        /// Returns the dashboard as built by TableroAsync. A failure gives 500 with success false.
        /// </summary>
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("backup-dashboard")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetBackupDashboard()
        {
            try
            {
                return Ok(await _respaldos.TableroAsync());
            }
            catch (Exception)
            {
                return StatusCode(500, new { success = false, mensaje = "Error al construir el tablero de respaldos" });
            }
        }

        /// <summary>
        /// Lanza en segundo plano la prueba de restauración del respaldo indicado.
        /// </summary>
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpPost("restore-drill")]
        [Authorize(Roles = RolesRestoreDrill)]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> RestoreDrill([FromForm] string? archivo)
        {
            // The file name arrives as a form field, not as JSON, and a blank value is rejected
            // before any path handling.
            if (string.IsNullOrWhiteSpace(archivo))
                return BadRequest(new { ok = false, msg = "Selecciona un archivo de respaldo a validar" });

            // Path.GetFileName removes any directory part, so "..\\otra\\copia.bck" becomes
            // "copia.bck" and only a bare name reaches the service.
            string nombre = Path.GetFileName(archivo);
            // The extension test ignores case, so "X.BCK" and "x.par" both pass. Any other
            // extension gets 400 before the service is called.
            if (!nombre.EndsWith(".bck", StringComparison.OrdinalIgnoreCase) &&
                !nombre.EndsWith(".Par", StringComparison.OrdinalIgnoreCase))
                return BadRequest(new { ok = false, msg = "Solo se validan respaldos .bck o .Par" });

            try
            {
                // The caller's name, or "sistema" when there is none, goes with the request to
                // start the drill.
                var (estado, msg) = await _respaldos.IniciarPruebaRestauracionAsync(
                    nombre,
                    User.Identity?.Name ?? "sistema");
                // RutaInvalida maps to 400 with the service's own message, NoExiste to 404 with a
                // fixed message, and EnCurso to 409 with the service's message. Any other state is
                // reported as started. The drill's real outcome is read later from
                // restore-drill/estado.
                return estado switch
                {
                    InicioPruebaRestauracion.RutaInvalida =>
                        BadRequest(new { ok = false, msg }),
                    InicioPruebaRestauracion.NoExiste =>
                        NotFound(new { ok = false, msg = "El respaldo no existe en la carpeta configurada" }),
                    InicioPruebaRestauracion.EnCurso =>
                        Conflict(new { ok = false, msg }),
                    _ => Ok(new { ok = true, enCurso = true, mensaje = "Prueba de restauración iniciada en segundo plano" })
                };
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, msg = "Error interno al lanzar la validación" });
            }
        }

        /// <summary>Estado de la última/corriente prueba de restauración (sondeo).</summary>
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("restore-drill/estado")]
        [Authorize(Roles = RolesRestoreDrill)]
        public IActionResult RestoreDrillEstado()
        {
            // RestoreDrillService.Estado is static, so every caller sees the same latest drill.
            // When it is null the answer is existe=false.
            var estado = EnlaceComercialPro.Services.RestoreDrillService.Estado;
            if (estado is null)
                return Ok(new { existe = false });
            // The elapsed time is Fin minus Inicio, or now minus Inicio while Fin is still unset.
            // For example, a drill started 90.7 s ago and still running reports segundos = 90,
            // because the int cast truncates. While Resultado is null, ok is false, mensaje is ""
            // and tablas is 0.
            return Ok(new
            {
                existe = true,
                archivo = estado.Archivo,
                terminado = estado.Terminado,
                segundos = (int)((estado.Fin ?? DateTime.UtcNow) - estado.Inicio).TotalSeconds,
                ok = estado.Resultado?.Ok ?? false,
                mensaje = estado.Resultado?.Detalle ?? "",
                tablas = estado.Resultado?.Tablas ?? 0
            });
        }

        /// <summary>
        /// Stores the automatic backup policy. The path, the retention and the user are worked out
        /// here, and the rest of the validation is left to GuardarPoliticaAsync.
        /// </summary>
        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpPost("backup-settings")]
        [Authorize(Roles = RolesRespaldo)]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> UpdateBackupSettings([FromBody] BackupSettingsRequest req)
        {
            if (req is null)
                return BadRequest(new { ok = false, msg = "Datos incompletos" });

            // Only a missing time is rejected here. An empty or malformed value after trimming is
            // passed on, and any message returned by GuardarPoliticaAsync comes back as 400.
            string? hora = req.Time?.Trim();
            if (hora is null)
                return BadRequest(new { ok = false, msg = "La hora debe tener formato HH:mm (ej. 02:15)" });

            // A blank path falls back to C:\Respaldos, and that fallback is also checked by
            // ValidarRuta before anything is saved.
            string pathDest = string.IsNullOrWhiteSpace(req.Path) ? @"C:\Respaldos" : req.Path!.Trim();
            string? errPath = _respaldos.ValidarRuta(pathDest);
            if (errPath != null)
                return BadRequest(new { ok = false, msg = errPath });

            // Retention is clamped to the range 0 to 500. For example, -3 becomes 0, 900 becomes
            // 500 and 30 stays 30.
            int retencion = Math.Clamp(req.Retention, 0, 500);

            try
            {
                // A non-null string from the service is a validation message and is returned as
                // 400. Only an exception produces 500.
                string? err = await _respaldos.GuardarPoliticaAsync(req, hora, pathDest, retencion, User?.Identity?.Name ?? "sistema");
                if (err != null)
                    return BadRequest(new { ok = false, msg = err });
                return Ok(new { ok = true, msg = "Política de respaldos automáticos guardada" });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, msg = "Error al guardar la política de respaldo automático" });
            }
        }

        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpPost("force-backup")]
        [Authorize(Roles = RolesRespaldo)]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ForceBackup([FromServices] IServiceProvider serviceProvider)
        {
            // If the background service reports that a backup is already running, the request is
            // refused without starting another one.
            if (RespaldoAutomaticoBackgroundService.EnEjecucion)
                return BadRequest(new { ok = false, msg = "Ya hay un respaldo en ejecución" });

            try
            {
                // The stored destination is checked before anything is launched, so a bad path is
                // reported to the caller instead of only failing inside the background task.
                string rutaActual = await _respaldos.RutaAsync();
                string? errRuta = _respaldos.ValidarRuta(rutaActual);
                if (errRuta != null)
                    return BadRequest(new { ok = false, msg = $"Ruta destino configurada inválida: {errRuta}" });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, msg = "Error al iniciar el respaldo" });
            }

            // El respaldo puede tardar más que el request HTTP. Se ejecuta en background y se
            // responde de inmediato; el frontend consulta historial/bitácora.
            var sp = RespaldoAutomaticoBackgroundService.ProveedorRaiz ?? serviceProvider;
            // The user name and the service reference are copied into locals before the response
            // is sent. The background lambda therefore uses these copies and not User or the
            // controller. sp is the root provider when the background service has set one, and
            // otherwise the request's own provider.
            var usuario = User?.Identity?.Name ?? "sistema";
            var respaldos = _respaldos;

            // The task is started and not awaited. A failure to write the audit entry is
            // swallowed, and EjecutarRespaldoAsync runs either way.
            _ = Task.Run(async () =>
            {
                try
                {
                    await respaldos.BitacoraAsync(usuario, "RESPALDO_MANUAL", "Respaldo manual solicitado desde Configuración");
                }
                catch
                {
                    // la bitácora no impide el respaldo
                }
                await RespaldoAutomaticoBackgroundService.EjecutarRespaldoAsync(sp);
            });

            // This 200 means only that the backup was launched. Success or failure shows up later
            // in the history and the audit log.
            return Ok(new { ok = true, msg = "Respaldo iniciado en segundo plano. Revisa el Histórico y la Bitácora para confirmar." });
        }

        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("backup-files")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetBackupFiles()
        {
            try
            {
                // Returns the file list exactly as ArchivosAsync builds it. Any exception becomes
                // 500 with success false.
                var files = await _respaldos.ArchivosAsync();
                return Ok(files);
            }
            catch (Exception)
            {
                return StatusCode(500, new { success = false, mensaje = "Error al obtener archivos de respaldo" });
            }
        }

        [EnlaceComercialPro.Filters.ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
        [HttpGet("descargar-respaldo")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> DescargarRespaldo([FromQuery] string? archivo)
        {
            // The file name comes from the query string, and a blank value is rejected before any
            // lookup.
            if (string.IsNullOrWhiteSpace(archivo))
                return BadRequest(new { ok = false, msg = "Archivo no especificado" });

            // As in RestoreDrill, only the bare file name is kept and it must end in .bck or .Par,
            // ignoring case.
            string nombre = Path.GetFileName(archivo);
            if (!nombre.EndsWith(".bck", StringComparison.OrdinalIgnoreCase) &&
                !nombre.EndsWith(".Par", StringComparison.OrdinalIgnoreCase))
                return BadRequest(new { ok = false, msg = "Solo se permiten descargar archivos de respaldo (.bck o .Par)" });

            try
            {
                // The configured backup folder is read and checked again on every download, so a
                // policy path that later became invalid stops downloads with 400.
                string ruta = await _respaldos.RutaAsync();
                string? errRuta = _respaldos.ValidarRuta(ruta);
                if (errRuta != null) return BadRequest(new { ok = false, msg = errRuta });

                // The file is looked for only inside the configured folder. A missing file gets
                // 404.
                string filePath = Path.Combine(ruta, nombre);
                if (!System.IO.File.Exists(filePath))
                    return NotFound(new { ok = false, msg = "Archivo no encontrado en el servidor" });

                // The download is logged with the user and the remote IP before the file is
                // opened. If this audit write throws, the catch returns 500 and no file is sent.
                await _respaldos.BitacoraAsync(User.Identity?.Name ?? "sistema", "DESCARGA_RESPALDO", $"Archivo: {nombre}, IP: {HttpContext.Connection.RemoteIpAddress}");
                // The stream is handed to the File result, which writes it to the response and
                // then disposes it. It is opened with FileShare.Read, so other readers of the same
                // backup are not blocked.
                var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
                return File(stream, "application/octet-stream", nombre);
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, msg = "Error al descargar los archivos de respaldo" });
            }
        }

        /// <summary>
        /// A missing connection string and a failed read both give 200 with an empty list, so the
        /// panel shows an empty catalogue instead of an error.
        /// </summary>
        [HttpGet("catalogo-contabilidad")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetCatalogoContabilidad()
        {
            // Sin cadena de conexión configurada devuelve lista vacía (no error).
            if (string.IsNullOrWhiteSpace(_connectionString))
                return Ok(new object[] { });
            try
            {
                var list = await _britevex.CuentasAfectablesAsync();
                return Ok(list);
            }
            catch (Exception ex)
            {
                // The exception message goes to the system audit log, and the caller still gets an
                // empty list.
                EnlaceComercialPro.Modulos.Plataforma.Servicios.BitacoraSistemaServicio.Registrar(false, $"No se pudo leer el catálogo de contabilidad: {ex.Message}");
                return Ok(new object[] { });
            }
        }

        // ── Parámetros eng_ParametrosMsj (panel de Configuración, solo lectura) ────
        [HttpGet("britevex/eng-parameters")]
        [Authorize(Roles = RolesRespaldo)]
        public async Task<IActionResult> GetEngParameters(
            string? search = null, int? moduleId = null, bool excluirSchemaInterno = true, string? idsCsv = null)
        {
            // With no connection string the endpoint returns the same empty shape it uses when
            // nothing matches.
            if (string.IsNullOrWhiteSpace(_connectionString))
                return Ok(new { total = 0, truncado = false, registros = Array.Empty<object>() });

            // Sin criterio de búsqueda devuelve vacío.
            if (!ReglasBritevexConfiguracion.BusquedaSuficiente(search, moduleId, idsCsv))
                return Ok(new { total = 0, truncado = false, registros = Array.Empty<object>(),
                    mensaje = "Escriba una clave de módulo o un texto en el filtro para consultar" });

            // Lista de ids separada por comas; solo enteros positivos.
            long[]? idsParam = null;
            // The id list is parsed only when idsCsv has content. Otherwise idsParam stays null
            // and the search uses the other filters.
            if (!string.IsNullOrWhiteSpace(idsCsv))
            {
                // A token that fails to parse leaves 0, and zeros and negatives are then dropped.
                // For example, "12, abc, -5, 12,7" gives 12, 0, -5, 12, 7, which becomes 12, 12, 7
                // and then [12, 7] after Distinct.
                idsParam = idsCsv.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                    .Select(t => { long.TryParse(t, out var n); return n; })
                    .Where(n => n > 0).Distinct().ToArray();
                // If ids were given but none was valid, the endpoint returns an empty result
                // without querying, instead of searching with no id filter.
                if (idsParam.Length == 0)
                    return Ok(new { total = 0, truncado = false, registros = Array.Empty<object>() });
            }

            try
            {
                // truncado is true when the row count equals
                // BriteVexConfiguracionServicio.EngMaxRegistros. A result of exactly the cap is
                // therefore flagged as possibly incomplete.
                var lista = await _britevex.ParametrosAsync(search, moduleId, idsParam, excluirSchemaInterno);
                return Ok(new
                {
                    total = lista.Count,
                    truncado = lista.Count == ReglasBritevexConfiguracion.TopParametros,
                    registros = lista
                });
            }
            catch (Exception ex)
            {
                // A failure is logged to the system audit log and still answered with 200, with an
                // added error field the panel can show.
                EnlaceComercialPro.Modulos.Plataforma.Servicios.BitacoraSistemaServicio.Registrar(false, $"No se pudieron leer los parámetros eng_ParametrosMsj: {ex.Message}");
                return Ok(new { total = 0, truncado = false, registros = Array.Empty<object>(), error = "No se pudo leer eng_ParametrosMsj" });
            }
        }

        /// <summary>
        /// There is no try/catch here, so an exception from ModulosConParametrosAsync goes up the
        /// pipeline. A missing connection string gives an empty list.
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("britevex/modulos-list")]
        public async Task<IActionResult> GetModulosBritevexList()
        {
            if (string.IsNullOrWhiteSpace(_connectionString))
                return Ok(new object[] { });
            return Ok(await _britevex.ModulosConParametrosAsync());
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("todos-modulos-britevex")]
        public async Task<IActionResult> GetTodosModulosBritevex()
        {
            try
            {
                // Returns the document catalogue. A failure is logged and answered with 500 in the
                // message/details shape.
                return Ok(await _britevex.CatalogoDocumentosAsync());
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.GetTodosModulosBritevex", "Error al leer el catálogo de documentos");
                return StatusCode(500, new { message = "Error al obtener el catálogo de documentos", details = "Error interno de configuración" });
            }
        }

        // ── Módulos en desarrollo ──
        [HttpGet("modulos-dev")]
        public async Task<IActionResult> GetModulosDev()
        {
            // Only the controller-wide Interno policy applies here, with no role check. The list
            // is returned as the service builds it.
            var lista = await _configuracion.ModulosEnDesarrolloAsync();
            return Ok(lista);
        }

        // ── Módulos ──
        [HttpGet("modulos")]
        public async Task<IActionResult> GetModulos()
        {
            // Returns the current module switches. Like GetModulosDev, it requires only the
            // class-level policy.
            var interruptores = await _configuracion.InterruptoresAsync();
            return Ok(interruptores);
        }

        [HttpPost("modulos")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> UpdateModulo([FromBody] ModuloRequest req)
        {
            // The switch is flipped only when a key is present. UsuarioActual may be an empty
            // string when the identity has no name.
            if (req == null || string.IsNullOrWhiteSpace(req.Clave))
                return BadRequest(new { ok = false, msg = "Datos incompletos" });

            await _configuracion.CambiarInterruptorAsync(req.Clave, req.Activo, UsuarioActual);
            return Ok(new { ok = true });
        }

        // ── Gestor de módulos ──
        /// <summary>
        /// Catálogo de módulos que pinta el gestor de módulos.
        /// </summary>
        [NonAction]
        [HttpGet("modulos-config")]
        public async Task<IActionResult> GetModulosConfig()
        {
            // Returns the catalogue for the module manager exactly as ModulosGestorAsync builds
            // it. Only the class-level policy applies.
            return Ok(await _configuracion.ModulosGestorAsync());
        }

        /// <summary>
        /// Guarda la configuración de un módulo del gestor.
        /// </summary>
        [NonAction]
        [HttpPost("modulos-config")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> UpdateModuloConfig([FromBody] ModuloConfigRequest req)
        {
            if (req == null || string.IsNullOrWhiteSpace(req.Clave))
                return BadRequest(new { ok = false, msg = "Datos incompletos" });

            // A false result means the key is not registered. That case is answered with 200 and
            // ok false, not 404, so the panel reads it as a normal message.
            bool ok = await _configuracion.GuardarModuloAsync(req, UsuarioActual);
            if (!ok)
                return Ok(new { ok = false, msg = "Este módulo no está registrado en la base de datos" });
            return Ok(new { ok = true });
        }

        // ── Auditoría ──
        [HttpGet("auditoria")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> GetAuditoria()
        {
            // Returns the latest recorded configuration changes. Exceptions are not caught here.
            var movimientos = await _configuracion.UltimosMovimientosAsync();
            return Ok(movimientos);
        }

        /// <summary>
        /// Número de WhatsApp de la empresa activa junto con el número global de la configuración.
        /// </summary>
        [HttpGet("whatsapp-numero-empresa")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> GetWhatsAppNumeroEmpresa([FromServices] IConfiguration config)
        {
            // The company's own number comes from the service. numeroGlobal is the trimmed
            // configuration value, or an empty string when the key is missing.
            string empresaActual = _configuracion.EmpresaActual;
            string numero = await _configuracion.NumeroWhatsAppAsync();
            string numeroGlobal = (config["API_Bienest:URL"] ?? "").Trim();
            return Ok(new { empresa = empresaActual, numero, numeroGlobal });
        }

        /// <summary>
        /// Guarda el número de WhatsApp de la empresa.
        /// </summary>
        [HttpPost("whatsapp-numero-empresa")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarWhatsAppNumeroEmpresa([FromBody] WaNumeroEmpresaRequest req)
        {
            // A null body passes a null number to the service. Its result decides the status: Ok
            // gives 200 with the stored number, ErrorInterno gives 500, and anything else gives
            // 400.
            var r = await _configuracion.GuardarNumeroWhatsAppAsync(req?.Numero, UsuarioActual);
            if (r.Ok)
                return Ok(new { ok = true, numero = r.Numero });
            if (r.ErrorInterno)
                return StatusCode(500, new { ok = false, error = r.Error });
            return BadRequest(new { ok = false, error = r.Error });
        }

        // ── Módulos SDK ──
        [HttpGet("modulos-sdk-activos")]
        public async Task<IActionResult> GetModulosSdkActivos()
        {
            try
            {
                // Returns the active SDK modules. A failure is logged and answered with 500 with
                // only an error field.
                return Ok(await _britevex.ModulosSdkActivosAsync());
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.GetModulosSdkActivos", "Error al leer los módulos SDK activos");
                return StatusCode(500, new { error = "Error interno de configuración" });
            }
        }

        [HttpGet("almacenes-activos")]
        public async Task<IActionResult> GetAlmacenesActivos()
        {
            try
            {
                // Returns the active warehouses. It fails the same way as GetTodosModulosBritevex,
                // using the message/details shape.
                return Ok(await _britevex.AlmacenesAsync());
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.GetAlmacenesActivos", "Error al leer los almacenes activos");
                return StatusCode(500, new { message = "Error al obtener los almacenes", details = "Error interno de configuración" });
            }
        }

        /// <summary>
        /// The logger is looked up from the request's services each time the property is read, and
        /// it is null when there is no HttpContext. Only GuardarModulosSdk uses it.
        /// </summary>
        private ILogger? LogCfg =>
            HttpContext?.RequestServices.GetService(typeof(ILogger<ConfiguracionController>)) as ILogger;

        [HttpPost("guardar-modulos-sdk")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarModulosSdk([FromBody] GuardarSdkRequest req)
        {
            // ValidarListaSdk checks the list, null body included, and returns the parsed ids
            // through ids. A non-null message means 400 before any database work.
            string? errLista = ReglasBritevexConfiguracion.ValidarListaSdk(req?.moduleIds, out var ids);
            if (errLista != null)
                return BadRequest(new { ok = false, msg = errLista });
            try
            {
                // The user name falls back to "sistema" and the remote IP to an empty string, so
                // the service always receives non-null strings.
                var error = await _britevex.GuardarModulosSdkAsync(ids,
                    User.Identity?.Name ?? "sistema",
                    HttpContext.Connection.RemoteIpAddress?.ToString() ?? "");
                if (error != null) return BadRequest(new { ok = false, msg = error });
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                LogCfg?.LogError(ex, "ConfiguracionController.GuardarModulosSdk");
                return StatusCode(500, new { ok = false, error = "Error interno de configuración" });
            }
        }

        // ── Parámetros eng_ParametrosMsj (msj_ParametrosActualizar) ──
        [HttpPost("britevex/eng-parameters/update")]
        [Authorize(Roles = RolesRespaldo)]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> UpdateEngParameter([FromBody] EngParamRequest req)
        {
            // Without a connection string the answer is a bare 400 with no body.
            if (string.IsNullOrWhiteSpace(_connectionString))
                return BadRequest();
            try
            {
                // A result with Ok false carries a validation message and becomes 400. Only
                // exceptions are logged and answered with 500.
                var r = await _britevex.ActualizarParametroAsync(req, User?.Identity?.Name ?? "sistema");
                if (!r.Ok)
                    return BadRequest(new { ok = false, error = r.Error });
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.UpdateEngParameter", "Error al actualizar el parámetro");
                return StatusCode(500, new { ok = false, error = "Error interno de configuración" });
            }
        }

        // ── Credenciales API ───────────────────────────────────

        [HttpGet("credenciales")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult GetCredenciales([FromServices] IConfiguration config)
        {
            // Returns whatever LeerEstado builds from configuration. There is no error handling,
            // so exceptions propagate.
            return Ok(ServicioCredencialesOperativo.LeerEstado(config));
        }

        [HttpPost("credenciales")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarCredenciales([FromBody] CredencialesRequest req)
        {
            var error = ServicioCredencialesOperativo.ValidarRequest(req);
            if (error is not null)
            {
                // The validation error picks the response shape: FormatoOkMessage puts the text
                // under msg, and otherwise it goes under error. Both are 400.
                return error.FormatoOkMessage
                    ? BadRequest(new { ok = false, msg = error.Mensaje })
                    : BadRequest(new { ok = false, error = error.Mensaje });
            }

            try
            {
                // req has passed ValidarRequest with no error, which is why the non-null assertion
                // is used on it.
                await ServicioCredencialesOperativo.GuardarGmailAsync(req!);

                // The audit entry is written only after the save returns. An exception from either
                // call lands in the catch and becomes 500.
                await _configuracion.BitacoraOpcionalAsync(
                    UsuarioOSistema, "CONFIG_CREDENCIALES", "Credenciales de correo actualizadas");

                return Ok(new { ok = true, msg = "Credenciales guardadas correctamente" });
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Credenciales", "Error al guardar las credenciales");
                return StatusCode(500, new { ok = false, error = "Error interno al guardar las credenciales" });
            }
        }

        [HttpPost("rotar-ingest-token")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> RotarIngestToken()
        {
            try
            {
                // A new token is generated, stored and logged, and then returned in this one
                // response. GetCredenciales does not include it.
                string nuevo = await CredencialesIntegracion.RotarIngestTokenAsync();

                await _configuracion.BitacoraOpcionalAsync(
                    UsuarioOSistema, "CONFIG_INGEST_TOKEN", "Token de ingesta rotado");

                return Ok(new { ok = true, msg = "Token de ingesta rotado correctamente", token = nuevo });
            }
            catch (Exception ex)
            {
                Log(ex, "ConfiguracionController.Credenciales", "Error al rotar el token de ingesta");
                return StatusCode(500, new { ok = false, error = "Error interno al rotar el token de ingesta" });
            }
        }

        /// <summary>
        /// Cadena de conexión SQL de la empresa activa.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        /// <summary>
        /// All dependencies come from the container. The controller only stores them and does no
        /// work at construction.
        /// </summary>
        public ConfiguracionController(
            Microsoft.AspNetCore.Hosting.IWebHostEnvironment env,
            ICompanyContext companyContext,
            ConfiguracionServicio configuracion,
            ConfiguracionBritevexServicio britevex,
            RespaldosServicio respaldos,
            AyudaServicio ayuda)
        {
            _env                     = env;
            _companyContext          = companyContext;
            _configuracion           = configuracion;
            _britevex                = britevex;
            _respaldos               = respaldos;
            _ayuda                   = ayuda;
        }

        /// <summary>
        /// Two user fallbacks are used on purpose. UsuarioActual gives "" and is passed to the
        /// module and WhatsApp saves. UsuarioOSistema gives "sistema" and is used for audit
        /// entries.
        /// </summary>
        private string UsuarioActual => User?.Identity?.Name ?? "";
        // Usuario actual o "sistema" si no hay sesión.
        private string UsuarioOSistema => User?.Identity?.Name ?? "sistema";

        // ── Logo configurable de la empresa (LOGO_URL en cfg_config) ──
        /// <summary>
        /// Sube el logo de la empresa: el del panel de administración o el del cliente.
        /// </summary>
        [HttpPost("subir-logo")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> SubirLogo(IFormFile archivo, [FromForm] string? alcance = null)
        {
            // A missing upload and a zero-byte upload are rejected alike, before any stream is
            // opened.
            if (archivo == null || archivo.Length == 0)
                return BadRequest(new { ok = false, msg = "No se recibió ninguna imagen" });

            // 4 × 1024 × 1024 = 4,194,304 bytes. Larger files are refused before being read into
            // memory.
            const int maxBytes = 4 * 1024 * 1024; // 4 MB
            if (archivo.Length > maxBytes)
                return BadRequest(new { ok = false, msg = "La imagen excede el tamaño máximo permitido (4 MB)" });

            // Validar firma binaria (magic number), no el mime declarado por el cliente:
            // un HTML/SVG con <script> en un .png pasaría la lista blanca de mime solo.
            byte[] header = new byte[8];
            // Up to 8 header bytes are read in a single ReadAsync call. If fewer than 4 arrive,
            // the buffer is replaced by a fresh zeroed one before the signature check.
            using (var head = archivo.OpenReadStream())
            {
                int leidos = await head.ReadAsync(header, 0, header.Length);
                if (leidos < 4) header = new byte[8];
            }
            // The format decision rests only on these header bytes, whatever type or extension the
            // client declared.
            if (!SeguridadBasica.FirmaSoportada(header))
                return BadRequest(new { ok = false, msg = "Formato de imagen no admitido" });

            try
            {
                byte[] bytes;
                // The whole image is copied into memory from a new stream starting at byte 0. The
                // earlier size check keeps this under 4 MB.
                using (var ms = new MemoryStream())
                {
                    await archivo.CopyToAsync(ms);
                    bytes = ms.ToArray();
                }

                // alcance=panel → logo del panel de administración.
                var logos = HttpContext.RequestServices.GetService(typeof(ILogoAssetService)) as ILogoAssetService;

                // Only "panel", in any letter case, selects the admin panel logo. Null or any
                // other value falls through to the client logo.
                if (string.Equals(alcance, "panel", StringComparison.OrdinalIgnoreCase))
                {
                    // The panel logo is stored for the active company, so with no active company
                    // it is refused with 400.
                    string empresa = _companyContext.EmpresaActual;
                    if (string.IsNullOrWhiteSpace(empresa))
                        return BadRequest(new { ok = false, msg = "Empresa activa no disponible" });

                    await _configuracion.GuardarLogoPanelAsync(empresa, bytes);
                    // logos is null when ILogoAssetService is not registered, and then the
                    // invalidation step is skipped.
                    logos?.Invalidar();

                    await _configuracion.BitacoraAsync(UsuarioOSistema,
                        "CONFIG_LOGO_PANEL", $"Logo del panel actualizado ({bytes.Length} bytes, mapa {empresa})");

                    // The returned url is the versioned panel logo path from LogoAssetService, not
                    // a path built from the upload.
                    return Ok(new { ok = true, msg = "Logo del panel actualizado", url = logos?.EmpresaLogoUrl() });
                }

                // Resto de alcances: logo del cliente (LOGO_URL de cfg_config).
                string web = _env.WebRootPath ?? Path.Combine(_env.ContentRootPath, "wwwroot");
                // web is the web root, or ContentRootPath plus wwwroot when no web root is set.
                // The service returns the url that the response and the audit entry report.
                string url = await _configuracion.GuardarLogoClienteAsync(bytes, web, _env.ContentRootPath);

                logos?.Invalidar();

                await _configuracion.BitacoraAsync(UsuarioOSistema,
                    "CONFIG_LOGO", $"Logo actualizado a {url} ({bytes.Length} bytes)");

                return Ok(new { ok = true, msg = "Logo actualizado correctamente", url });
            }
            catch (Exception ex)
            {
                // Both the save and the audit writes are inside this try, so a failure in any of
                // them gives 500. The system log records the active company and the exception
                // message.
                BitacoraSistemaServicio.Registrar(false, $"Error al subir logo de empresa (empresa={_companyContext.EmpresaActual}): {ex.Message}");
                return StatusCode(500, new { ok = false, msg = "Error al guardar el logo en el servidor" });
            }
        }

        // ── Mercado Pago ──
        // Los secretos NUNCA salen del servidor en claro: solo se informa el modo y los últimos caracteres.
        private static string? UrlAvisosSugerida(IConfiguration config)
        {
            // Only the first non-blank child of DominiosPublicos is used. Without one there is no
            // suggestion, and null is returned.
            string fuente = config.GetSection("DominiosPublicos").GetChildren()
                .Select(c => c.Value)
                .FirstOrDefault(v => !string.IsNullOrWhiteSpace(v)) ?? "";
            if (string.IsNullOrWhiteSpace(fuente)) return null;   // sin dominio conocido todavía

            fuente = fuente.Trim().Replace("https://", "").Replace("http://", "").TrimEnd('/');
            return $"https://{fuente}/api/mercadopago/notificaciones-orden";
        }

        [HttpGet("mercadopago")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult GetMercadoPago([FromServices] IConfiguration config)
        {
            // Missing keys read as empty strings, so the checks below never see null.
            string token = (config["MercadoPago:AccessToken"] ?? "").Trim();
            string secreto = (config["MercadoPago:WebhookSecret"] ?? "").Trim();

            // Only the mode, the last four characters of the token and whether a secret exists are
            // returned. A token of four characters or fewer gives an empty tokenFinal; a
            // 10-character token gives characters 6 to 9.
            return Ok(new
            {
                success = true,
                modo = ServicioCredencialesOperativo.ModoMercadoPago(token),
                tokenFinal = token.Length > 4 ? token.Substring(token.Length - 4) : "",
                tieneSecreto = secreto.Length > 0,
                notificationUrl = config["MercadoPago:NotificationUrl"] ?? "",
                backUrl = config["MercadoPago:BackUrl"] ?? "",
                urlSugerida = UrlAvisosSugerida(config)
            });
        }

        /// <summary>
        /// Pregunta a Mercado Pago (GET /users/me) si el access token funciona: prueba 100% segura,
        /// no cobra ni toca nada; devuelve los datos de la cuenta.
        /// </summary>
        [HttpGet("mercadopago/probar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> ProbarMercadoPago(
            [FromServices] IConfiguration config,
            [FromServices] IHttpClientFactory http,
            [FromServices] ILogger<ConfiguracionController> log)
        {
            // With no token the endpoint answers 200 with success false and makes no outbound
            // call.
            string token = (config["MercadoPago:AccessToken"] ?? "").Trim();
            if (token.Length == 0)
                return Ok(new { success = false, mensaje = "Primero guarda el access token de Mercado Pago" });

            // The warnings are built from configuration before the call and are included in every
            // later response, whether the call succeeds, is refused or throws.
            var avisos = new List<string>();
            if ((config["MercadoPago:WebhookSecret"] ?? "").Trim().Length == 0)
                avisos.Add("No hay secreto de webhooks guardado: cualquiera puede mandar avisos de pago falsos a notificaciones-orden");
            if ((config["MercadoPago:NotificationUrl"] ?? "").Length == 0)
                avisos.Add("No hay URL de notificaciones guardada: Mercado Pago no podrá avisar de los pagos");
            if (ServicioCredencialesOperativo.ModoMercadoPago(token) == "prueba")
                avisos.Add("El access token es de prueba: los cobros no serán reales");

            try
            {
                // A client from the factory gets a 15-second timeout and a Bearer header for this
                // one request. A timeout ends in the catch.
                var client = http.CreateClient();
                client.Timeout = TimeSpan.FromSeconds(15);
                using var req = new HttpRequestMessage(HttpMethod.Get, "https://api.mercadopago.com/users/me");
                req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token);

                using var resp = await client.SendAsync(req);

                // Only the status code is logged, never the token. A 429 gets its own retry
                // message, and any other rejection shows the HTTP code.
                if (!resp.IsSuccessStatusCode)
                {
                    log.LogWarning("[MP][testconexion] Mercado Pago rechazó la credencial: HTTP {Status}", (int)resp.StatusCode);
                    return Ok(new
                    {
                        success = false,
                        mensaje = (int)resp.StatusCode == 429
                            ? "Mercado Pago no pudo responder ahora por límite de uso. Espera un momento y prueba de nuevo; la credencial anterior sigue conservada."
                            : $"Mercado Pago no aceptó la credencial (HTTP {(int)resp.StatusCode}). Revisa que sea el access token correcto y que esté vigente.",
                        avisos
                    });
                }

                // A body that is not valid JSON makes Parse throw, and the catch then reports the
                // call as failed.
                string cuerpo = await resp.Content.ReadAsStringAsync();
                using var doc = JsonDocument.Parse(cuerpo);
                var raiz = doc.RootElement;
                // Returns the property as text when it is a JSON string or number, and "" when it
                // is missing or of any other kind. For example, a numeric id 12345 becomes
                // "12345".
                string TomarTexto(string k)
                {
                    if (raiz.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String)
                        return v.GetString() ?? "";
                    if (raiz.TryGetProperty(k, out var n) && n.ValueKind == JsonValueKind.Number)
                        return n.ToString();
                    return "";
                }

                return Ok(new
                {
                    success = true,
                    modo = ServicioCredencialesOperativo.ModoMercadoPago(token),
                    cuenta = new
                    {
                        id = TomarTexto("id"),
                        nickname = TomarTexto("nickname"),
                        sitio = TomarTexto("site_id"),
                        pais = TomarTexto("country_id")
                    },
                    avisos
                });
            }
            catch (Exception ex)
            {
                // The exception is logged, and the caller still gets 200 with success false and
                // the warnings.
                log.LogError(ex, "[MP][testconexion] Error consultando /users/me");
                return Ok(new { success = false, mensaje = "No se pudo contactar a Mercado Pago para hacer la prueba. Intenta de nuevo.", avisos });
            }
        }
    }
}
