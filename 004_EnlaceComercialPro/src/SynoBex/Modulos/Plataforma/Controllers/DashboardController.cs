/*
 * Serves the back-office home dashboard and its JSON detail endpoints, and lets users pick their
 * home dashboard. VistaInicio first tries redirects: the bridge fallback when no pools are
 * registered, then the saved preference. Only if neither applies does it render the monthly
 * dashboard itself. Every dataset endpoint runs the same two gates in order, the section check and
 * then the client scope, before passing the resulting client id (or null for all clients) to the
 * repository. Notice management endpoints are restricted to internal administrator roles and
 * validate input before persisting.
 */
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Repositories;
using SynoBex.Services;
using EnlaceComercialPro.Services;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace SynoBex.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Every action needs an authenticated user; the notice actions further down add their own
    /// policy and role requirements on top.
    /// </summary>
    [Authorize]
    public class DashboardController : Controller
    {
        /// <summary>
        /// Source of every metric, list and notice; each dataset call receives the client id chosen
        /// by the scope gate.
        /// </summary>
        private readonly IDashboardRepository _dashboardRepository;
        /// <summary>
        /// Holds home-dashboard preferences; its HayMaestra flag must be checked before
        /// ElegirAsync, ResolverAsync or PreferenciasAsync are called.
        /// </summary>
        private readonly InicioServicio _inicio;
        /// <summary>
        /// A comma-separated roles list means any one of the three roles satisfies the role
        /// requirement.
        /// </summary>
        private const string RolesAvisos = "Admin,SuperAdmin,Administrador";

        public DashboardController(IDashboardRepository dashboardRepository, InicioServicio inicio)
        {
            _dashboardRepository = dashboardRepository;
            _inicio = inicio;
        }

        // Capa 2: una seccion del tablero esta bloqueada si el usuario no la tiene permitida.
        // Los clientes no se bloquean por seccion: su alcance ya filtra los datos.
        private bool SeccionBloqueada(string seccion)
        {
            // A client gets false here even for a section it lacks, so the scope gate that follows
            // is the only check on client requests.
            if (User.EsCliente()) return false;
            return !User.SeccionPermitida(seccion);
        }

        /// <summary>
        /// Returns a JSON 403 body rather than Forbid(), so the caller can tell a blocked section
        /// apart from a denied scope.
        /// </summary>
        private IActionResult SinSeccion() =>
            StatusCode(403, new { error = "forbidden", message = "Sin acceso a esta seccion del tablero" });

        // Alcance fail-closed para los datasets: con Alcance.Denegado el caller corta con
        // Forbid(); con Alcance.Cliente los datos se filtran por ese cliente.
        private bool AlcanceDenegado(out int? idCliente)
        {
            // Worked mapping: Cliente with id 42 gives idCliente 42 and false; Denegado gives null
            // and true; any other scope gives null and false, meaning all clients.
            var (alcance, id) = User.AlcanceDataset();
            idCliente = alcance == DashboardScopeResolver.Alcance.Cliente ? id : null;
            return alcance == DashboardScopeResolver.Alcance.Denegado;
        }

        // Guarda la eleccion de tablero del usuario. Una clave vacia vuelve al tablero
        // por defecto; cualquier otra se valida contra los tableros que el usuario puede ver.
        [HttpPost("/api/SynoBex/inicio/tablero")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ElegirTablero([FromForm] string clave)
        {
            // A missing or non-numeric UsuarioId claim ends the request before the key is
            // validated or anything is stored.
            if (!int.TryParse(User.FindFirst("UsuarioId")?.Value, out var usuarioId))
                return BadRequest(new { ok = false, mensaje = "Sesion invalida" });

            // Stays null for an empty or missing clave, so null is what ElegirAsync receives to
            // mean "go back to the default".
            string? key = null;
            if (!string.IsNullOrEmpty(clave))
            {
                // The catalog entry, not the raw form value, supplies the stored key; an unknown
                // key and a key the user may not see both get the same 403.
                var pick = TablerosCatalogo.Buscar(clave);
                if (pick is null || !User.DebeVerTablero(pick))
                    return StatusCode(403, new { ok = false, mensaje = "Tablero no asignado" });
                key = pick.Clave;
            }

            // Checked after validation, so a bad key returns 403 even while preferences are
            // unavailable.
            if (!_inicio.HayMaestra)
                return StatusCode(503, new { ok = false, mensaje = "Tableros multi-login no disponibles por ahora" });

            // The response echoes the requested key and, separately, the dashboard that actually
            // takes effect, which can differ when key is null.
            var t = await _inicio.ElegirAsync(User, usuarioId, key);
            return Ok(new { ok = true, clave = key, efectivo = t?.Clave, efectivoNombre = t?.Nombre });
        }

        // Resuelve el tablero de inicio vigente del usuario.
        [HttpGet("/api/SynoBex/inicio/tablero")]
        public async Task<IActionResult> TableroDeInicio()
        {
            // The same claim parsing as ElegirTablero; a read needs no antiforgery token.
            if (!int.TryParse(User.FindFirst("UsuarioId")?.Value, out var usuarioId))
                return BadRequest(new { ok = false });

            if (!_inicio.HayMaestra)
                return StatusCode(503, new { ok = false });

            // elegido reports the first tuple value from ResolverAsync; efectivo and
            // efectivoNombre are null when no dashboard is resolved.
            var (debeVerTablero, t) = await _inicio.ResolverAsync(User, usuarioId);
            return Ok(new { ok = true, elegido = debeVerTablero, efectivo = t?.Clave, efectivoNombre = t?.Nombre });
        }

        // GET /api/SynoBex/inicio?mes=5&anio=2026
        //
        // Resuelve la vista de inicio segun el rol del usuario: el usuario entra al
        // tablero de sus preferencias. Sin pools en el bridge cae al comportamiento
        // legacy.
        [HttpGet("/api/SynoBex/inicio")]
        public async Task<IActionResult> VistaInicio(int? mes, int? anio)
        {
            ViewData["Title"] = "Mi tablero";

            // An absent claim becomes an empty string, which matches none of the administrator
            // keys below.
            var cliienteClavePickeada = User.Claims.FirstOrDefault(c => c.Type == "Cliente_clave_picked")?.Value ?? "";

            try
            {
                // GetService returns null when the registry is not registered, so this block runs
                // only when a registry exists and has no pools.
                if (HttpContext.RequestServices.GetService(typeof(BridgePoolRegistry)) is BridgePoolRegistry poolRegistry
                    && !poolRegistry.GetAll().Any())
                {
                    // The comparison ignores case, so "SuperAdmin" matches the same as
                    // "superadmin".
                    var esAdministrador = new[] { "administrador", "superadmin", "super_administrador" }.Contains(cliienteClavePickeada, StringComparer.OrdinalIgnoreCase);
                    // Any switch key, whatever its value, is carried into the redirect as
                    // "?switch=1".
                    var returnParam = Request.Query.ContainsKey("switch") ? "?switch=1" : "";
                    // A claim counts as up when it is present with any non-empty value.
                    bool primaryClaimUp = !string.IsNullOrEmpty(User.FindFirst("Primary_bridge_up")?.Value);
                    bool secondaryClaimUp = !string.IsNullOrEmpty(User.FindFirst("Secondary_bridge_up")?.Value);

                    // Administrator keys never take the primary/secondary redirect; they either
                    // follow their saved preference or get the selector view.
                    if (esAdministrador)
                    {
                        // With a switch key in the query the saved preference is skipped, so the
                        // administrator always reaches the selector.
                        if (!Request.Query.ContainsKey("switch")
                            && int.TryParse(User.FindFirst("UsuarioId")?.Value, out var usuarioIdAdmin)
                            && _inicio.HayMaestra)
                        {
                            var pref = await _inicio.ResolverAsync(User, usuarioIdAdmin);
                            var tabla = pref.Item2;
                            if (tabla is not null && !string.IsNullOrEmpty(tabla.Clave))
                                return Redirect(tabla.Ruta + returnParam);
                        }

                        // Entries with an empty Clave are left out of the selector, the same rule
                        // the redirect above applies.
                        ViewBag.TablerosDisponibles = User.TablerosDisponibles().Where(t => !string.IsNullOrEmpty(t.Clave)).ToList();
                        ViewBag.SelectorTableros = true;
                        return View("SinAcceso");
                    }

                    // Worked cases: primary empty and secondary set gives /tablero-secundario;
                    // both set, both empty, or only primary set gives /tablero.
                    var destino = !primaryClaimUp & secondaryClaimUp ? "/tablero-secundario" : "/tablero";
                    return Redirect(destino + returnParam);
                }
            }
            catch
            {
            }

            // The switch key also bypasses the saved-preference redirect, so the default dashboard
            // renders below.
            if (!Request.Query.ContainsKey("switch"))
            {
                try
                {
                    if (_inicio.HayMaestra)
                    {
                        // A missing UsuarioId becomes null rather than failing, so
                        // PreferenciasAsync still runs with the picked client key.
                        int? usuarioId = int.TryParse(User.FindFirst("UsuarioId")?.Value, out var id) ? id : null;
                        var (clavePreferida, claveDefault) = await _inicio.PreferenciasAsync(usuarioId, cliienteClavePickeada);
                        // A null route means no preferred or default dashboard applies, and
                        // control falls through to render the default view.
                        var ruta = User.RutaDeInicio(clavePreferida, claveDefault);
                        if (ruta != null)
                            return Redirect(ruta);
                    }
                }
                catch
                {
                }
            }

            // Each missing query value falls back independently to the server's local current
            // month or year.
            var mesActual = mes ?? DateTime.Now.Month;
            var anioActual = anio ?? DateTime.Now.Year;

            // Capa 2 del tablero: el alcance del usuario decide el cliente de los datos;
            // Denegado cae en un cliente inexistente (0).
            var (alcance, alcanceIdCliente) = User.AlcanceDataset();
            // Worked case: Denegado yields 0, so idCliente.HasValue is true and every section
            // below maps to true.
            int? idCliente = alcance == DashboardScopeResolver.Alcance.Cliente
                ? alcanceIdCliente
                : (alcance == DashboardScopeResolver.Alcance.Denegado
                    ? 0
                    : null);

            // With a client id every section is allowed; otherwise each section follows
            // SeccionPermitida.
            var secciones = TablerosCatalogo.Secciones.ToDictionary(
                x => x, x => idCliente.HasValue || User.SeccionPermitida(x));
            ViewBag.PermisosTablero = secciones;
            ViewBag.TablerosDisponibles = User.TablerosDisponibles();
            ViewBag.TableroActual = "default";
            // An internal user with no permitted section gets SinAcceso before any repository
            // query runs.
            if (!idCliente.HasValue && !secciones.Values.Any(v => v))
            {
                ViewData["Title"] = "Mi tablero";
                return View("SinAcceso");
            }

            // The three queries run one after another with the same month, year and client id.
            var metricas = await _dashboardRepository.ObtenerMetricasAsync(mesActual, anioActual, idCliente);
            var datosGrafica = await _dashboardRepository.ObtenerDatosGraficaAsync(mesActual, anioActual, idCliente);
            var movimientos = await _dashboardRepository.ObtenerMovimientosRecientesAsync(mesActual, anioActual, idCliente);
            // For internal users, when HayDatosVisibles reports false for the section map, the
            // chart and recent movements are replaced with empty lists, so the view shows neither.
            if (!idCliente.HasValue && !metricas.HayDatosVisibles(secciones)) { datosGrafica = new List<ChartDataPoint>(); movimientos = new List<MovimientoReciente>(); }

            ViewBag.Metricas = metricas;
            ViewBag.DatosGrafica = datosGrafica;
            ViewBag.MovimientosRecientes = movimientos;
            ViewBag.MesActual = mesActual;
            ViewBag.AnioActual = anioActual;
            ViewBag.IsClienteView = idCliente.HasValue;
            // Active notices are loaded only for the client view.
            if (idCliente.HasValue) ViewBag.Avisos = await _dashboardRepository.ObtenerAvisosActivosAsync();

            // Any client id, including the 0 from Denegado, selects the client view.
            return View(idCliente.HasValue ? "InicioCliente" : "InicioInterno");
        }

        [HttpGet("/api/SynoBex/clientes/saldos/{clienteId}")]
        public async Task<IActionResult> GetSaldosCliente(int clienteId, [FromQuery] int mes, [FromQuery] int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Facturas) || SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            // Consultar un cliente ajeno no devuelve sus saldos
            var idCliente = User.FiltroPorCliente(clienteId);
            // When FiltroPorCliente returns null, client 0 is queried instead of the requested id.
            clienteId = idCliente.HasValue ? idCliente.Value : 0;
            // Only five fields of the result are returned; the Año-named properties appear as
            // ventasAnio and pagosAnio in the JSON.
            var metricas = await _dashboardRepository.ObtenerDashboardInteligenteAsync(mes, anio, clienteId);
            return Json(new
            {
                ventasMes   = metricas.VentasMes,
                ventasAnio  = metricas.VentasAño,
                pagosMes    = metricas.CobranzaMes,
                pagosAnio   = metricas.CobranzaAño,
                saldoActual = metricas.SaldoTotalCR
            });
        }

        [HttpGet("/api/SynoBex/inicio/detalle-cliente")]
        public async Task<IActionResult> GetFacturasCliente(int idCliente, int mes, int anio)
        {
            // The section check runs before the scope filter, so a blocked internal user gets a
            // 403 without the id ever being filtered.
            if (SeccionBloqueada(TablerosCatalogo.Facturas)) return SinSeccion();
            // No leer facturas de otro cliente cruzando el id en la query
            var scoped = User.FiltroPorCliente(idCliente);
            // The same fallback as in GetSaldosCliente: a null result from the filter turns into
            // client 0.
            idCliente = scoped.HasValue ? scoped.Value : 0;
            var facturas = await _dashboardRepository.ObtenerFacturasClienteAsync(idCliente, mes, anio);
            return Json(facturas);
        }

        [HttpGet("/api/SynoBex/inicio/facturas-periodo")]
        public async Task<IActionResult> GetFacturasPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Facturas)) return SinSeccion();
            // Denial returns Forbid() instead of querying, so a denied scope never reaches the
            // repository with a null (all-clients) id.
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var facturas = await _dashboardRepository.ObtenerFacturasPeriodoAsync(mes, anio, idCliente);
            return Json(facturas);
        }

        [HttpGet("/api/SynoBex/inicio/canceladas-periodo")]
        public async Task<IActionResult> GetCanceladasPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Facturas)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var canceladas = await _dashboardRepository.ObtenerCanceladasPeriodoAsync(mes, anio, idCliente);
            return Json(canceladas);
        }

        [HttpGet("/api/SynoBex/inicio/auditoria-fraude-periodo")]
        public async Task<IActionResult> GetAuditoriaFraudePeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Facturas)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var fraudes = await _dashboardRepository.ObtenerFraudesPeriodoAsync(mes, anio, idCliente);
            return Json(fraudes);
        }

        [HttpGet("/api/SynoBex/inicio/notas-credito-periodo")]
        public async Task<IActionResult> GetNotasCreditoPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Facturas)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var notasCredito = await _dashboardRepository.ObtenerNotasCreditoPeriodoAsync(mes, anio, idCliente);
            return Json(notasCredito);
        }

        [HttpGet("/api/SynoBex/inicio/pagos-proveedores-periodo")]
        public async Task<IActionResult> GetPagosProveedoresPeriodo(int mes, int anio)
        {
            // Supplier payments fall under the Compras section, like expenses and purchases below,
            // rather than Pagos.
            if (SeccionBloqueada(TablerosCatalogo.Compras)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var pagos = await _dashboardRepository.ObtenerPagosProveedoresPeriodoAsync(mes, anio, idCliente);
            return Json(pagos);
        }

        [HttpGet("/api/SynoBex/inicio/pagos-periodo")]
        public async Task<IActionResult> GetPagosPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var pagos = await _dashboardRepository.ObtenerPagosPeriodoAsync(mes, anio, idCliente);
            return Json(pagos);
        }

        [HttpGet("/api/SynoBex/inicio/gastos-periodo")]
        public async Task<IActionResult> GetGastosPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Compras)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var gastos = await _dashboardRepository.ObtenerGastosPeriodoAsync(mes, anio, idCliente);
            return Json(gastos);
        }

        [HttpGet("/api/SynoBex/inicio/compras-periodo")]
        public async Task<IActionResult> GetComprasPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Compras)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var compras = await _dashboardRepository.ObtenerComprasPeriodoAsync(mes, anio, idCliente);
            return Json(compras);
        }

        [HttpGet("/api/SynoBex/inicio/xml-ingresos-periodo")]
        public async Task<IActionResult> GetXmlIngresosPeriodo(int mes, int anio)
        {
            // Both XML endpoints share the Xml section.
            if (SeccionBloqueada(TablerosCatalogo.Xml)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var xml = await _dashboardRepository.ObtenerXmlIngresosPeriodoAsync(mes, anio, idCliente);
            return Json(xml);
        }

        [HttpGet("/api/SynoBex/inicio/xml-pagos-periodo")]
        public async Task<IActionResult> GetXmlPagosPeriodo(int mes, int anio)
        {
            if (SeccionBloqueada(TablerosCatalogo.Xml)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var xml = await _dashboardRepository.ObtenerXmlPagosPeriodoAsync(mes, anio, idCliente);
            return Json(xml);
        }

        [HttpGet("/api/SynoBex/inicio/facturas-pagadas")]
        public async Task<IActionResult> GetFacturasPorPago(int id)
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            // The payment id comes from the query, and the scoped client id goes to the repository
            // alongside it.
            var facturas = await _dashboardRepository.ObtenerFacturasPorPagoAsync(id, idCliente);
            return Json(facturas);
        }

        [HttpGet("/api/SynoBex/inicio/vencido-cr-detalle")]
        public async Task<IActionResult> GetVencidoCRDetalle()
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            // The receivable detail endpoints take no month or year, only the client scope.
            var detalle = await _dashboardRepository.ObtenerVencidoCRDetalleAsync(idCliente);
            return Json(detalle);
        }

        [HttpGet("/api/SynoBex/inicio/vencido-facturas-detalle")]
        public async Task<IActionResult> GetVencidoFacturasDetalle()
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var detalle = await _dashboardRepository.ObtenerVencidoFacturasDetalleAsync(idCliente);
            // Ok and Json both serialize to JSON here, the same way the neighbouring endpoints do.
            return Ok(detalle);
        }

        [HttpGet("/api/SynoBex/inicio/vigente-cr-detalle")]
        public async Task<IActionResult> GetVigenteCRDetalle()
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var rows = await _dashboardRepository.ObtenerVigenteCRDetalleAsync(idCliente);
            return Ok(rows);
        }

        [HttpGet("/api/SynoBex/inicio/total-cr-detalle")]
        public async Task<IActionResult> GetTotalCRDetalle()
        {
            if (SeccionBloqueada(TablerosCatalogo.Pagos)) return SinSeccion();
            if (AlcanceDenegado(out var idCliente)) return Forbid();
            var rows = await _dashboardRepository.ObtenerTotalCRDetalleAsync(idCliente);
            return Ok(rows);
        }

        // === Gestion de avisos (slider del tablero) ===
        // Solo roles internos pueden crear/editar/eliminar; los clientes solo ven los activos.

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = RolesAvisos)]
        [HttpGet("/api/SynoBex/avisos-gestion")]
        public async Task<IActionResult> VistaAvisos()
        {
            // Both Authorize attributes must pass: the Interno policy and membership in one of the
            // RolesAvisos roles.
            ViewData["Title"] = "Gestión de avisos";
            // The management view lists every notice, while clients receive only the active ones
            // from ObtenerAvisosActivosAsync.
            var avisos = await _dashboardRepository.ObtenerTodosLosAvisosAsync();
            return View("AvisosGestion", avisos);
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = RolesAvisos)]
        [ValidateAntiForgeryToken]
        [HttpPost("/api/SynoBex/avisos-guardar")]
        public async Task<IActionResult> GuardarAviso([FromBody] Aviso aviso)
        {
            try
            {
                // A body that fails to bind leaves aviso null, and that returns 400 before any
                // field is touched.
                if (aviso == null)
                    return BadRequest(new { error = "Aviso requerido" });

                // Null fields become empty strings and are trimmed before the checks, so a title
                // made only of spaces counts as empty.
                aviso.Titulo    = (aviso.Titulo    ?? "").Trim();
                aviso.Contenido = (aviso.Contenido ?? "").Trim();

                if (aviso.Titulo.Length == 0 || aviso.Contenido.Length == 0)
                    return BadRequest(new { error = "Título y contenido son obligatorios" });

                // Lengths are measured after trimming: a 301-character title is rejected, while
                // 300 is accepted.
                if (aviso.Titulo.Length > 300)
                    return BadRequest(new { error = "El título excede el máximo permitido" });

                if (aviso.Contenido.Length > 4000)
                    return BadRequest(new { error = "El contenido excede el máximo permitido" });

                // Defensa en profundidad: fuerza los rangos ANTES de persistir.
                if (aviso.Prioridad < 0 || aviso.Prioridad > 2) aviso.Prioridad = 0;

                // GuardarAvisoAsync receives the trimmed, range-checked object; a Prioridad of 5
                // or -1 has already been reset to 0, while 2 is kept.
                await _dashboardRepository.GuardarAvisoAsync(aviso);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Any exception during validation or saving returns the same 400 body, without its
                // message.
                return BadRequest(new { error = "Operación no soportada" });
            }
        }

        [Authorize(Policy = "Interno")]
        [Authorize(Roles = RolesAvisos)]
        [ValidateAntiForgeryToken]
        [HttpDelete("/api/SynoBex/avisos-eliminar/{id}")]
        public async Task<IActionResult> EliminarAviso(int id)
        {
            try
            {
                // A false result is reported as 404, so deleting an id that does not exist is not
                // a success.
                var eliminado = await _dashboardRepository.EliminarAvisoAsync(id);
                if (!eliminado)
                    return NotFound(new { success = false, error = "Aviso no encontrado" });

                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = "Operación no soportada" });
            }
        }
    }
}
