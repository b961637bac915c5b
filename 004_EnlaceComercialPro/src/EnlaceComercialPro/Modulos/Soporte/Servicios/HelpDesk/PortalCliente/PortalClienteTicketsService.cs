/*
 * Serves a signed-in client's view of support tickets, limited to the client's beid and the
 * company from ICompanyContext. Reads join CrmTicket to CompradorProspecto so that only tickets
 * whose prospect has that beid and company come back, and only non-internal messages are shown. A
 * reply is checked with PerteneceAsync, stored through the repository, and may then reopen the
 * ticket. New tickets resolve or create the client's prospect, get a fixed priority and channel,
 * and are then routed.
 */
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;

public class PortalClienteTicketsService : IPortalClienteTicketsService
{
    private readonly ICrmDbContext _db;
    private readonly IHelpDeskRepository _repo;
    private readonly ICompanyContext _company;
    private readonly ITicketRoutingService _routing;
    private readonly IProspectoResolverService _prospectos;

    public PortalClienteTicketsService(ICrmDbContext db, IHelpDeskRepository repo, ICompanyContext company, ITicketRoutingService routing, IProspectoResolverService prospectos) { _db = db; _repo = repo; _company = company; _routing = routing; _prospectos = prospectos; }

    public async Task<IReadOnlyList<ClienteTicketItem>> ListarAsync(long beid)
    {
        // A non-positive beid or an empty company returns an empty list without querying, so a
        // call without session or company sees nothing.
        if (beid <= 0) return Array.Empty<ClienteTicketItem>();
        var empresa = _company.EmpresaActual; if (string.IsNullOrWhiteSpace(empresa)) return Array.Empty<ClienteTicketItem>();
        using var conn = _db.OpenConnection();
        // UltimaRespuesta is the newest public message time and stays null when the ticket has no
        // non-internal messages.
        const string sql = @"SELECT t.IdTicket, t.Titulo, t.Estado, t.Prioridad, t.FechaCreacion,
            (SELECT MAX(FechaCreacion) FROM CrmTicketMensaje WHERE IdTicket=t.IdTicket AND Interno=0) AS UltimaRespuesta,
            t.Descripcion, t.SlaVencimiento, t.FechaCierre
            FROM CrmTicket t JOIN CompradorProspecto pr ON pr.IdProspecto=t.IdProspecto
            WHERE pr.BeId=@beid AND pr.Empresa=@emp ORDER BY t.FechaCreacion DESC";
        var rows = await conn.QueryAsync<ClienteTicketItem>(sql, new { beid, emp = empresa });
        return rows.ToList();
    }

    public async Task<ClienteTicketDetalle?> DetalleAsync(int idTicket, long beid)
    {
        if (beid <= 0) return null;
        var empresa = _company.EmpresaActual; if (string.IsNullOrWhiteSpace(empresa)) return null;
        using var conn = _db.OpenConnection();
        const string sqlT = @"SELECT t.IdTicket, t.Titulo, t.Estado, t.Prioridad, t.FechaCreacion,
            (SELECT MAX(FechaCreacion) FROM CrmTicketMensaje WHERE IdTicket=t.IdTicket AND Interno=0) AS UltimaRespuesta,
            t.Descripcion, t.SlaVencimiento, t.FechaCierre
            FROM CrmTicket t JOIN CompradorProspecto pr ON pr.IdProspecto=t.IdProspecto
            WHERE t.IdTicket=@id AND pr.BeId=@beid AND pr.Empresa=@emp";
        var t = await conn.QueryFirstOrDefaultAsync<ClienteTicketItem>(sqlT, new { id = idTicket, beid, emp = empresa });
        // Null covers both a missing ticket and one belonging to another client or company, so the
        // caller cannot tell them apart.
        if (t == null) return null;
        // This query filters only by ticket id, so it depends on the ownership-checked lookup
        // above having already returned null for foreign tickets. Ties on FechaCreacion are
        // ordered by IdMensaje so the order stays stable.
        const string sqlM = @"SELECT IdMensaje, Remitente, Canal, Cuerpo, FechaCreacion
            FROM CrmTicketMensaje WHERE IdTicket=@id AND Interno=0 ORDER BY FechaCreacion ASC, IdMensaje ASC";
        var msgs = (await conn.QueryAsync<ClienteMensajeItem>(sqlM, new { id = idTicket })).ToList();
        return new ClienteTicketDetalle { Ticket = t, Mensajes = msgs };
    }

