using System.Data;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

// Members the module pieces call and no piece declares, written from those callers. IdUsuario is carried
// from the SynoBex copy.
public partial class HelpDeskController
{
    private int IdUsuario()
    {
        if (int.TryParse(User.FindFirst("ID_USUARIO")?.Value, out var id) && id > 0) return id;
        var key = User.Identity?.Name ?? "sistema";
        unchecked
        {
            int hash = 0;
            foreach (var c in key) hash = hash * 1291 + c & 0x7fffffff;
            return 9_000_000 + (hash % 9_000_000);
        }
    }

    // Supervisors are the roles of the Crm.HelpDeskAdmin policy.
    private static bool EsSupervisor(ClaimsPrincipal u) => u.IsInRole("Admin") || u.IsInRole("SuperAdmin") || u.IsInRole("Gerente");

    // Passed as the repository's company filter (empOrigen).
    private string? EsAdmin() => HttpContext.EmpresaActivaCrm();
    private string? IsAdmin() => HttpContext.EmpresaActivaCrm();

    // Routing of a new unassigned ticket: the module's assignment by skill (CrearTicket fires the
    // ticket-created automation itself, so the routing service, which fires it too, is not called here).
    private Task RutearSiNoAsignadoAsync(int idTicket, string? asignadoA) => AutoAsignarPorSkillAsync(idTicket, asignadoA);

    // State of the ticket, date of its last message and number of messages.
    private static async Task<(string? Estado, DateTime? UltimoMensaje, int Mensajes)> CargarClienteAsync(IDbConnection conn, int idTicket)
        => await conn.QueryFirstOrDefaultAsync<(string? Estado, DateTime? UltimoMensaje, int Mensajes)>(
            @"SELECT t.Estado, MAX(m.FechaCreacion), COUNT(m.IdMensaje)
              FROM CrmTicket t LEFT JOIN CrmTicketMensaje m ON m.IdTicket = t.IdTicket
              WHERE t.IdTicket = @id GROUP BY t.Estado", new { id = idTicket });
}
