/*
 * Serves a mobile attendance API where the employee number comes only from the token's
 * "expediente" claim and is accepted only if the token's "empresa" company exists in
 * PersonalBases. Most actions first await PuertaAsync, which checks the employee's status and
 * profile functions; a null result lets the action go on. Link actions then check that tables
 * exist and that a per-window cap is not reached, mint a token, and return a URL built on the
 * request's own host. Week, request, leave and missed-punch actions hand off to an
 * AsistenciaController bound to this employee. Errors return { ok = false, mensaje } with a status
 * code, and caught exceptions are logged and answered with 500.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.RateLimiting;
using System.Security.Claims;

namespace SynoBex.Modulos.Asistencia.Controllers
{
    /// <summary>API movil de asistencia: el expediente sale del TOKEN (el body/dispositivo no se confian); la autoconsulta pasa por las funciones del perfil.</summary>
    [ApiController]
    [Route("api/movil/v1/asistencia")]
    [Authorize(AuthenticationSchemes = "MovilToken")]
    [IgnoreAntiforgeryToken]
    public class MovilAsistenciaController : ControllerBase
    {
        private readonly ILogger<MovilAsistenciaController> _log;
        public MovilAsistenciaController(ILogger<MovilAsistenciaController> log) => _log = log;

        /// <summary>
        /// A token without the "empresa" claim falls back to an empty string rather than null, so
        /// the lookups below never get a null company.
        /// </summary>
        private string EmpresaActiva => User.FindFirst("empresa")?.Value ?? "";
        // El expediente sale del TOKEN y la empresa se valida contra las bases.
        private PersonalBases Bases => HttpContext.RequestServices.GetRequiredService<PersonalBases>();
        /// <summary>
        /// Computed on every read: each access parses the claim and calls Bases.Existe again. It
        /// yields 0 when the claim is missing, not numeric, zero or negative, or when the company
        /// is unknown, and callers treat any value &lt;= 0 as "not an employee".
        /// </summary>
        private int Exp
        {
            get
            {
                if (!int.TryParse(User.FindFirst("expediente")?.Value, out var v) || v <= 0) return 0;
                return Bases.Existe(EmpresaActiva) ? v : 0;
            }
        }
        /// <summary>
        /// A null connection string becomes an InvalidOperationException. Inside the try blocks
        /// this turns into a 500; in PuertaAsync and the hand-off actions it is not caught here.
        /// </summary>
        private string Conexion() => Bases.ConnectionStringFor(EmpresaActiva, false) ?? throw new InvalidOperationException("Empresa sin conexion");
        private IActionResult NoEmpleado() => StatusCode(401, new { ok = false, mensaje = "Tu usuario no esta enlazado a un expediente" });
        private IActionResult Falla(int estado, string mensaje) => StatusCode(estado, new { ok = false, mensaje });
        /// <summary>
        /// Scheme and host come from the incoming request, so the link points at whatever host the
        /// client called. The token is appended as the "t" query value without encoding here.
        /// </summary>
        private string UrlEnlace(string ruta, string token) => $"{Request.Scheme}://{Request.Host.Value}/{ruta}?t={token}";

        [HttpGet("inicio")]
        public async Task<IActionResult> Inicio()
        {
            // Inicio does not go through PuertaAsync, so it needs a valid employee but no profile
            // function.
            if (Exp <= 0) return NoEmpleado();
            try
            {
                var d = await AsistenciaApp.InicioAsync(Conexion(), Exp, AsistenciaApp.Ahora(), _log);
                // SinTablas maps to 503; every other state except Activo maps to 401.
                if (d.Estado == EstadoAsistApp.SinTablas) return Falla(503, "El modulo no esta configurado aun");
                if (d.Estado != EstadoAsistApp.Activo) return Falla(401, "Tu usuario no esta enlazado a un expediente");
                return Ok(new { ok = true, nombre = d.Nombre, planta = d.Planta, turno = d.Turno, siguiente = d.Siguiente,
                    checadas = d.Checadas.Select(x => new { tipo = x.Tipo, hora = x.Hora, fecha = x.Fecha, revision = x.Revision }),
                    funciones = d.Funciones, rostro = d.Rostro });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[MovilAsist] Inicio fallo");
                return Falla(500, "No se pudo leer el estado. Intenta de nuevo");
            }
        }

        [HttpPost("enlace")]
        public async Task<IActionResult> Enlace([FromBody] MovilAsistTipoReq req)
        {
            // Issuing a check-in link needs FuncionChecar, the same function the face-capture link
            // uses.
            var p = await PuertaAsync(AsistenciaApp.FuncionChecar); if (p != null) return p;
            try
            {
                // A null body is tolerated here: its Tipo is passed on as null.
                var (estado, token) = await AsistenciaApp.EnlaceAsync(Conexion(), EmpresaActiva, Exp, req?.Tipo);
                return estado switch
                {
                    EstadoAsistApp.SinTablas => Falla(503, "El modulo no esta configurado aun"),
                    EstadoAsistApp.NoActivo => Falla(401, "Tu usuario no esta enlazado a un expediente"),
                    EstadoAsistApp.Tope => Falla(429, "Ya hay checadas de hoy; corrige o pide olvido"),
                    _ => Ok(new { ok = true, url = UrlEnlace("marcarq", token) })
                };
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[MovilAsist] Enlace fallo");
                return Falla(500, "No se pudo preparar el enlace. Intenta de nuevo");
            }
        }

        /// <summary>
        /// A new controller is built on each call. The company display name is the first cached
        /// catalog entry whose Db matches the company key ignoring case, or the key itself if none
        /// matches. Passing Exp ties every hand-off action to the token's employee.
        /// </summary>
        private AsistenciaController Asistencia()
        {
            var nomina = HttpContext.RequestServices.GetRequiredService<NominaConnection>();
            var nombre = HttpContext.RequestServices.GetRequiredService<INominaEmpresaCatalog>().Cached
                .FirstOrDefault(e => string.Equals(e.Db, EmpresaActiva, StringComparison.OrdinalIgnoreCase))?.Nombre ?? EmpresaActiva;
            return AsistenciaController.ParaEmpleado(ControllerContext, new PersonalFijo(EmpresaActiva, nombre, Conexion()), new NominaFija(EmpresaActiva, nomina.For(EmpresaActiva)), Exp);
        }

        /// <summary>Puerta de los endpoints ASIST: empleado valido + funciones del perfil; null = pasa.</summary>
        private async Task<IActionResult?> PuertaAsync(params string[] funciones)
        {
            if (Exp <= 0) return NoEmpleado();
            await using var cn8 = new SqlConnection(Conexion());
            await cn8.OpenAsync();
            // The status string must start with "1,"; a null result or any other prefix is refused
            // with 401. The same open connection is reused for the function lookup.
            if ((await AsistenciaApp.EstadoEmpleadoAsync(cn8, Exp, AsistenciaApp.ConsultaPuerta))?.StartsWith("1,") != true) return Falla(401, "Tu usuario no esta enlazado a un expediente");
            // With no functions given, only the employee check applies.
            if (funciones.Length > 0)
            {
                var on = await AsistenciaApp.FuncionesWebAsync(cn8);
                // The gate passes if any listed function is enabled, and a function missing from
                // the map counts as enabled. For example, Solicitudes passes when FuncionPermiso
                // is off but FuncionOlvido is on.
                if (!funciones.Any(f => on.GetValueOrDefault(f, true))) return Falla(401, "Funcion no habilitada para tu perfil");
            }
            return null;
        }

        [HttpGet("semana")]
        public async Task<IActionResult> Semana([FromQuery] DateTime? fecha)
        {
            // The gate and the hand-off sit outside any try block, so their exceptions are not
            // turned into the { ok = false } shape here.
            var p = await PuertaAsync(AsistenciaApp.FuncionConsulta); return p ?? await Asistencia().SemanaEmpleadoAsync(fecha);
        }

        [HttpGet("solicitudes")]
        public async Task<IActionResult> Solicitudes()
        {
            var p = await PuertaAsync(AsistenciaApp.FuncionPermiso, AsistenciaApp.FuncionOlvido); return p ?? await Asistencia().SolicitudesEmpleadoAsync();
        }

        /// <summary>
        /// Leave requests arrive as form fields plus an optional file. The body is capped at
        /// 6,000,000 bytes and throttled by the "UploadPolicy" limiter.
        /// </summary>
        [HttpPost("permiso")]
        [EnableRateLimiting("UploadPolicy")]
        [RequestSizeLimit(6_000_000)]
        public async Task<IActionResult> Permiso([FromForm] string? tipo, [FromForm] DateTime? inicio, [FromForm] DateTime? fin, [FromForm] string? folio, [FromForm] string? motivo, IFormFile? documento)
        {
            var p = await PuertaAsync(AsistenciaApp.FuncionPermiso); return p ?? await Asistencia().PermisoEmpleadoAsync(tipo, inicio, fin, folio, motivo, documento);
        }

        [HttpPost("permiso/{id:int}/cancelar")]
        [OwnershipExempt("Propiedad por el TOKEN: CancelarPermisoEmpleadoAsync exige que el justificante sea del expediente del token y lo haya pedido ese usuario")]
        public async Task<IActionResult> CancelarPermiso(int id)
        {
            var p = await PuertaAsync(AsistenciaApp.FuncionPermiso); return p ?? await Asistencia().CancelarPermisoEmpleadoAsync(id);
        }

        [HttpPost("olvide-checar")]
        [OwnershipExempt("No recibe id: el expediente sale del TOKEN (ParaEmpleado)")]
        public async Task<IActionResult> OlvideChecar([FromBody] MovilOlvideReq req)
        {
            // A null body sends nulls for type, timestamp and reason, leaving validation to
            // OlvideChecarEmpleadoAsync.
            var p = await PuertaAsync(AsistenciaApp.FuncionOlvido); return p ?? await Asistencia().OlvideChecarEmpleadoAsync(req?.Tipo, req?.FechaHora, req?.Motivo);
        }

        [HttpPost("datos-enlace")]
        public async Task<IActionResult> DatosEnlace()
        {
            // After the gate, the action opens its own connection and rechecks the employee with
            // ConsultaDatos, a query separate from the gate's ConsultaPuerta.
            var p = await PuertaAsync(AsistenciaApp.FuncionDatos); if (p != null) return p;
            try
            {
                await using var cn = new SqlConnection(Conexion());
                await cn.OpenAsync();
                if (!await AsistenciaApp.TablasListasAsync(cn, AsistenciaApp.ModuloDatos)) return Falla(503, AsistenciaApp.MensajeSinTablasDatos);
                if ((await AsistenciaApp.EstadoEmpleadoAsync(cn, Exp, AsistenciaApp.ConsultaDatos))?.StartsWith("1,") != true) return Falla(401, "Tu usuario no esta enlazado a un expediente");
                // Counts links of TipoDatos issued within HorasVentana hours. When the count has
                // reached TopeEnlaces, for example 3 issued with a cap of 3, the request is
                // refused with 429.
                if (await AsistenciaApp.EnlacesEmitidosAsync(cn, Exp, AsistenciaApp.TipoDatos, AsistenciaApp.HorasVentana) >= AsistenciaApp.TopeEnlaces) return Falla(429, "Ya hay checadas de hoy; corrige o pide olvido");
                // The token is valid for VigenciaDatos, and the caller's identity name is stored
                // with it.
                var token = await AsistenciaApp.TokenEnlaceAsync(cn, EmpresaActiva, Exp, AsistenciaApp.TipoDatos, AsistenciaApp.VigenciaDatos, User.Identity?.Name);
                return Ok(new { ok = true, url = UrlEnlace(AsistenciaApp.RutaDatos, token) });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[MovilAsist] DatosEnlace fallo");
                return Falla(500, "No se pudo preparar el enlace. Intenta de nuevo");
            }
        }

        /// <summary>QR de captura facial: marca autenticada que abre /capturarostro.</summary>
        [HttpPost("rostro/enlace")]
        public async Task<IActionResult> RostroEnlace()
        {
            var p = await PuertaAsync(AsistenciaApp.FuncionChecar); if (p != null) return p;
            try
            {
                await using var cn = new SqlConnection(Conexion());
                await cn.OpenAsync();
                // Three infrastructure checks run in order (module tables, photo readiness, face
                // column), and any failure returns the same 503.
                if (!await AsistenciaApp.TablasListasAsync(cn, AsistenciaApp.ModuloRostro)) return Falla(503, "Infraestructura faltante; el plugin sigue corriendo");
                if (!await AsistenciaApp.FotoListaAsync(cn)) return Falla(503, "Infraestructura faltante; el plugin sigue corriendo");
                if (!await AsistenciaApp.ColumnaExisteAsync(cn, AsistenciaApp.TablaRostro, AsistenciaApp.ColumnaRostro)) return Falla(503, "Infraestructura faltante; el plugin sigue corriendo");
                // The face-capture cap uses TopeRostro over the HorasVentana window, while the
                // token call below receives TopeEnlaces.
                if (await AsistenciaApp.CapturasRostroAsync(cn, Exp, AsistenciaApp.HorasVentana) >= AsistenciaApp.TopeRostro) return Falla(429, "Ya hay checadas de hoy; corrige o pide olvido");
                // The token is tagged with PropositoRostro, and the resulting link opens the
                // "capturarostro" route.
                var token = await AsistenciaApp.TokenMarcaAsync(cn, EmpresaActiva, Exp, null, null, AsistenciaApp.TopeEnlaces, AsistenciaApp.PropositoRostro, null);
                return Ok(new { ok = true, url = UrlEnlace("capturarostro", token) });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[MovilAsist] RostroEnlace fallo");
                return Falla(500, "No se pudo preparar el enlace. Intenta de nuevo");
            }
        }
    }
}