    public async Task<bool> ResponderAsync(int idTicket, long beid, string? cuerpo, string? remitente)
    {
        // Blank bodies are rejected before any database work, and the stored body is trimmed.
        if (beid <= 0 || string.IsNullOrWhiteSpace(cuerpo)) return false;
        if (!await PerteneceAsync(idTicket, beid)) return false;
        var ok = await _repo.AgregarMensajeAsync(idTicket, new NuevoMensajeRequest { Cuerpo = cuerpo.Trim(), Interno = false }, remitente, esClienteExterno: true);
        if (!ok) return false;
        // el cliente respondio: si estaba pendiente de cliente, el ticket vuelve a abierto
        try
        {
            using var conn = _db.OpenConnection();
            // Besides pendiente_cliente, resuelto and cerrado also return to abierto, compared
            // case-insensitively; any other state is left unchanged.
            var est = await conn.ExecuteScalarAsync<string>("SELECT Estado FROM CrmTicket WHERE IdTicket=@id", new { id = idTicket });
            if (string.Equals(est, "pendiente_cliente", StringComparison.OrdinalIgnoreCase) || string.Equals(est, "resuelto", StringComparison.OrdinalIgnoreCase) || string.Equals(est, "cerrado", StringComparison.OrdinalIgnoreCase))
                await _repo.CambiarEstadoAsync(idTicket, "abierto", remitente);
        }
        catch { }
        // Returns true once the message is stored, because any exception during reopening is
        // caught and ignored.
        return true;
    }

    public async Task<int> CrearAsync(long beid, string titulo, string? descripcion, string? remitente, string? nombreCliente, string? correo, string? telefono)
    {
        // Unlike the read methods, an invalid beid throws instead of returning an empty result.
        if (beid <= 0) throw new InvalidOperationException("sesion invalida");
        // Throws when no company is set; otherwise finds or creates the prospect for this beid in
        // that company.
        int prospecto = await ResolverProspectoAsync(beid, nombreCliente, correo, telefono);
        int id = await _repo.CrearTicketAsync(new CrearTicketRequest
        {
            IdProspecto = prospecto, Titulo = (titulo ?? "").Trim(),
            Descripcion = (descripcion ?? "").Trim(), Prioridad = "media", Canal = "portal",
            ContactoReporto = remitente, ContactoCorreo = correo, ContactoTelefono = telefono
        }, remitente);
        // Routing runs after the ticket exists; if it throws, the ticket stays created but its id
        // is not returned.
        await _routing.RutearNuevoAsync(id, new Dictionary<string, object?> { ["Canal"] = "portal" });
        return id;
    }

    private async Task<bool> PerteneceAsync(int idTicket, long beid)
    {
        var empresa = _company.EmpresaActual; if (string.IsNullOrWhiteSpace(empresa)) return false;
        using var conn = _db.OpenConnection();
        // EXISTS yields a 1 or 0 bit, so the result is true only when the ticket's prospect has
        // this beid and the current company.
        const string sql = @"SELECT CAST(CASE WHEN EXISTS(SELECT 1 FROM CrmTicket t JOIN CompradorProspecto pr ON pr.IdProspecto=t.IdProspecto WHERE t.IdTicket=@id AND pr.BeId=@beid AND pr.Empresa=@emp) THEN 1 ELSE 0 END AS BIT)";
        return await conn.ExecuteScalarAsync<int>(sql, new { id = idTicket, beid, emp = empresa }) == 1;
    }

    private async Task<int> ResolverProspectoAsync(long beid, string? nombreCliente, string? correo, string? telefono)
    {
        var empresa = _company.EmpresaActual; if (string.IsNullOrWhiteSpace(empresa)) throw new InvalidOperationException("portal no disponible en esta empresa");
        return await _prospectos.ObtenerOCrearClientePorBeidAsync(beid, empresa, nombreCliente, correo, telefono, "Portal");
    }
}
