/*
 * Serves the per-customer price list module: an HTML page plus JSON endpoints that call stored
 * procedures through SqlHelper and ListaPreciosDb. Every endpoint uses the current company's
 * connection string. Every endpoint also needs the "ListaPrecios" permission, and all of them
 * except the page and the action recorder further require the "Administrador" role claim,
 * answering Forbid otherwise. Database failures are logged and turned into a fixed 500 body, so no
 * exception text reaches the client. The action recorder takes the branch from the caller's role,
 * then reads the client IP before writing the log entry.
 */
using System.Security.Claims;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    /// <summary>Backend del módulo Lista de Precios (Comercial/Ventas): vista del módulo,
    /// catálogo de precios por cliente ("quién tiene qué precio"), clientes con lista
    /// asignada, bitácora de la lista y registro de acciones manuales sobre ella.
    /// La administración de listas queda reservada al rol administrador.</summary>
    [Authorize]
    [ApiController]
    [RequiresModule("MOD_LISTAPRECIOS", "MOD_COMERCIAL")]
    public class ListaPreciosController : Controller
    {
        private readonly ICompanyContext _companyContext;
        private readonly ILogger<ListaPreciosController> _logger;

        /// <summary>
        /// Read from the company context on every access rather than cached, so each call uses
        /// whatever connection string the context holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public ListaPreciosController(
            ICompanyContext companyContext,
            ILogger<ListaPreciosController> logger)
        {
            _companyContext = companyContext;
            _logger = logger;
        }

        // ─── Auth/scope ───────────────────────────────────────────────────────────

        private string Rol => User.Claims.FirstOrDefault(c => c.Type == "rolPrincipal")?.Value ?? "";

        /// <summary>
        /// A missing "rolPrincipal" claim yields an empty string, which never matches; the
        /// comparison ignores case, so "administrador" also passes.
        /// </summary>
        private bool EsRolAdminLista()
        {
            // Solo el rol "Administrador".
            return string.Equals(Rol, "Administrador", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>500 por handler + log, sin el mensaje de la excepción (regla del equipo).</summary>
        private IActionResult Error500(Exception ex)
        {
            _logger.LogError(ex, "[ListaPrecios] error en endpoint");
            // The body is always the same code, so callers cannot tell one failure from another;
            // the exception itself is kept only in the log.
            return StatusCode(500, new { error = "SqlErrorOccurred" });
        }

        // ─── Vista ────────────────────────────────────────────────────────────────

        [RequiresPermission(new[] { "ListaPrecios" })]
        [HttpGet("/api/EnlaceComercialPro/lista-precios")]
        public async Task<IActionResult> VistaListaPrecios()
        {
            // Set before the try so the menu marker is present even when rendering fails.
            ViewData["ActiveModule"] = "ListaPrecios";
            try
            {
                var html = await Modulos.Ventas.Views.ListaPrecios.ListaPrecios.RenderHtmlAsync(_connectionString);
                ViewData["HtmlContent"] = html;
            }
            catch (Exception ex)
            {
                // A rendering failure is only logged: the view is still returned, just without
                // HtmlContent.
                _logger.LogError(ex, "[ListaPrecios] RenderHtmlAsync falló");
            }
            // The same route serves two views, chosen by the caller's role.
            return View(EsRolAdminLista() ? "ListaAdmin" : "Lista");
        }

        // ─── Catálogo admin: productos del cliente + su lista ─────────────────────

        /// <summary>Productos con la lista efectiva del cliente + el texto resumen de su lista
        /// (<c>Usp_PV_ListaPreciosClienteResumen</c>, solo si se indica el cliente).
        /// Auth: rol administrador.</summary>
        [HttpGet("/api/EnlaceComercialPro/lista-precios-admin")]
        [RequiresPermission(new[] { "ListaPrecios" })]
        public async Task<IActionResult> GetListaPreciosAdmin([FromQuery] int? clienteId = null)
        {
            if (!EsRolAdminLista()) return Forbid();

            try
            {
                // A lifted comparison with null is false, so both a missing clienteId and zero or
                // negative values skip the summary query and use the placeholder text.
                string listaResumen = clienteId > 0
                    ? await ListaPreciosDb.ResumenClienteAsync(_connectionString, clienteId.Value)
                    : "(asignar para ver su lista)";
                // A missing clienteId is passed to the procedure as 0.
                var clientes = await SqlHelper.ExecAsync(_connectionString, "Usp_PV_ListaPreciosClienteSel", new
                {
                    ClienteId     = clienteId.GetValueOrDefault()
                });

                // Receives the procedure rows together with the summary text before both are
                // returned.
                ListaPreciosDb.EnriquecerResumen(clientes, listaResumen);
                // The fallback also covers a null summary coming back from ResumenClienteAsync.
                return Ok(new { productos = clientes, columnaCliente = listaResumen ?? "(asignar para ver su lista)" });
            }
            catch (Exception ex) { return Error500(ex); }
        }

        /// <summary>Registra una acción manual sobre la lista (quién/qué/IP) en la bitácora.
        /// La filial es la del cliente indicado para el administrador y la del usuario para
        /// los demás.</summary>
        [HttpPost("/api/EnlaceComercialPro/registrar-accion-lista")]
        [RequiresPermission(new[] { "ListaPrecios" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> RegistrarAccionLista([FromBody] AccionListaReq req)
        {
            // A null body also lands here, because req?.Accion is then null; past this check req
            // and Accion are therefore known to be non-null.
            if (req?.Accion != "EditarManual")
                return BadRequest(new { error = "SqlErrorOccurred" });

            try
            {
                // For administrators the filial comes from the request's ClienteId (0 if absent);
                // for others it is parsed from the "filial" claim, and a non-numeric claim makes
                // int.Parse throw, ending in the 500 handler.
                int filial = EsRolAdminLista()
                    ? (req?.ClienteId ?? 0)
                    : int.Parse(User.Claims.FirstOrDefault(c => c.Type == "filial")?.Value ?? "0");

                // Starts from the socket's remote address, which may be null.
                string? ip = HttpContext?.Connection?.RemoteIpAddress?.ToString();
                var headerIp = Request.Headers["X-Forwarded-For"];
                // When the forwarding header is present, its first comma-separated entry replaces
                // the socket address, e.g. "a, b" gives "a".
                if (!string.IsNullOrEmpty(headerIp)) ip = headerIp.ToString().Split(',')[0].Trim();

                await ListaPreciosDb.RegistrarMovimientoManualAsync(
                    _connectionString, filial, req.Accion!, User.Identity?.Name ?? "unknown", ip);
                return Ok(new { success = true });
            }
            catch (Exception ex) { return Error500(ex); }
        }

        /// <summary>Clientes ya registrados en la lista ("tienen asignada ya la lista") — para
        /// el botón "Ver clientes" del panel. Devuelve la lista de clientes tal cual.
        /// Auth: rol administrador.</summary>
        [HttpGet("/api/EnlaceComercialPro/clientes-lista-precios")]
        [RequiresPermission(new[] { "ListaPrecios" })]
        public async Task<IActionResult> GetClientesListaPrecios()
        {
            if (!EsRolAdminLista()) return Forbid();
            try
            {
                // Rows are returned exactly as the procedure yields them, with no shaping.
                var list = await SqlHelper.ExecAsync(_connectionString, "Usp_PV_ClienteListaPreciosSel");
                return Ok(list);
            }
            catch (Exception ex) { return Error500(ex); }
        }

        // ─── Log ──────────────────────────────────────────────────────────────────

        /// <summary>Bitácora de la lista ("controlar consumos"). Reutiliza
        /// <c>Usp_PV_LogListaPreciosSel</c>. Auth: rol administrador.</summary>
        [HttpGet("/api/EnlaceComercialPro/logs-lista-precios")]
        [RequiresPermission(new[] { "ListaPrecios" })]
        public async Task<IActionResult> GetLogsListaPrecios()
        {
            if (!EsRolAdminLista()) return Forbid();
            try
            {
                // Takes no parameters, so every log row the procedure returns is sent back.
                var list = await SqlHelper.ExecAsync(_connectionString, "Usp_PV_LogListaPreciosSel");
                return Ok(list);
            }
            catch (Exception ex) { return Error500(ex); }
        }
    }
}
