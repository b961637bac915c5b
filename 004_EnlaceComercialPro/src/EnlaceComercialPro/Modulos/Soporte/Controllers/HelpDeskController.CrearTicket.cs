/*
 * Help desk web actions each call one injected service or repository and wrap the result in a JSON
 * envelope with an ok flag, turning any exception into a 500 with the same generic message. The
 * actions share the fields _cat, _csat, _repo and _polizaLic and the helper Usuario(), which
 * supplies the caller's user name for ownership checks and auditing. Ticket creation runs in a
 * fixed order: validate input, check ownership twice, pin the assignee to the caller, create the
 * ticket, acknowledge, route, notify internally, link related tickets, then fire the automation
 * trigger. Optional services injected as null skip their steps.
 */
using System;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contactos;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    // ── HelpDesk: Controlador web Mesa de Ayuda ──
    public partial class HelpDeskController : Controller
    {
        // Listar categorías del helpdesk (activas) — catálogo para UI
        private async Task<IActionResult> ListarCategorias()
        {
            // Exception details are never returned; the catch sends the same generic 500 envelope
            // used by every action here.
            try
            {
                // Rows are whatever the category service returns, passed through unchanged.
                var result = await _cat.ListarCategoriasAsync();
                return Ok(new { ok = true, rows = result });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }

        // Obtiene la configuración del cobro digital
        private async Task<IActionResult> GetCobroConfig(
            [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto.ICobroDirectoService svc)
        {
            try
            {
                var cfg = await svc.GetConfigAsync();
                // The config is flattened into top-level envelope fields instead of being nested.
                return Ok(new
                {
                    ok = true,
                    activo = cfg.Activo,
                    productId = cfg.ProductId,
                    codigo = cfg.Codigo,
                    nombre = cfg.Nombre,
                    precio = cfg.Precio,
                    iva = cfg.Iva
                });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }
 
        // Guarda la configuración del cobro digital
        [Microsoft.AspNetCore.Authorization.Authorize]
        [ValidateAntiForgeryToken]
        private async Task<IActionResult> SaveCobroConfig(
            [FromBody] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto.CobroDirectoConfig req,
            [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto.ICobroDirectoService svc)
        {
            // A body that is empty or fails to bind arrives as null and is rejected before any
            // rule runs.
            if (req == null) return BadRequest(new { ok = false, error = "Datos inválidos" });
            
            if (req.Activo)
            {
                // A product and a positive price are required only when the charge is active, so
                // an inactive config saves with no product or zero price. A ProductId of 0 counts
                // the same as null.
                if (req.ProductId == null || req.ProductId == 0)
                    return BadRequest(new { ok = false, error = "Debe seleccionar un producto del catálogo" });
                
                if (req.Precio <= 0)
                    return BadRequest(new { ok = false, error = "El precio debe ser mayor a 0" });
            }
            
            // IVA is a fraction checked whether or not the charge is active. Both bounds are
            // inclusive: 0.15 and 1 pass, while 15 or -0.01 fail.
            if (req.Iva < 0 || req.Iva > 1)
                return BadRequest(new { ok = false, error = "La tasa de IVA debe estar entre 0 y 1 (ej. 0.15)" });
            
            try
            {
                // The caller's user name goes to the service along with the config.
                await svc.GuardarConfigAsync(req, Usuario());
                return Ok(new { ok = true });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }

        // Aprobar CSAT desde la vista web del agente
        private async Task<IActionResult> AprobarCsatAgente(
            [FromRoute] int id)
        {
            // The role is checked in code, so a non-administrator gets a JSON 403 envelope.
            if (!User.IsInRole("Administrador"))
                return StatusCode(403, new { ok = false, error = "No tienes permisos" });
            try
            {
                var ok = await _csat.ConfirmarPorAgenteAsync(id, Usuario());
                // A false result from the service becomes a 400 with one fixed message, whatever
                // the cause.
                if (!ok) return BadRequest(new { ok = false, error = "No se pudo aprobar el CSAT" });
                return Ok(new { ok = true });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }

        [HttpPost("crear")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CrearTicket([FromBody] CrearTicketRequest req,
            [FromServices] IHelpDeskMailService? mail = null,
            [FromServices] IVinculosService? vinculos = null,
            [FromServices] IAutomationEngineService? engine = null) 
        {
            // Only IdProspecto (which must be positive) and a non-blank title are required. Both
            // ownership checks below answer 404 with the same text, so the response never tells a
            // missing client from a foreign one. For non-administrators, an assignee different
            // from the caller (after trimming, ignoring case) is replaced by the caller, while a
            // blank assignee is left blank for routing.
            if (req == null || req.IdProspecto <= 0 || string.IsNullOrWhiteSpace(req.Titulo))
                return BadRequest(new { ok = false, error = "IdProspecto y titulo son obligatorios." });
            // Ownership: el vendedor solo crea tickets sobre clientes propios
            if (!await _polizaLic.ProspectoPerteneceAsync(req.IdProspecto, Usuario()))
                return NotFound(new { ok = false, error = "El cliente no pertenece a tu cartera o no existe." });
            // Ownership defense-in-depth sobre el vínculo del prospecto con la cuenta del usuario.
            if (!await HttpContext.ValidarVinculoProspectoAsync(req.IdProspecto))
                return NotFound(new { ok = false, error = "El cliente no pertenece a tu cartera o no existe." });
            // No delegar a cuenta ajena: si vino asignado a otro usuario, queda el propio usuario (defensa en profundidad).
            if (!User.IsInRole("Administrador")
                && !string.IsNullOrWhiteSpace(req.AsignadoA)
                && !req.AsignadoA.Trim().Equals(Usuario(), StringComparison.OrdinalIgnoreCase))
                req.AsignadoA = Usuario();
            try
            {
                // Every step from here to the link loop can throw into the outer catch, which
                // answers 500 even when the ticket has already been created. Routing receives the
                // possibly rewritten AsignadoA and sits between the customer acknowledgment and
                // the internal notice.
                var id = await _repo.CrearTicketAsync(req, Usuario());
                // Correo "alta recibida" al cliente registrado
                if (mail != null) await mail.EnviarAcuseAltaAsync(id);
                // Auto-rutear si no vino asignado.
                await RutearSiNoAsignadoAsync(id, req.AsignadoA);
                // Aviso a Soporte Interno
                if (mail != null) await mail.EnviarAvisoNuevoTicketInternoAsync(id);
 
                // Registrar los tickets relacionados elegidos en el picker
                // "Asociar tickets existentes" como vínculo "relacionado", reusando el
                // servicio de vínculos. Tolerante a fallos: un vínculo que no se pueda
                // registrar no degrada la creación del ticket principal.
                if (vinculos != null && req.TicketsRelacionados != null)
                {
                    // Distinct collapses repeated ids. For example, [7, 7, 0, id] yields one
                    // attempt for 7, while 0 and the new ticket's own id are skipped below.
                    foreach (var relId in req.TicketsRelacionados.Distinct())
                    {
                        // Non-positive ids and self-links are dropped before the visibility check.
                        if (relId <= 0 || relId == id) continue;
                        // Un ticket que el usuario no puede ver se salta en silencio.
                        if (!await PuedeVerTicketAsync(relId)) continue;
                        // Each link has its own try, so one failed link neither stops the
                        // remaining links nor fails the request.
                        try { await vinculos.CrearAsync(id, relId, "relacionado", Usuario()); } catch { /* best-effort */ }
                    }
                }
 
                // Motor de automatizaciones: evento ticket_creado
                if (engine != null)
                {
                    try
                    {
                        // The payload carries the ticket fields under "ticket." keys plus the
                        // entity type and id. Null optional strings are sent as empty strings, so
                        // rules never see null for them.
                        await engine.EvaluarTriggerAsync(AutomationTriggerType.TicketCreated, new Dictionary<string, object?>
                        {
                            ["ticket.id"] = id,
                            ["ticket.id_prospecto"] = req.IdProspecto,
                            ["ticket.titulo"] = req.Titulo,
                            ["ticket.prioridad"] = req.Prioridad ?? "",
                            ["ticket.producto"] = req.Producto ?? "",
                            ["ticket.zona"] = req.Zona ?? "",
                            ["ticket.asignado_a"] = req.AsignadoA ?? "",
                            ["entityType"] = EntityType.Ticket,
                            ["entityId"] = id,
                        }, null, null);
                    }
                    catch { /* best-effort */ }
                }
 
                // idTicket is returned once the best-effort link and automation steps have
                // finished or failed silently.
                return Ok(new { ok = true, idTicket = id });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }
 
        // Listar contactos del prospecto (tab Contactos del modal).
        // Sin servicio de contactos registrado se devuelve una lista vacía.
        private async Task<IActionResult> ListarContactosTicket(
            [FromRoute] int idProspecto)
        {
            try
            {
                // The contacts service is resolved per request from the service provider. When it
                // is not registered, the action answers ok with an empty array instead of failing.
                var svc = HttpContext.RequestServices.GetService(typeof(IContactosService)) as IContactosService;
                if (svc == null)
                    return Ok(new { ok = true, rows = new object[0] });

                // Contacts are filtered by prospect and current user, with the first two arguments
                // passed as null.
                var contactos = await svc.ListarAsync(null, null, idProspecto, Usuario());
                return Ok(new { ok = true, rows = contactos });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }

        // Invitación CSAT del ticket
        private async Task<IActionResult> ObtenerCsatTicket(
            [FromRoute] int id)
        {
            try
            {
                if (!await PuedeVerTicketAsync(id)) return Forbid();
                // This action has no 404 branch: whatever the service returns is passed through
                // unchanged under invitacion, with ok true.
                var invitacion = await _csat.ObtenerPorTicketAsync(id);
                return Ok(new { ok = true, invitacion });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "Error temporal, intente de nuevo" });
            }
        }
    }
}
