/*
 * Serves an anonymous ticket chat. Every action first resolves the link token through the chat
 * service and answers 404 when no context comes back, so the token is the only credential. The
 * page action renders the conversation. The messages action returns the messages after a given id,
 * plus the highest id seen, so the page can poll incrementally. The send action stores a trimmed
 * customer reply unless the ticket is closed.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    [Route("Crm/TicketChat")]
    [AllowAnonymous]
    [ModuloActivo("MOD_CRM")]
    public class TicketChatController : Controller
    {
        private readonly ITicketChatService _chat;
        public TicketChatController(ITicketChatService chat)
        {
            _chat = chat;
        }

        // GET /Crm/TicketChat/{token}
        [HttpGet("{token}")]
        public async Task<IActionResult> Chat(string token)
        {
            var ctx = await _chat.ValidarTokenAsync(token);
            if (ctx == null) return NotFound();
            ViewData["Empresa"] = string.Format("Ticket {0}", ctx.Folio);
            ViewBag.Token = token;
            return View("Chat", ctx);
        }

        // GET /Crm/TicketChat/{token}/mensajes?desde=0
        [HttpGet("{token}/mensajes")]
        public async Task<IActionResult> Mensajes(string token, [FromQuery] int desde = 0)
        {
            var ctx = await _chat.ValidarTokenAsync(token);
            if (ctx == null) return NotFound();
            // Materialized once so the projection and the Max below read the same list.
            var msgs = (await _chat.MensajesPublicosAsync(ctx.IdTicket, desde)).ToList();
            var cliente = ctx.ClienteNombre ?? "";
            // A sender counts as the customer when it equals the customer's name ignoring case, or
            // is literally "Cliente". For example, customer "Ana" with sender "ANA" gives true.
            // Every other sender is shown as staff.
            var items = msgs.Select(m => new
            {
                id = m.IdMensaje,
                remitente = m.Remitente,
                cuerpo = m.Cuerpo,
                fecha = m.FechaCreacion,
                esCliente = string.Equals(m.Remitente, cliente, StringComparison.OrdinalIgnoreCase)
                         || string.Equals(m.Remitente, "Cliente", StringComparison.OrdinalIgnoreCase),
            });
            // With no new messages, desde is echoed back. A poll with desde=7 that finds nothing
            // returns maxId 7, and the next poll asks from 7 again.
            var maximo = msgs.Count > 0 ? msgs.Max(m => m.IdMensaje) : desde;
            return Json(new { ok = true, cerrado = ctx.Cerrado, estado = ctx.Estado, estadoTexto = Servicios.HelpDesk.TicketEstados.TextoCliente(ctx.Estado), maxId = maximo, mensajes = items });
        }

        public class EnviarReq { public string Cuerpo { get; set; } }

        // POST /Crm/TicketChat/{token}/enviar
        [HttpPost("{token}/enviar")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
        [IgnoreAntiforgeryToken] // portal publico: sin login ni cookie; el token del enlace es la auth
        public async Task<IActionResult> Enviar(string token, [FromBody] EnviarReq req)
        {
            var ctx = await _chat.ValidarTokenAsync(token);
            if (ctx == null) return NotFound();
            // The closed check runs before body validation, so a closed ticket answers 409 even
            // for an empty body.
            if (ctx.Cerrado) return StatusCode(409, new { ok = false, error = "Ticket cerrado" });
            // A missing request or body becomes empty, and whitespace-only text trims to empty, so
            // both get 400.
            var cuerpo = (req?.Cuerpo ?? "").Trim();
            if (cuerpo.Length == 0) return BadRequest(new { ok = false, error = "Mensaje vacío" });
            var id = await _chat.AgregarMensajeClienteAsync(ctx.IdTicket, cuerpo);
            // A null id from the service also gives 409, told apart from the closed case only by
            // its error text.
            if (id == null) return StatusCode(409, new { ok = false, error = "No se pudo guardar el mensaje" });
            return Json(new { ok = true, id });
        }
    }
}
