/*
 * Read-only endpoints for the payroll company currently selected in the tenant context. Index only
 * renders the page. Each data action first rejects the request with 400 and the shared error
 * message when no company is resolved. It then builds a fresh connection from that company's
 * connection string and returns the TarjetasHistoricoDatos result as JSON.
 */
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Modelos.Tarjetas;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers
{
    /// <summary>
    /// These class-level attributes apply to every action, including the view-only Index.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [Route("nomina/historico")]
    [RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
    [RequiresPermission("Nomina.Historico", "Nomina.ImportarFit", "Nomina.ListaRaya")]
    public class CpqHistoricoController : Controller
    {
        private const string ERR_NO_SELECCION = "no hay empresa de nómina seleccionada";
        private readonly INominaCompanyContext _tenant;

        public CpqHistoricoController(INominaCompanyContext tenant)
        {
            _tenant = tenant;
        }

        /// <summary>
        /// This creates a new, unopened connection on each call from the tenant's connection
        /// string as configured. The calling action owns it and disposes it through await using.
        /// </summary>
        private SqlConnection Cpq() =>
            new SqlConnection(_tenant.ConnectionString);

        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["Title"] = "Histórico CPQ";
            return View("Historico");
        }

        [HttpGet("periodos")]
        public async Task<IActionResult> Periodos()
        {
            // The check comes before Cpq() so that no connection is built from an unresolved
            // tenant.
            if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
            await using var db = Cpq();
            return Json(await TarjetasHistoricoDatos.PeriodosSinImportarAsync(db, CpqPeriodo.ClasificacionDefault));
        }

        [HttpGet("recibos")]
        public async Task<IActionResult> Recibos(int id)
        {
            if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
            await using var db = Cpq();
            return Json(await TarjetasHistoricoDatos.RecibosPorPeriodoAsync(db, id, CpqPeriodo.ClasificacionDefault));
        }

        [HttpGet("recibo")]
        public async Task<IActionResult> Recibo(int id, string cod)
        {
            if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
            await using var db = Cpq();
            // id and cod are bound from the query string. A missing id arrives as 0 and a missing
            // cod as null, and both are passed on unchecked.
            return Json(await TarjetasHistoricoDatos.TarjetasPorReciboAsync(db, id, cod));
        }
    }
}
