/*
 * Maps a principal to a dashboard scope and, for client scope, the client id that scope is limited
 * to.
 */
using System.Security.Claims;
using EnlaceComercialPro.Data;

namespace EnlaceComercialPro.Services
{
    public static class DashboardScopeResolver
    {
        public enum Alcance { Global, Cliente, Denegado }

        public static (Alcance alcance, int clienteId) Resolver(ClaimsPrincipal? user)
        {
            if (user == null) return (Alcance.Denegado, 0);

            // Checked before the denial roles, so a user who is also in Facturacion or
            // SuperAdministrador still gets Cliente scope.
            if (user.IsInRole(Roles.Administrador) || user.IsInRole(Roles.RepresentanteLegal))
            {
                var idStr = user.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                // A missing or non-numeric ClienteId claim leaves cid at 0 rather than denying
                // access.
                int.TryParse(idStr, out var cid);
                return (Alcance.Cliente, cid);
            }

            if (user.IsInRole(Roles.Facturacion) || user.IsInRole(Roles.SuperAdministrador))
                return (Alcance.Denegado, 0);

            return (Alcance.Global, 0);
        }
    }
}
