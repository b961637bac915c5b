/*
 * Returns the Razor screens of the personnel panel under the api/EnlaceComercialPro prefix, and
 * each action pairs a view with a menu key through Pantalla. The class requires an authenticated
 * user, and every action adds the Interno policy, its own permission list and the
 * MOD_EMPLEADOS/MOD_RRHH_GRP module attribute. The expediente index and ficha share one menu key,
 * and the two attendance routes share one view.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    // Pantallas del Panel Personal; el API está en PersonalController.
    [Route("api/EnlaceComercialPro")]
    [Authorize]
    public class PersonalPageController : Controller
    {
        /// <summary>
        /// Stores the menu key in ViewData and sends no-store, so every screen is fetched fresh
        /// instead of from cache.
        /// </summary>
        private IActionResult Pantalla(string vista, string menu)
        {
            ViewData["MenuActive"] = menu;
            Response.Headers["Cache-Control"] = "no-store";
            return View(vista);
        }

        // ── Empleados: alta (índice) y ficha completa de un empleado ──

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("empleados")]
        public IActionResult VistaEmpleados() => Pantalla("Empleados", "Empleados");

        // Índice de expedientes; con ?id= entra la ficha de ese empleado.
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("expedientes-personal")]
        public IActionResult VistaExpedientesPersonal([FromQuery] int? id)
        {
            // A null, zero or negative id falls through to the index; only a positive id redirects
            // to the ficha route.
            if (id is > 0)
            {
                // Any tab value becomes tab=documentos, and nuevo is kept only alongside tab:
                // ?id=7&tab=x&nuevo=1 redirects to
                // /api/EnlaceComercialPro/expedientes-personal/7?tab=documentos&nuevo=1, while
                // ?id=7&nuevo=1 gives the same path with no query.
                var tab = Request.Query.ContainsKey("tab")
                    ? "?tab=documentos" + (Request.Query.ContainsKey("nuevo") ? "&nuevo=1" : "")
                    : "";
                // The prefix is written out in full, so changing the class route means changing it
                // here too.
                return Redirect($"/api/EnlaceComercialPro/expedientes-personal/{id.Value}{tab}");
            }
            return Pantalla("ExpedientesPersonal", "ExpedientesPersonal");
        }

        /// <summary>
        /// The dashboard lists every personnel permission, from expedientes through to attendance
        /// settings.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Expedientes", "Empleados.Alta", "Empleados.Asistencia", "Empleados.AsistenciaConfig")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("tablero-personal")]
        public IActionResult VistaTableroPersonal() => Pantalla("TableroPersonal", "TableroPersonal");

        // Ficha completa de un empleado (expediente RH).
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("expedientes-personal/{id:int}")]
        public IActionResult VistaExpedienteFicha(int id)
        {
            // The int route constraint keeps non-numeric ids from reaching this action; the id
            // reaches the view only through ViewData.
            ViewData["ExpedienteIdPersonal"] = id;
            return Pantalla("ExpedientesPersonalFicha", "ExpedientesPersonal");
        }

        // ── Personal: centros (REPSE) y sincronía ──

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Centros")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("centros-trabajo")]
        public IActionResult VistaCentrosTrabajo() => Pantalla("CentrosTrabajo", "CentrosTrabajo");

        /// <summary>
        /// REPSE accepts either the centres permission or the expedientes one, alongside Nomina.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Centros", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("repse")]
        public IActionResult VistaRepse() => Pantalla("Repse", "Repse");

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Expedientes", "Empleados.Centros")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("sincronia-personal")]
        public IActionResult VistaSincroniaPersonal() => Pantalla("SincroniaPersonal", "SincroniaPersonal");

        /// <summary>
        /// This screen reuses the ExpedientesPersonal menu key rather than having one of its own.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("sincronizacion-britevex")]
        public IActionResult VistaSincronizacionBritevex() => Pantalla("SincronizacionBritevex", "ExpedientesPersonal");

        // ── Personal: asistencia ──

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("asistencia")]
        public IActionResult VistaAsistencia() => Pantalla("Asistencia", "Asistencia");

        // Configuración de asistencia: usa la misma vista que Asistencia.
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("asistencia-configuracion")]
        public IActionResult VistaAsistenciaConfig()
        {
            // The back link is a literal path that must match the attendance route.
            ViewData["AsistenciaVolver"] = "/api/EnlaceComercialPro/asistencia";
            // It renders the same Asistencia view as VistaAsistencia; only the AsistenciaConfig
            // menu key and the back link differ.
            return Pantalla("Asistencia", "AsistenciaConfig");
        }

        // Aguinaldos y vacaciones.
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Prestaciones")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("aguinaldo-vacaciones")]
        public IActionResult VistaPrestaciones() => Pantalla("Prestaciones", "Prestaciones");
    }
}
