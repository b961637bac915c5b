/*
 * Serves the sales pages under api/EnlaceComercialPro and returns active customers as JSON. Each
 * page action reads the caller's role through Rol, treats a role starting with the customer role's
 * description as a customer, and then picks a Razor view and fills ViewData. The customer list
 * opens its own SQL connection on each call.
 */
using System;
using System.Linq;
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class VentasPageController : Controller
    {
        private readonly ICompanyContext _companyContext;

        public VentasPageController(ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }
        /// <summary>
        /// Only the first role claim is used, and a missing claim becomes an empty string, so the
        /// StartsWith checks never run on null.
        /// </summary>
        private string Rol() => User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";

        [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
        [HttpGet("portal-pedidos")]
        public IActionResult VistaPedidos(bool seguimiento = false)
        {
            // These headers stop browsers and proxies from serving a stored copy of this
            // role-dependent page.
            Response.Headers["Cache-Control"] = "no-cache, no-store, must-revalidate";
            Response.Headers["Pragma"] = "no-cache";

            bool esInterno = !Rol().StartsWith(RolValor.Cliente.GetDescription());
            ViewData["ModuloActivo"] = "VENTAS";

            // Internal users always get the portal. Customers get it only with seguimiento=true,
            // in tracking mode. A customer with seguimiento=false gets the order-entry view.
            if (esInterno || seguimiento)
            {
                // EsInterno goes to the view as the string "true" or "false", while
                // EsModoSeguimiento is a bool.
                ViewData["EsInterno"] = esInterno ? "true" : "false";
                ViewData["EsModoSeguimiento"] = !esInterno;
                return View("~/Modulos/Pedidos/Views/VentasPage/PortalPedidos.cshtml");
            }

            return View("~/Modulos/Ventas/Views/VentasPage/_PedidoCliente.cshtml");
        }

        [HttpGet("asistente-pedido-cliente")]
        public IActionResult VistaAsistentePedidoCliente()
        {
            if (!Rol().StartsWith(RolValor.Cliente.GetDescription()))
                return Forbid();
            ViewData["ModuloActivo"] = "VENTAS";
            ViewData["EsInterno"] = "false";
            ViewData["EsAsistenteChat"] = true;
            // Without a customer key, GetValueOrDefault supplies the type's default value.
            ViewData["ClienteClaveUsuario"] = User.TryGetClienteClaveId().GetValueOrDefault();
            return View("~/Modulos/Pedidos/Views/VentasPage/AsistenteChat.cshtml");
        }

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Pedidos.Generar")]
        [HttpGet("generar-pedido-admin")]
        public IActionResult VistaGenerarPedidoAdmin(
         [FromQuery] string? prospectoId   = null,
         [FromQuery] string? prospectoNombre = null)
        {
            // On top of the Interno policy, any role starting with the customer description is
            // refused.
            if (Rol().StartsWith(RolValor.Cliente.GetDescription()))
                return Forbid();
            ViewData["ModuloActivo"] = "VENTAS";
            // ProspectoPrecargado is always set, even when empty; ProspectoId and ProspectoName
            // exist only when an id is given.
            ViewData["ProspectoPrecargado"] = prospectoId ?? "";
            if (!string.IsNullOrEmpty(prospectoId))
            {
                ViewData["ProspectoId"]     = prospectoId;
                ViewData["ProspectoNombre"] = prospectoNombre ?? "";
            }
            return View("~/Modulos/Ventas/Views/VentasPage/_PedidoCliente.cshtml");
        }


        [RequiresPermission("Pedidos.*", "Clientes")]
        [HttpGet("clientes-lista-basica")]
        public async Task<IActionResult> ClientesListaBasica()
        {
            if (!User.HasAccesoCliente()) return Forbid();

            try
            {
                await using var conn = new SqlConnection(_companyContext.ConnectionString);
                // A null Catalogado or Baja counts as 0, so only customers explicitly catalogued
                // and not removed are returned, ordered by name.
                var rows = await conn.QueryAsync(@"
                    SELECT ClienteClave, Cliente, CfdiClaveUsoSugerido
                    FROM CtesAlleVik
                    WHERE ISNULL(Catalogado, 0) = 1
                      AND ISNULL(Baja, 0) = 0
                    ORDER BY Cliente");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                // Failures are logged, and the caller gets a generic 500 message without exception
                // details.
                HttpContext.LogSystemError(ex, nameof(VentasPageController), nameof(ClientesListaBasica));
                return StatusCode(500, new { error = "Error al cargar clientes" });
            }
        }
    }
}
