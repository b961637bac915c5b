/*
 * Runs the BriteVex quoting integration over HTTP. A desktop quoting tool pushes quotes and its
 * session cookie using a shared header token. CRM users can read the cookie's state, check a
 * serial's license live, start renewal refreshes, and list quotes or download them as PDF. Ingest
 * endpoints are anonymous to the framework and check the token themselves through IngestTokenOk,
 * while portal endpoints rely on policies and roles. All requests share static in-process state: a
 * semaphore and a timestamp for the refresh cooldown, and a per-user counter dictionary for the
 * license-lookup quota. Both reset when the process restarts and are not shared between server
 * instances.
 */
using System.Collections.Concurrent;
using System.Security.Claims;
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Soporte.Datos;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    // Endpoints del Cotizador BriteVex: ingesta de cotizaciones y de la cookie
    // de sesión del Cotizador (autenticadas con el token de integración
    // X-Enlace-Integracion), estado de la cookie, consulta en vivo del estado
    // de licencia por serie, refresco de estados de renovación, listado y PDF.
    [Route("api/cotizador-britevex")]
    [Filters.ModuloActivo("MOD_CRM")]
    [ApiController]
    public class CotizadorBritevexController : ControllerBase
    {
        /// <summary>
        /// Injected dependencies; each action that touches the database opens its own connection
        /// from _db and disposes it with a using declaration when the action ends.
        /// </summary>
        private readonly ICrmDbContext _db;
        private readonly IConfiguration _config;
        private readonly IBritevexMarketplaceLicenciaService _licencias;
        private readonly IRenovacionesService _renovaciones;
        private readonly ICotizadorCookieStore _cookieStore;
        private readonly IHtmlToPdf _pdf;
        private readonly ILogger<CotizadorBritevexController> _log;
        // Registro de la cookie del Cotizador — tamaño máximo permitido.
        private const int MaxCookieChars = 8192;
        // Tamaño máximo de la captura cruda de Marketplace (RawLicense/RawQuote).
        private const int MaxRawJsonChars = 32768;
        /// <summary>
        /// Per-user cap inside the one-minute window kept by ConsumirCupoConsulta: the tenth lookup
        /// in a window still passes, the eleventh gets 429.
        /// </summary>
        private const int MaxConsultasPorMinuto = 10;

        // Estado del refresco — evita dos ciclos en paralelo y aplica una
        // ventana de enfriamiento desde el último run (solo en memoria del proceso).
        private static readonly SemaphoreSlim _refrescoLock = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Read and written only while _refrescoLock is held, so it needs no other synchronisation;
        /// starting at MinValue lets the first refresh after startup pass the cooldown check.
        /// </summary>
        private static DateTime _ultimoRefrescoUtc = DateTime.MinValue;
        private static readonly TimeSpan EnfriamientoRefresco = TimeSpan.FromMinutes(30);
        /// <summary>
        /// Maps a user name to the start of that user's current window and the number of lookups
        /// made in it; ordinal comparison gives names that differ only in case separate quotas.
        /// </summary>
        private static readonly ConcurrentDictionary<string, (DateTime inicioUtc, int count)> _consultasPorUsuario =
            new ConcurrentDictionary<string, (DateTime inicioUtc, int count)>(StringComparer.Ordinal);

        public CotizadorBritevexController(
            ICrmDbContext db, IConfiguration config,
            IBritevexMarketplaceLicenciaService licencias, IRenovacionesService renovaciones,
            ICotizadorCookieStore cookieStore, IHtmlToPdf pdf,
            ILogger<CotizadorBritevexController> log)
        {
            _db = db; _config = config; _licencias = licencias;
            _renovaciones = renovaciones; _cookieStore = cookieStore;
            _pdf = pdf; _log = log;
        }

        /// <summary>
        /// Body shared by the tool's push and the admin paste; Origen is only used on the tool's
        /// push, where it defaults to "desconocido" and is cut to 128 characters.
        /// </summary>
        public class CookieDto
        {
            public string Cookie { get; set; }
            public string Origen { get; set; }
        }

        /// <summary>
        /// Used only in log lines, which show "?" when the connection reports no remote address.
        /// </summary>
        private string IpCliente() =>
            HttpContext.Connection.RemoteIpAddress?.ToString() ?? "?";

        /// <summary>
        /// Example: " ab-12 34 " becomes "AB1234"; null becomes empty, which EstadoLicencia rejects
        /// as an invalid serial.
        /// </summary>
        private static string NormalizarSerie(string s) =>
            (s ?? "").Trim().Replace("-", "").Replace(" ", "").ToUpperInvariant();

        /// <summary>
        /// Strips CR and LF so a caller-supplied serial cannot begin a new line in plain-text log
        /// output.
        /// </summary>
        internal static string Sanitizar(string s) =>
            (s ?? "").Replace("\r", "").Replace("\n", "");

        private bool IngestTokenOk(string endpoint)
        {
            // An empty or missing configured token makes every ingest call fail, because the
            // length checks run before the comparison; the configured value is trimmed but the
            // header is compared exactly as sent, so extra spaces in the header cause a mismatch.
            var esperado = (_config["Integraciones:Enlace:Token"] ?? "").Trim();
            var recibido = Request.Headers["X-Enlace-Integracion"].ToString();
            var ok = esperado.Length > 0 && recibido.Length > 0 && TokenIgual(esperado, recibido);
            // Every attempt is logged with the caller's IP, whether accepted or rejected.
            if (ok)
                _log.LogInformation("CotizadorBritevex {Endpoint}: ingesta autorizada | Ip {Ip}",
                    endpoint, IpCliente());
            else
                _log.LogWarning("CotizadorBritevex {Endpoint}: token inválido | Ip {Ip}",
                    endpoint, IpCliente());
            return ok;
        }

        // El Cotizador BriteVex registra su cookie de sesión en memoria del proceso.
        [HttpPost("cookie")]
        // Anonymous: el emisor es el Cotizador BriteVex (desktop, sin sesión
        // del navegador) y la identidad se valida con el token de integración.
        [AllowAnonymous]
        [RequestSizeLimit(64 * 1024)]
        public IActionResult SincronizarCookie([FromBody] CookieDto dto)
        {
            if (!IngestTokenOk("SincronizarCookie"))
                return Unauthorized(new { ok = false, error = "unauthorized" });

            if (dto is null || string.IsNullOrWhiteSpace(dto.Cookie))
                return BadRequest(new { ok = false, error = "cookie vacía" });

            // Length is checked before trimming, so surrounding whitespace counts toward the
            // 8192-character limit.
            if (dto.Cookie.Length > MaxCookieChars)
                return BadRequest(new { ok = false, error = "cookie demasiado grande" });

            var origen = (dto.Origen ?? "desconocido").Trim();
            if (origen.Length > 128)
                origen = origen.Substring(0, 128);

            // The response echoes the store's timestamp, read right after the cookie is set.
            _cookieStore.SetCookie(dto.Cookie.Trim(), origen);
            return Ok(new { ok = true, actualizadaUtc = _cookieStore.UltimaActualizacionUtc });
        }

        // Estado de la cookie del Cotizador en memoria.
        [HttpGet("cookie-estado")]
        // Anonymous: mismo criterio que SincronizarCookie — la identidad se valida
        // con el token de integración.
        [AllowAnonymous]
        public IActionResult CookieEstado()
        {
            if (!IngestTokenOk("CookieEstado"))
                return Unauthorized(new { ok = false, error = "unauthorized" });

            return Ok(new
            {
                ok = true,
                tieneCookie = _cookieStore.TieneCookieEnMemoria,
                ultimaActualizacionUtc = _cookieStore.UltimaActualizacionUtc,
                origen = _cookieStore.Origen,
            });
        }

        // Mismo estado que CookieEstado, protegido por la policy del módulo CRM
        // en vez del token de integración.
        [HttpGet("cookie-estado-portal")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public IActionResult CookieEstadoPortal()
        {
            return Ok(new
            {
                ok = true,
                tieneCookie = _cookieStore.TieneCookieEnMemoria,
                ultimaActualizacionUtc = _cookieStore.UltimaActualizacionUtc,
                origen = _cookieStore.Origen,
            });
        }

        // Registro manual de la cookie del Cotizador por un administrador,
        // protegido por antiforgery y rol.
        [HttpPost("cookie-manual")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [RequestSizeLimit(64 * 1024)]
        public IActionResult CookieManual([FromBody] CookieDto dto)
        {
            if (dto is null || string.IsNullOrWhiteSpace(dto.Cookie))
                return BadRequest(new { ok = false, error = "cookie vacía" });

            if (dto.Cookie.Length > MaxCookieChars)
                return BadRequest(new { ok = false, error = "cookie demasiado grande" });

            // Only the user and IP are logged here, not the cookie value.
            _log.LogInformation(
                "CotizadorBritevex cookie-manual REGISTRADO por usuario ADMIN | user={User} | ip={Ip}",
                User.CrmUsuario(), IpCliente());

            // The origin is fixed, so the cookie-state endpoints can tell a manual paste apart
            // from a tool push.
            _cookieStore.SetCookie(dto.Cookie.Trim(), "paste-manual");
            return Ok(new { ok = true, actualizadaUtc = _cookieStore.UltimaActualizacionUtc });
        }

        // Landing de licencias por renovar de la sucursal del usuario.
        [HttpGet("por-renovar")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public async Task<IActionResult> PorRenovar()
        {
            // Rows are scoped by the caller's branch claim, which is handed to the renewals
            // service to filter on.
            var rows = await _renovaciones.GetPorRenovarAsync(User.FiltroDuenoCrm());
            return Ok(rows);
        }

        // Refresca los estados de renovación y devuelve cuántas se actualizaron.
        // Un solo refresco a la vez y ventana de enfriamiento entre refrescos.
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.LicenciasRead")]
        [HttpPost("refrescar-estados")]
        public async Task<IActionResult> RefrescarEstados()
        {
            // Role check on top of the policy: only these five roles may start a refresh, and
            // anyone else gets 403 before the lock is touched.
            if (!User.IsInRole("Administrador") && !User.IsInRole("Comercial")
                && !User.IsInRole("Ejecutivo") && !User.IsInRole("Encargado")
                && !User.IsInRole("SuperAdmin"))
                return StatusCode(403, new { ok = false, error = "No tienes permiso para triggear el refresco SAT." });

            // A zero timeout makes WaitAsync return false at once when another refresh holds the
            // lock, so a second caller gets 429 instead of queueing behind it.
            if (!await _refrescoLock.WaitAsync(0))
                return StatusCode(429, new { ok = false, error = "Ya hay un refresco SAT en ejecución." });
            // The try begins only after the lock was acquired, so the finally releases only a
            // semaphore this request holds.
            try
            {
                var desdeUltimo = DateTime.UtcNow - _ultimoRefrescoUtc;
                if (desdeUltimo < EnfriamientoRefresco)
                {
                    var resta = EnfriamientoRefresco - desdeUltimo;
                    // Example: a run 12.3 minutes ago leaves 17.7 minutes, which is rounded up to
                    // 18, so the message never under-reports the wait.
                    var restaMin = (int)Math.Ceiling(resta.TotalMinutes);
                    return StatusCode(429, new
                    {
                        ok = false,
                        error = $"Refresco reciente. El botón se reactiva en ~{restaMin} min.",
                        minutosRestantes = restaMin,
                    });
                }

                // The timestamp is set before the run, so the cooldown starts even if
                // RefrescarEstadosAsync throws or is cancelled.
                _ultimoRefrescoUtc = DateTime.UtcNow;
                _log.LogInformation("PorRenovar RefrescarEstados: triggerado por {User} ip {Ip}",
                    User.CrmUsuario(), IpCliente());
                // RequestAborted cancels the refresh if the client disconnects; the lock stays
                // held for the whole run.
                var actualizadas = await _renovaciones.RefrescarEstadosAsync(HttpContext.RequestAborted);
                return Ok(new { ok = true, actualizadas });
            }
            finally
            {
                _refrescoLock.Release();
            }
        }

        // Cupo de consultas por usuario en una ventana de un minuto.
        private static bool ConsumirCupoConsulta(string usuario)
        {
            var ahora = DateTime.UtcNow;
            // A new user starts a window with count 1, and a window at least a minute old restarts
            // at 1; otherwise the count grows inside the window. Example: calls at 0s, 20s and 59s
            // count 1, 2, 3, and a call at 61s resets to 1.
            var actual = _consultasPorUsuario.AddOrUpdate(usuario,
                _ => (ahora, 1),
                (_, prev) => ahora - prev.inicioUtc >= TimeSpan.FromMinutes(1)
                    ? (ahora, 1)
                    : (prev.inicioUtc, prev.count + 1));

            // Pruning runs only when more than 1000 users are tracked and drops entries whose
            // window has expired; ConcurrentDictionary allows removal while it is being
            // enumerated.
            if (_consultasPorUsuario.Count > 1000)
            {
                foreach (var par in _consultasPorUsuario)
                {
                    if (ahora - par.Value.inicioUtc >= TimeSpan.FromMinutes(1))
                        _consultasPorUsuario.TryRemove(par.Key, out _);
                }
            }

            // Rejected calls still raise the count, but the window start does not move, so
            // refusals end exactly one minute after the window opened.
            return actual.count <= MaxConsultasPorMinuto;
        }

        // Consulta en vivo del estado y vigencia de la licencia de una serie.
        // Si el usuario tiene sucursal, la serie debe pertenecer a ella.
        [HttpGet("estado-licencia")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public async Task<IActionResult> EstadoLicencia(
            [FromQuery] string serie, [FromQuery] int? productId = null)
        {
            var user = User.CrmUsuario();
            var serieNorm = NormalizarSerie(serie);
            // The limit applies to the normalized form, so dashes and spaces do not count toward
            // the 30 characters.
            if (serieNorm.Length == 0 || serieNorm.Length > 30)
                return BadRequest(new { ok = false, error = "serie inválida" });

            // The quota is charged after validation, so malformed serials do not use it up, but
            // before the branch check, so serials later refused with 403 do.
            if (!ConsumirCupoConsulta(user))
                return StatusCode(429, new { ok = false, error = "Cuota de consultas excedida. Reintenta en unos minutos." });

            _log.LogInformation("CotizadorBritevex estado-licencia: usuario {User} consulta serie {Serie} | ip {Ip}",
                user, Sanitizar(serieNorm), IpCliente());

            var sucursal = User.FiltroDuenoCrm();
            // Users without a branch claim skip the ownership check and may query any serial.
            if (sucursal != null)
            {
                bool permitido;
                try
                {
                    using var conn = _db.OpenConnection();
                    permitido = await CotizadorBritevexDatos.SerieEsDeAsync(conn, serieNorm, sucursal);
                }
                catch (Exception ex)
                {
                    _log.LogError(ex, "CotizadorBritevex estado-licencia: falló la verificación de acceso a la serie {Serie}",
                        Sanitizar(serieNorm));
                    // If the ownership lookup fails, access is denied rather than the query going
                    // ahead.
                    permitido = false;
                }
                if (!permitido)
                    return StatusCode(403, new { ok = false, error = "La serie no pertenece a tu sucursal." });
            }

            // The branch check used the normalized serial, while the service receives the caller's
            // text only trimmed; serie cannot be null here because an empty normalized value was
            // already rejected.
            var r = await _licencias.ConsultarAsync(serie.Trim(), productId, HttpContext.RequestAborted);
            // Order matters: an expired session maps to 502 even if Error is also set,
            // "sin_conexion" in any case maps to 503, any other error to 404, and only an
            // error-free result to 200; the result object is the body in every case.
            if (r.SesionExpirada)
                return StatusCode(502, r);
            if (string.Equals(r.Error, "sin_conexion", StringComparison.OrdinalIgnoreCase))
                return StatusCode(503, r);
            if (r.Error != null)
                return NotFound(r);
            return Ok(r);
        }

        // (1) Ingesta: el Cotizador BriteVex captura la cotización de un cliente.
        [HttpPost("recibir")]
        // Anonymous: el emisor es el Cotizador BriteVex (desktop, sin sesión del
        // navegador) y la identidad se valida con el token de integración.
        [AllowAnonymous]
        [RequestSizeLimit(64 * 1024)]
        public async Task<IActionResult> Recibir([FromBody] CotizacionBritevexDto dto)
        {
            if (!IngestTokenOk("recibir"))
                return Unauthorized(new { ok = false, error = "unauthorized" });

            // At least one of the two prices must be present; PrecioBase is optional.
            if (dto is null || (dto.PrecioConIva is null && dto.PrecioSinIva is null))
                return BadRequest(new { ok = false, error = "precio requerido" });

            // Every price that is supplied must be strictly positive.
            if ((dto.PrecioConIva is not null && dto.PrecioConIva <= 0m)
                || (dto.PrecioSinIva is not null && dto.PrecioSinIva <= 0m)
                || (dto.PrecioBase is not null && dto.PrecioBase <= 0m))
                return BadRequest(new { ok = false, error = "los precios no pueden ser negativos ni cero" });

            // GetRawText measures each capture's JSON text on its own, and the limit applies to
            // each capture separately.
            if ((dto.RawLicense.HasValue && dto.RawLicense.Value.GetRawText().Length > MaxRawJsonChars)
                || (dto.RawQuote.HasValue && dto.RawQuote.Value.GetRawText().Length > MaxRawJsonChars))
                return BadRequest(new { ok = false, error = "captura cruda demasiado grande" });

            // Both captures are wrapped into one object with license and quote members; an absent
            // capture is written as null.
            var rawJson = JsonSerializer.Serialize(new { license = dto.RawLicense, quote = dto.RawQuote });

            using var conn = _db.OpenConnection();
            // Purchase-type ids unknown to NombreTipoCompra are stored with a null name.
            var id = await CotizadorBritevexDatos.InsertarAsync(conn, dto, NombreTipoCompra(dto.TipoCompraId), rawJson);
            // The inserted id is returned under both folio and id.
            return Ok(new { ok = true, folio = id, id });
        }

        // (2) CRM: listado de cotizaciones BriteVex.
        [HttpGet("listar")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public async Task<IActionResult> Listar([FromQuery] string serie)
        {
            using var conn = _db.OpenConnection();
            // The serial filter is passed on as received, not normalized, together with the
            // caller's branch.
            var rows = await CotizadorBritevexDatos.ListarAsync(conn, serie, User.FiltroDuenoCrm());
            return Ok(rows);
        }

        // (3) CRM: PDF de una cotización (HTML armado server-side → PDF).
        [HttpGet("{id:int}/pdf")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public async Task<IActionResult> Pdf(int id)
        {
            using var conn = _db.OpenConnection();
            // The branch is part of the lookup, so a quote outside the caller's branch comes back
            // as not found.
            var r = await CotizadorBritevexDatos.PorIdAsync(conn, id, User.FiltroDuenoCrm());
            if (r == null) return NotFound(new { ok = false, error = "no encontrado" });
            var html = BuildCotizacionHtml(r);
            var pdf = await _pdf.RenderAsync(html, new PdfOpciones { Formato = "Letter", Etiqueta = "Cotizador BriteVex" });
            // Degradación graciosa: si el motor no está disponible, se sirve el
            // HTML renderizable en el navegador en vez de fallar.
            if (pdf == null) return Content(html, "text/html");
            // The file name falls back to the numeric id when the quote has no serial.
            return File(pdf, "application/pdf", $"Cotizacion-{r.Serie ?? id.ToString()}.pdf");
        }

        // Catálogo de productos.
        [HttpGet("productos")]
        [Authorize(Policy = "Crm.LicenciasRead")]
        public async Task<IActionResult> Productos()
        {
            using var conn = _db.OpenConnection();
            return Ok(await CotizadorBritevexDatos.ProductosAsync(conn));
        }

        private string BuildCotizacionHtml(CotizacionBritevexRow r)
        {
            // The es-MX culture makes M format 1234.5 as "$1,234.50"; a null amount prints as
            // "$0.00".
            var mx = new System.Globalization.CultureInfo("es-MX");
            string M(decimal? v) => "$" + (v ?? 0).ToString("#,##0.00", mx);
            // The configured capture title becomes the page heading, and a fixed title is used
            // when it is empty.
            var captura = _config["Integraciones:Enlace:Captura"] ?? "";
            // Tax is derived, not stored: with PrecioConIva 1160 and PrecioSinIva 1000 it is 160;
            // a missing price counts as zero, so when only the gross price exists the whole amount
            // shows as tax.
            var iva = r.PrecioConIva.GetValueOrDefault() - r.PrecioSinIva.GetValueOrDefault();
            var moneda = r.Moneda ?? "MXN";
            // Stored purchase-type text wins, then the name for the id, then a dash.
            var tipo = r.TipoCompra ?? NombreTipoCompra(r.TipoCompraId) ?? "—";

            // Interpolated verbatim string: CSS braces and attribute quotes are doubled to stay
            // literal, and the text fields from the row pass through SecurityElement.Escape before
            // insertion.
            return $@"<!doctype html><html><head><meta charset=""utf-8""><style>
                @page {{ size: Letter; margin: 1.4cm; }}
                body {{ font-family: 'Segoe UI', Arial, sans-serif; color: #1b1f24; padding: 24px; }}
                .doc {{ max-width: 680px; margin: 0 auto; }}
                header {{ border-bottom: 3px solid #0f2d5e; padding-bottom: 10px; margin-bottom: 16px; }}
                h1 {{ color: #0f2d5e; font-size: 19px; margin: 0; }}
                .muted {{ color: #5a6573; font-size: 12px; }}
                table {{ width: 100%; border-collapse: collapse; margin-top: 8px; }}
                h2 {{ font-size: 11px; text-transform: uppercase; letter-spacing: .8px; color: #185FA5; background: #EEF3FA; padding: 7px 9px; margin: 16px 0 0 0; }}
                td {{ padding: 6px 9px; border-bottom: 1px solid #e3e8f0; font-size: 13px; }}
                .total td {{ background: #EEF3FA; font-weight: 700; color: #0f2d5e; border-top: 2px solid #185FA5; }}
                .precios td {{ background: #F7F9FC; font-weight: 700; color: #0f2d5e; }}
                footer {{ margin-top: 20px; padding-top: 8px; border-top: 1px solid #e3e8f0; }}
                footer strong {{ color: #0f2d5e; }}
                footer .muted {{ line-height: 1.8; }}
              </style></head><body><div class=""doc"">
                <header>
                  <h1>{System.Security.SecurityElement.Escape(captura.Length > 0 ? captura : "Cotización BriteVex")}</h1>
                  <div class=""muted"">Cotización BriteVex #{r.Id} · generada el {r.CapturadoUtc:yyyy-MM-dd} · sin IVA</div>
                </header>
                <table>
                  <tr><td colspan=""2"" style=""background:#EEF3FA"">Datos del cliente</td></tr>
                  <tr><td>Empresa</td><td>{System.Security.SecurityElement.Escape(r.RegistradoA)}</td></tr>
                  <tr><td>RFC</td><td>{System.Security.SecurityElement.Escape(r.RfcLicencia)}</td></tr>
                  <tr><td>Serie</td><td><strong>{System.Security.SecurityElement.Escape(r.Serie)}</strong></td></tr>
                  <tr><td>Tipo de compra</td><td>{System.Security.SecurityElement.Escape(tipo)}</td></tr>
                </table>
                <table>
                  <tr><td colspan=""2"" style=""background:#EEF3FA"">Productos y precios</td></tr>
                  <tr>
                    <td><span class=""muted"">Producto · versión · usuarios</span><br>{System.Security.SecurityElement.Escape(r.ProductoNombre)} · {System.Security.SecurityElement.Escape(r.VersionLic)} · {r.Usuarios}{(r.Multiempresa.GetValueOrDefault() ? " · Multiempresa" : "")}</td>
                    <td style=""text-align:right;width:160px"">{M(r.PrecioSinIva)}</td>
                  </tr>
                  <tr class=""precios""><td>Precio sin IVA</td><td>{M(r.PrecioSinIva)}</td></tr>
                  <tr class=""precios""><td>IVA 16%</td><td>{M(iva)}</td></tr>
                  <tr class=""total""><td>Total con IVA ({System.Security.SecurityElement.Escape(moneda)})</td><td>{M(r.PrecioConIva)}</td></tr>
                </table>
                <table>
                  <tr><td colspan=""2"" style=""background:#EEF3FA"">Vigencia de la licencia</td></tr>
                  <tr><td>Vigente hasta</td><td>{System.Security.SecurityElement.Escape(r.VigenciaLicencia)}</td></tr>
                </table>
                <footer>
                  <div class=""muted"">Precios vigentes con IVA al tipo de cambio del dólar por día.</div>
                </footer>
              </div></body></html>";
        }

        /// <summary>
        /// Ids missing from the switch, such as 2, yield null; 5 maps to a dash.
        /// </summary>
        private static string NombreTipoCompra(int? id) => id switch
        {
            1 => "Nuevo",
            3 => "Renovacion con actualizacion",
            4 => "Renovacion",
            5 => "—",
            6 => "Reimpresion de documentacion",
            7 => "Upgrade",
            8 => "Version anterior",
            _ => null
        };

        // Comparación en tiempo constante sobre los hashes de ambos tokens.
        private static bool TokenIgual(string esperado, string recibido)
        {
            // Hashing both values to 32-byte digests means FixedTimeEquals always compares two
            // arrays of equal length, whatever the lengths of the tokens.
            var a = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(esperado));
            var b = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(recibido));
            return System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(a, b);
        }
    }
}
