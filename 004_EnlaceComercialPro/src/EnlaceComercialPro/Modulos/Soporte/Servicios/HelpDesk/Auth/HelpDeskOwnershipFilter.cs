/*
 * Guards any action whose route carries a ticket id. The access check applies to every caller, and
 * the ownership check is skipped only for support staff. Every refusal sets a 404 result and
 * returns without calling next, so the action never runs.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth
{
    /// <summary>
    /// IDOR check: restricts access to a Crm_HelpDesk_Ticket to its
    /// solicitante or its asignado agente — soporte bypasses the ownership part.
    /// When the ticket id is not in the route at all, the request passes through.
    /// </summary>
    public class HelpDeskOwnershipFilter : IAsyncActionFilter
    {
        private readonly IHelpDeskRepository _repo;
        public HelpDeskOwnershipFilter(IHelpDeskRepository repo) => _repo = repo;

        public async Task OnActionExecutionAsync(ActionExecutingContext ctx, ActionExecutionDelegate next)
        {
            var user = ctx.HttpContext.User;

            // 1) Determinar el ticket id: route value {id}.
            int? ticketId = null;
            // Only a route value named id that parses to a positive int counts. Zero, negative and
            // non-numeric values are treated as no id, so the request passes unchecked.
            if (ctx.RouteData.Values.TryGetValue("id", out var v) &&
                int.TryParse(v?.ToString(), out var fromRoute) && fromRoute > 0)
                ticketId = fromRoute;

            // Si no hay ticket id en la ruta, dejamos pasar.
            if (ticketId is null)
            {
                await next();
                return;
            }

            // 2) Ver si el usuario puede acceder al ticket.
            var acceso = await ctx.HttpContext.PuedeAccederTicketAsync(ticketId.Value);
            if (!acceso)
            {
                // Answering 404 rather than 403 keeps a refused caller from learning that the
                // ticket exists.
                ctx.Result = new NotFoundResult();
                return;
            }

            // 3) Verificar ownership: solicitante o agente asignado (soporte siempre pasa).
            if (!user.EsSoporte())
            {
                var dueno = await _repo.DuenoDeAsync(ticketId.Value);
                // A missing owner record is refused the same way as failed access.
                if (dueno is null)
                {
                    ctx.Result = new NotFoundResult();
                    return;
                }

                var usuarioActual = user.NombreUsuario();
                // Matching either the requester or the assigned agent is enough. Case is ignored,
                // so a user name that differs only in letter case still counts as the owner.
                var esOwner = string.Equals(dueno.Value.PermisoOrigen, usuarioActual, StringComparison.OrdinalIgnoreCase)
                              || string.Equals(dueno.Value.PermisoTipo, usuarioActual, StringComparison.OrdinalIgnoreCase);

                if (!esOwner)
                {
                    ctx.Result = new NotFoundResult();
                    return;
                }
            }

            await next();
        }
    }
}
