/*
 * Serves a supplier management page and three JSON endpoints under api/EnlaceComercialPro, each
 * requiring authorization, the Interno policy and the Proveedores permission. Saving passes the
 * raw JSON body to the injected service and relays its answer, while the balance and list
 * endpoints call static service methods with the current company's connection string. Failures
 * become a logged generic 500, except for balances, which fall back to an all-zero summary.
 */
using System.Net.Http.Json;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class ProveedoresSdkController(
        ICompanyContext companyContext,
        ProveedoresSdkServicio svc,
        ILogger<ProveedoresSdkController> logger) : Controller
    {
        private readonly ICompanyContext _companyContext = companyContext;
        private readonly ProveedoresSdkServicio _svc = svc;
        private readonly ILogger<ProveedoresSdkController> _logger = logger;

        /// <summary>
        /// Evaluated on every access, so each call uses the connection string the company context
        /// holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        private IActionResult Error500(Exception ex)
        {
            _logger.LogError(ex, "ProveedoresSDK error");
            // The client only ever gets this fixed message, and the exception details go to the
            // log alone.
            return StatusCode(500, new { success = false, message = "Error interno procesando la solicitud." });
        }

        // --- Vista ---
        [RequiresPermission("Proveedores")]
        [HttpGet("proveedores-sdk")]
        [Authorize(Policy = "Interno")]
        public IActionResult ProveedoresSDK()
        {
            ViewData["ActiveSidebar"] = "ProveedoresSDK";
            ViewData["ActiveSidebarModule"] = "compras";
            return View("~/Views/EnlaceComercialPro/ProveedoresSDK.cshtml");
        }

        // --- API: Guardar Proveedor ---
        [HttpPost("proveedores-sdk/guardar")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Proveedores")]
        public async Task<IActionResult> GuardarProveedorSDK([FromBody] JsonElement data)
        {
            try
            {
                var resp = await _svc.GuardarAsync(data);

                // When the service returns no JSON text, its status code and body are passed
                // through as they are. Otherwise the JSON string is written out unchanged, without
                // being serialized again.
                if (resp.Json is null)
                {
                    return StatusCode(resp.Estado, resp.Cuerpo);
                }

                return Content(resp.Json, "application/json");
            }
            catch (Exception ex)
            {
                return Error500(ex);
            }
        }

        // --- API: Saldos mensuales CxP del proveedor ---
        [HttpGet("proveedores-sdk/saldos/{proveedorId}")]
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Proveedores")]
        public async Task<IActionResult> GetSaldosProveedor(int proveedorId, [FromQuery] int mes, [FromQuery] int anio)
        {
            // This all-zero summary is returned both when the query yields null and when it
            // throws, so the caller gets status 200 either way.
            var data = new { comprasMes = 0, comprasAnio = 0, pagosMes = 0, pagosAnio = 0, saldoActual = 0 };
            try
            {
                return Ok(await Datos.ProveedoresSdkDatos.SaldosAsync(_connectionString, proveedorId, mes, anio) ?? data);
            }
            catch
            {
                return Ok(data);
            }
        }

        // --- API: Lista de proveedores ---
        [HttpGet("proveedores-sdk/lista")]
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Proveedores")]
        public async Task<IActionResult> GetProveedoresSDK()
        {
            try
            {
                // Catalogue 3 is requested through the static method rather than the injected
                // service instance.
                var proveedores = await Datos.ProveedoresSdkDatos.ListaAsync(_connectionString);
                return Ok(proveedores);
            }
            catch (Exception ex)
            {
                return Error500(ex);
            }
        }
    }
}
