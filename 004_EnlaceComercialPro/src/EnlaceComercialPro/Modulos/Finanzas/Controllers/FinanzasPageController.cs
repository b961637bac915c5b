/*
 * Serves the finance pages: payment-receipt screens split between internal and customer users,
 * reconciliation and invoice views, a bank-movement history with totals and balance, and a
 * bank-statement spreadsheet upload. The history and upload actions rely on helpers imported
 * statically from EstadoBancoReglas for period resolution, sums, validation, row mapping and
 * messages. Each database action opens its own SqlConnection from the company context's connection
 * string. An upload runs in a fixed order: validate the name and size, check the first four bytes,
 * rewind, read the rows, total them, map them to new movements and insert them in blocks.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using static EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoReglas;
using static EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoCarga;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// Every action requires a signed-in user. Routes starting with "/" ignore the class prefix, so
    /// only the receipt and upload-receipt pages live under api/EnlaceComercialPro.
    /// </summary>
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class FinanzasPageController : Controller
    {
        private const string V = "~/Modulos/Finanzas/Views/";
        /// <summary>
        /// Supplies the connection string for the current company, so queries and inserts go to
        /// that company's database.
        /// </summary>
        private readonly ICompanyContext _company;
        private readonly ILogger<FinanzasPageController> _logger;

        public FinanzasPageController(ICompanyContext company, ILogger<FinanzasPageController> logger)
        {
            _company = company;
            _logger = logger;
        }

        // ========================================
        // VISTAS PRINCIPALES - FINANZAS
        // ========================================
        [HttpGet("contra-recibos")]
        public IActionResult VistaContraRecibos()
        {
            // Set before the branch so that both the admin view and the customer view receive it.
            ViewData["RolFinanzas"] = "Finanzas";
            // Internal users get the admin screen. Everyone else falls through to the customer
            // screen.
            if (User.EsInterno())
                return View("~/Modulos/Finanzas/Views/IndexAdmin.cshtml");

            // Cliente normal
            return View("~/Modulos/Finanzas/Views/IndexClientes.cshtml");
        }

        // Gated por MOD_PAGOS.
        [ModuloActivo("MOD_PAGOS")]
        [HttpGet("subir-comprobante")]
        public IActionResult VistaSubirComprobante(int? idCR = null)
        {
            ViewData["RolFinanzas"] = "Finanzas";
            // Null when idCR is absent from the query string. The view then opens with no receipt
            // preselected.
            ViewBag.PrecargaIdCR = idCR;
            return View("~/Modulos/Finanzas/Views/SubirComprobante.cshtml");
        }
        
        // ========================================
        // MÓDULO RECONCILIADOR (Interno)
        // ========================================
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ConsultarEstado.Conciliar", RolesAdicionales = "Finanzas")]
        [ModuloActivo("MOD_CONCILIAR_ESTADO", "MOD_FINANZAS", "MOD_FINANZAS_APP")]
        [HttpGet("/Finanzas/ConciliarEstado")]
        [NonAction] // la página Razor /Finanzas/ConciliarEstado sirve esta ruta
        public IActionResult ConciliarEstado()
        {
            return View("~/Modulos/Finanzas/Views/ConciliarEstado.cshtml");
        }
        
        // ========================================
        // MÓDULO FACTURAS BriteVex (REPS) - Interno
        // ========================================
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ConsultarEstado.Facturas", RolesAdicionales = "Finanzas")]
        [ModuloActivo("MOD_FACTURAS_CTPQ", "MOD_FINANZAS", "MOD_FINANZAS_APP")]
        [HttpGet("/Finanzas/FacturasBritevex")]
        [NonAction] // la página Razor /Finanzas/FacturasBritevex sirve esta ruta
        public IActionResult FacturasBritevex()
        {
            return View("~/Modulos/Finanzas/Views/FacturasBritevex.cshtml");
        }

        [Authorize(Policy = "Interno")]
        [RequiresPermission("ConsultarEstado.*", RolesAdicionales = "Finanzas")]
        [RequiresModule("MOD_FINANZAS", "MOD_FINANCIERO")]
        [HttpGet("/Finanzas/RepsBritevex")]
        [NonAction] // la página Razor /Finanzas/RepsBritevex sirve esta ruta
        public IActionResult RepsBritevex()
        {
            return View("~/Modulos/Finanzas/Views/RepsBritevex.cshtml");
        }

        // ========================================
        // MÓDULO CONSULTAR ESTADO (Interno - Vista Financiante)
        // ========================================
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ConsultarEstado.Historial", RolesAdicionales = "Finanzas")]
        [ModuloActivo("MOD_CONSULTARESTADO", "MOD_FINANZAS", "MOD_FINANZAS_APP")]
        [HttpGet("/Finanzas/ConsultarEstado")]
        public async Task<IActionResult> ConsultarEstado(
            DateTime? FechaInicio, DateTime? FechaFin,
            string? Busqueda, string? TipoFiltro, decimal SaldoInicial = 0)
        {
            // El periodo se resuelve aquí para que la vista lo reciba en el modelo.
            var (desde, hasta) = Periodo(ref FechaInicio, ref FechaFin, DateTime.Today);
            // The connection is disposed when the action returns, after the history query
            // completes.
            using var conn = new SqlConnection(_company.ConnectionString);
            var movs = await ObtenerHistorialMovimientosAsync(
                conn,
                desde,
                hasta,
                Busqueda,
                TipoFiltro);
            // The model stores the resolved balance, not the raw query value, which defaults to 0
            // when omitted.
            var saldoInicialEfectivo = ResolverSaldoInicial(SaldoInicial, movs);
            // FechaInicio and FechaFin were passed by ref to Periodo, so the model gets the dates
            // as resolved there rather than possibly null inputs.
            var modelo = new HistorialBancarioVista
            {
                Movimientos = movs,
                FechaInicio = FechaInicio,
                FechaFin = FechaFin,
                Busqueda = Busqueda,
                TipoFiltro = TipoFiltro,
                SaldoInicial = saldoInicialEfectivo,
                TotalCargos = SumaCargos(movs),
                TotalAbonos = SumaAbonos(movs),
            };
            // Closing balance is the initial balance plus credits minus debits. For example, 1,000
            // + 500 − 200 gives 1,300.
            modelo.TotalNeto = saldoInicialEfectivo + modelo.TotalAbonos - modelo.TotalCargos;
            return View("~/Modulos/Finanzas/Views/ConsultarEstado.cshtml", modelo);
        }
        
        // ========================================
        // SUBIR ESTADO BANCARIO (Interno)
        // ========================================
        [Authorize(Policy = "Interno")]
        [RequiresPermission("SubirEstado")]
        [ModuloActivo("MOD_SUBIRESTADO", "MOD_FINANZAS", "MOD_FINANZAS_APP")]
        [HttpGet("/Finanzas/SubirEstado")]
        public IActionResult SubirEstado()
        {
            return View("~/Modulos/Finanzas/Views/SubirEstado.cshtml", new CargaEstadoBancoVista());
        }

        /// <summary>
        /// This POST shares the GET route. It caps the request body at 10,485,760 bytes (10 × 1024
        /// × 1024) and rejects posts without a valid antiforgery token.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("SubirEstado")]
        [ModuloActivo("MOD_SUBIRESTADO", "MOD_FINANZAS", "MOD_FINANZAS_APP")]
        [RequestSizeLimit(10_485_760)]
        [ValidateAntiForgeryToken]
        [HttpPost("/Finanzas/SubirEstado")]
        public async Task<IActionResult> SubirEstado(IFormFile? ArchivoExcel)
        {
            var modelo = new CargaEstadoBancoVista { ArchivoExcel = ArchivoExcel };
            // A missing file is checked as a null name with length 0. Any non-null message stops
            // the upload before the file is opened.
            var msgValidacion = ValidarArchivo(ArchivoExcel?.FileName, ArchivoExcel?.Length ?? 0);
            if (msgValidacion != null) { modelo.Mensaje = msgValidacion; return View("~/Modulos/Finanzas/Views/SubirEstado.cshtml", modelo); }

            try
            {
                // Firma real del archivo: un xlsx debe ser un ZIP; si no, error claro antes de leerlo.
                using (var stream = ArchivoExcel!.OpenReadStream())
                {
                    var firma = new byte[4];
                    // Files shorter than four bytes are rejected the same way as files with the
                    // wrong signature.
                    if (await stream.ReadAsync(firma, 0, 4) < 4 || !EsZipSignature(firma))
                    {
                        modelo.Mensaje = MensajeXlsxEnmascarado;
                        return View("~/Modulos/Finanzas/Views/SubirEstado.cshtml", modelo);
                    }
                    // Rewinds past the four signature bytes. Without it, the reader would start
                    // mid-file.
                    stream.Position = 0;

                    modelo.FilasLeidas = LeerEstadoCuenta(stream);
                    modelo.TotalCargos = SumaCargos(modelo.FilasLeidas);
                    modelo.TotalAbonos = SumaAbonos(modelo.FilasLeidas);
                    // An empty sheet shows a message and never touches the database.
                    if (modelo.FilasLeidas.Count <= 0)
                    {
                        modelo.Mensaje = MensajeSinMovimientos;
                    }
                    else
                    {
                        // Rows are stamped with UsuarioImportacion when the identity has no name,
                        // while the insert call below falls back to "SISTEMA" instead.
                        var usuarioCarga = User.Identity?.Name ?? UsuarioImportacion;
                        var movsNuevos = modelo.FilasLeidas.Select(r => CrearMovimientoNuevo(r, usuarioCarga)).ToList();
                        var total = modelo.FilasLeidas.Count;
                        using (var conn = new SqlConnection(_company.ConnectionString))
                        {
                            // The callback builds progress text from the file name, the total row
                            // count and the rows inserted so far. The returned count can differ
                            // from the total, and both go into the result message.
                            var insertados = await InsertarMovimientosEnBloquesAsync(
                                conn, movsNuevos,
                                ins => TextoProgreso(ArchivoExcel!.FileName, total, ins),
                                User.Identity?.Name ?? "SISTEMA",
                                HttpContext.Connection.RemoteIpAddress?.ToString() ?? "");
                            // Success is flagged only after every block insert has returned
                            // without throwing.
                            modelo.EsExito = true;
                            modelo.Mensaje = MensajeCargaOk(total, insertados);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                modelo.EsExito = false;
                // A non-null result means the exception is a recognized kind. It is logged as a
                // warning with only its type name, and its prepared message is shown. Any other
                // exception is logged in full and the user sees the generic message.
                var lenas = PrepararLenasSiAplica(ex);
                if (lenas != null)
                    _logger.LogWarning(MensajeExcepcionControlada, ex.GetType().Name);
                else
                    _logger.LogError(ex, MensajeExcepcionImportacion);
                modelo.Mensaje = lenas ?? MensajeExcepcionGenerica;
            }
            // All paths that reach here re-render the upload view with the same model, carrying
            // the rows read, the totals and the message.
            return View("~/Modulos/Finanzas/Views/SubirEstado.cshtml", modelo);
        }
    }
}
