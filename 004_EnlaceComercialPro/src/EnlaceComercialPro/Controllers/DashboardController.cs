/*
 * Serves the dashboard's home views and its JSON detail endpoints for a signed-in user, choosing
 * the data scope by role. For Cliente and Compras users, the ClienteId claim becomes the client
 * filter passed to IDashboardRepository, while other roles pass null. Endpoints that take a client
 * id in the request first run it through ClienteOwnershipValidator.CoerceClienteId and turn a null
 * result into 0. GetDashboardInteligente is the one query built here: it opens its own
 * SqlConnection on the company context's connection string, picks a date column from docDocument's
 * metadata, and sums totals and balances for the period, for the previous month and for overdue
 * items. Avisos are listed, saved and deleted through the repository, with saves and deletes
 * limited to a list of staff roles.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Repositories;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Every action needs an authenticated user; GuardarAviso and EliminarAviso add their own role
    /// list on top of this.
    /// </summary>
    [Authorize]
    public class DashboardController : Controller
    {
        private readonly IDashboardService _dashboardService;
        private readonly IDashboardRepository _dashboardRepository;
        private readonly ICompanyContext _companyContext;

        /// <summary>
        /// Read on every access rather than stored in the constructor, so GetDashboardInteligente
        /// connects to whatever connection string the company context holds when it runs.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString; 

        public DashboardController(
            IDashboardService dashboardService, 
            IDashboardRepository dashboardRepository, 
            IConfiguration config,
            ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _dashboardService = dashboardService;
            _dashboardRepository = dashboardRepository;
        }
        private int GetClienteIdFiltro()
        {
            var rol = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
            if (rol == "Admin" || rol == "Staff") return 0; // 0 es Todos

            var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
            if (!string.IsNullOrEmpty(clienteIdClaim)) return int.Parse(clienteIdClaim);

            return -1; // Bloqueo por seguridad si no hay datos
        }

        /// <summary>
        /// Renders the home page for the chosen month and year, defaulting each missing one to the
        /// server's local current date. The three repository calls run one after another with the
        /// same month, year and client filter.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio")]
        public async Task<IActionResult> VistaInicio(int? mes, int? anio)
        {
            ViewData["MenuActivo"] = "Inicio";
            var rolCheck = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";

            var mesSel = mes ?? DateTime.Now.Month;
            var anioSel = anio ?? DateTime.Now.Year;
            int? idCliente = null;

            // Only the first role claim is compared here, unlike the IsInRole checks further down,
            // which match any role claim. A client user without a ClienteId claim gets 0, which is
            // still non-null and so still lands on the client view.
            if (rolCheck == "Cliente" || rolCheck == "Compras")
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value ?? "0";
                idCliente = int.Parse(clienteIdClaim);
            }

            var metricas = await _dashboardRepository.ObtenerMetricasAsync(mesSel, anioSel, idCliente);
            var grafica = await _dashboardRepository.ObtenerDatosGraficaAsync(mesSel, anioSel, idCliente);
            var recientes = await _dashboardRepository.ObtenerMovimientosRecientesAsync(mesSel, anioSel, idCliente);

            ViewBag.Metricas = metricas;
            ViewBag.Grafica = grafica;
            ViewBag.Recientes = recientes;
            ViewBag.MesSeleccionado = mesSel;
            ViewBag.AnioSeleccionado = anioSel;
            ViewBag.EsCliente = idCliente != null;

            // Client users also get the active avisos and the client layout; every other role gets
            // the full Index view without avisos.
            if (idCliente != null)
            {
                ViewBag.Avisos = await _dashboardRepository.ObtenerAvisosActivosAsync();
                return View("~/Views/EnlaceComercialPro/IndexCliente.cshtml");
            }
            return View("~/Views/EnlaceComercialPro/Index.cshtml");
        }

        [HttpGet("/api/EnlaceComercialPro/inicio/detalle-cliente")]
        public async Task<IActionResult> GetFacturasCliente(int idCliente, int mes, int anio)
        {
            // ✅ IDOR Check Aplicado
            var safeClientId = Services.ClienteOwnershipValidator.CoerceClienteId(User, idCliente);
            // The validator's result replaces the requested id, and a null result becomes 0 before
            // the repository call.
            idCliente = (int)(safeClientId ?? 0);

            var facturas = await _dashboardRepository.ObtenerFacturasClienteAsync(idCliente, mes, anio);
            return Json(facturas);
        }

        [HttpGet("/api/EnlaceComercialPro/clientes/saldos/{clienteId}")]
        public async Task<IActionResult> GetSaldosCliente(int clienteId, [FromQuery] int mes, [FromQuery] int anio)
        {
            // ✅ IDOR Check Aplicado
            var safeClientId = Services.ClienteOwnershipValidator.CoerceClienteId(User, clienteId);
            clienteId = (int)(safeClientId ?? 0);

            var metricas = await _dashboardRepository.ObtenerDashboardInteligenteAsync(mes, anio, clienteId);
            // Renames the ñ properties to ASCII keys (VentasAño becomes VentasAno) and exposes
            // SaldoTotalCR as SaldoTotal, so the calling script reads these names and not the
            // model's.
            return Json(new 
            { 
                VentasMes = metricas.VentasMes,
                VentasAno = metricas.VentasAño,
                CobranzaMes = metricas.CobranzaMes,
                CobranzaAno = metricas.CobranzaAño,
                SaldoTotal = metricas.SaldoTotalCR 
            });
        }
        /// <summary>
        /// Same id coercion as GetFacturasCliente, applied to the CR detail for one client and
        /// period.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/detalle-cr-cliente")]
        public async Task<IActionResult> GetDetalleCRCliente(int idCliente, int mes, int anio)
        {
            // ✅ IDOR Check Aplicado
            var safeClientId = Services.ClienteOwnershipValidator.CoerceClienteId(User, idCliente);
            idCliente = (int)(safeClientId ?? 0);
            var detalle = await _dashboardRepository.ObtenerCRsClienteAsync(idCliente, mes, anio);
            return Json(detalle);
        }

        /// <summary>
        /// Same id coercion again, here for sales per plant of the coerced client.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/plantas-cliente")]
        public async Task<IActionResult> GetVentasPlantasCliente(int idCliente, int mes, int anio)
        {
            // ✅ IDOR Check Aplicado
            var safeClientId = Services.ClienteOwnershipValidator.CoerceClienteId(User, idCliente);
            idCliente = (int)(safeClientId ?? 0);
            var plantas = await _dashboardRepository.ObtenerVentasPorPlantaAsync(idCliente, mes, anio);
            return Json(plantas);
        }
        /// <summary>
        /// Every period endpoint from here on follows one pattern. Cliente or Compras users are
        /// pinned to their ClienteId claim, or to 0 if the claim is missing, and everyone else
        /// passes null. A non-numeric claim makes int.Parse throw, and with no catch in these
        /// actions the request fails unhandled.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/facturas-periodo")]
        public async Task<IActionResult> GetFacturasPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            // IsInRole matches any role claim, so a user holding both Admin and Cliente is
            // filtered to a client here, even when VistaInicio showed them the full view.
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerFacturasPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning as GetFacturasPeriodo, applied to cancelled documents for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/canceladas-periodo")]
        public async Task<IActionResult> GetCanceladasPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerCanceladasPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }

        /// <summary>
        /// Same client pinning, applied to the fraud audit query for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/auditoria-fraude-periodo")]
        public async Task<IActionResult> GetAuditoriaFraudePeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerFraudesPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to credit notes for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/notas-credito-periodo")]
        public async Task<IActionResult> GetNotasCreditoPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerNotasCreditoPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to supplier payments for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/pagos-proveedores-periodo")]
        public async Task<IActionResult> GetPagosProveedoresPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerPagosProveedoresPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to payments for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/pagos-periodo")]
        public async Task<IActionResult> GetPagosPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerPagosPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to expenses for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/gastos-periodo")]
        public async Task<IActionResult> GetGastosPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerGastosPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to purchases for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/compras-periodo")]
        public async Task<IActionResult> GetComprasPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerComprasPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to income XML records for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/xml-ingresos-periodo")]
        public async Task<IActionResult> GetXmlIngresosPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerXmlIngresosPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Same client pinning, applied to payment XML records for the month.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/xml-pagos-periodo")]
        public async Task<IActionResult> GetXmlPagosPeriodo(int mes, int anio)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerXmlPagosPeriodoAsync(mes, anio, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Takes a payment id instead of a month and year; the client filter is passed to the
        /// repository together with that id.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/facturas-pagadas")]
        public async Task<IActionResult> GetFacturasPorPago(int id)
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerFacturasPorPagoAsync(id, idCliente);
            return Json(data);
        }
        /// <summary>
        /// Has no period parameters: the overdue CR detail is requested with the client filter
        /// alone.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/vencido-cr-detalle")]
        public async Task<IActionResult> GetVencidoCRDetalle()
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerVencidoCRDetalleAsync(idCliente);
            return Json(data);
        }

        /// <summary>
        /// Returns through Ok rather than Json, so the result goes through the configured output
        /// formatters; the same holds for the two actions below.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/inicio/vencido-facturas-detalle")]
        public async Task<IActionResult> GetVencidoFacturasDetalle()
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerVencidoFacturasDetalleAsync(idCliente);
            return Ok(data);
        }

        [HttpGet("/api/EnlaceComercialPro/inicio/vigente-cr-detalle")]
        public async Task<IActionResult> GetVigenteCRDetalle()
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerVigenteCRDetalleAsync(idCliente);
            return Ok(data);
        }

        [HttpGet("/api/EnlaceComercialPro/inicio/total-cr-detalle")]
        public async Task<IActionResult> GetTotalCRDetalle()
        {
            int? idCliente = null;
            if (User.IsInRole("Cliente") || User.IsInRole("Compras"))
            {
                var clienteIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                idCliente = int.Parse(clienteIdClaim ?? "0");
            }
            var data = await _dashboardRepository.ObtenerTotalCRDetalleAsync(idCliente);
            return Ok(data);
        }
        /// <summary>
        /// Any exception from the service becomes a 500 whose body carries only the exception
        /// message.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/totales-historicos")]
        public async Task<IActionResult> GetTotalesHistoricos()
        {
            try
            {
                dynamic data = await _dashboardService.ObtenerTotalesHistoricosAsync();
                return Ok(data);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/dashboard-inteligente")]
        public async Task<IActionResult> GetDashboardInteligente([FromQuery] string inicio, [FromQuery] string fin)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Picks the first docDocument column, by column_id, whose type id is in the listed
                // set and whose name does not contain Cancel. If none matches, it falls back to
                // CreatedOn. Every date condition in the SQL below uses this column.
                string dateCol = await db.QueryFirstOrDefaultAsync<string>("SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID('docDocument') AND system_type_id IN (40, 42, 43, 58, 61) AND name NOT LIKE '%Cancel%' ORDER BY column_id") ?? "CreatedOn";

                // If inicio is omitted, @Inicio becomes midnight on the first day of the current
                // month; if fin is omitted, it becomes now. @Fin is then moved one day later and
                // compared with <, so a fin on the 15th counts everything up to midnight starting
                // the 16th. The previous range is the same window shifted back one month, so the
                // 1st to the 16th of this month becomes the 1st to the 16th of last month.
                string sql = $@"
                    DECLARE @Inicio DATETIME = @inicioParam;
                    DECLARE @Fin DATETIME = @finParam;

                    IF @Inicio IS NULL SET @Inicio = DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0);
                    IF @Fin IS NULL SET @Fin = GETDATE();
                    
                    SET @Fin = DATEADD(day, 1, @Fin);

                    DECLARE @RangoAnteriorInicio DATETIME = DATEADD(month, -1, @Inicio);
                    DECLARE @RangoAnteriorFin DATETIME = DATEADD(month, -1, @Fin);

                    -- Filtrado por Cliente si no es Admin
                    DECLARE @CId INT = @clienteIdParam;

                    DECLARE @MesActual DECIMAL(18,2) = (
                        SELECT SUM(doc.Total) FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                        WHERE doc.CancelledOn IS NULL AND doc.{dateCol} >= @Inicio AND doc.{dateCol} < @Fin
                        AND (@CId = 0 OR doc.BusinessEntityID = @CId)
                    );

                    DECLARE @MesAnterior DECIMAL(18,2) = (
                        SELECT SUM(doc.Total) FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                        WHERE doc.CancelledOn IS NULL AND doc.{dateCol} >= @RangoAnteriorInicio AND doc.{dateCol} < @RangoAnteriorFin
                        AND (@CId = 0 OR doc.BusinessEntityID = @CId)
                    );

                    DECLARE @Pendiente DECIMAL(18,2) = (
                        SELECT SUM(doc.Balance) FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                        WHERE doc.CancelledOn IS NULL AND doc.Balance > 1.00
                        AND (@CId = 0 OR doc.BusinessEntityID = @CId)
                    );

                    DECLARE @Vencido DECIMAL(18,2) = (
                        SELECT SUM(doc.Balance) FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                        WHERE doc.CancelledOn IS NULL AND doc.Balance > 1.00 AND doc.{dateCol} < DATEADD(day, -30, GETDATE())
                        AND (@CId = 0 OR doc.BusinessEntityID = @CId)
                    );

                    SELECT 
                        ISNULL(@MesActual, 0) as VentasMesActual,
                        ISNULL(@MesAnterior, 0) as VentasMesAnterior,
                        ISNULL(@Pendiente, 0) as SaldoTotal,
                        ISNULL(@Vencido, 0) as SaldoVencido
                ";

                // inicio and fin are passed as strings and converted by SQL Server when assigned
                // to DATETIME, so an omitted value arrives as NULL and takes the defaults. Both
                // balance sums ignore the period and count only uncancelled documents with a
                // Balance above 1.00; SaldoVencido also requires the date column to be more than
                // 30 days before now. Every sum joins vwCFDDocuments on Folio, so documents
                // without a matching folio are left out, and ISNULL turns an empty sum into 0.
                dynamic stats = await db.QueryFirstOrDefaultAsync(sql, new { inicioParam = inicio, finParam = fin, clienteIdParam = GetClienteIdFiltro() });

                if (stats == null) return Ok(new { });
                // Dapper's dynamic row implements IDictionary<string, object>, so casting lets the
                // result be written as a JSON object keyed by the four column aliases.
                return Ok((IDictionary<string, object>)stats);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = ex.Message });
            }
        }

        /// <summary>
        /// Passes every aviso as the view model, not only the active ones shown to client users;
        /// only the class-level authorization applies here.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/avisos-gestion")]
        public async Task<IActionResult> VistaAvisos()
        {
            ViewData["MenuActivo"] = "Configuracion";
            var avisos = await _dashboardRepository.ObtenerTodosLosAvisosAsync();
            return View("~/Views/EnlaceComercialPro/AdminAvisos.cshtml", avisos);
        }

        /// <summary>
        /// Saves the posted aviso through the repository; any exception becomes a 400 carrying the
        /// exception message.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/avisos-guardar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador,Staff")]
        public async Task<IActionResult> GuardarAviso([FromBody] Aviso aviso)
        {
            try
            {
                await _dashboardRepository.GuardarAvisoAsync(aviso);
                return Ok(new { success = true });
            }
            catch (Exception ex) { return BadRequest(new { message = ex.Message }); }
        }

        /// <summary>
        /// Deletes the aviso with the route id, using the same role list as GuardarAviso and the
        /// same 400 response when an exception is thrown.
        /// </summary>
        [HttpDelete("/api/EnlaceComercialPro/avisos-eliminar/{id}")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador,Staff")]
        public async Task<IActionResult> EliminarAviso(int id)
        {
            try
            {
                await _dashboardRepository.EliminarAvisoAsync(id);
                return Ok(new { success = true });
            }
            catch (Exception ex) { return BadRequest(new { message = ex.Message }); }
        }
    }
}
