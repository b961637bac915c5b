/*
 * Reads and writes help-desk tickets and their messages through Dapper, and each method opens its
 * own connection from the injected context and disposes it when it returns. Listing builds a WHERE
 * clause piece by piece from the filter, binding values as parameters, and the detail view loads
 * the ticket header and then its messages oldest first. Creating a ticket asks the per-client SLA
 * service for a deadline and falls back to fixed offsets by priority if that call throws. A status
 * change first settles the pause bookkeeping, so time spent waiting on the client pushes the SLA
 * deadline later, and then writes the new status and close date.
 */
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk;

public class HelpDeskRepository : IHelpDeskRepository
{
    private readonly ICrmDbContext _db;
    private readonly Sla.ISlaPorClienteService _sla;

    public HelpDeskRepository(ICrmDbContext db, Sla.ISlaPorClienteService sla)
    {
        _db = db;
        _sla = sla;
    }

    public async Task<IReadOnlyList<TicketListItem>> ListarAsync(TicketListFilter f)
    {
        using var c = _db.OpenConnection();
        var where = new List<string>();
        var p = new DynamicParameters();

        if (!string.IsNullOrWhiteSpace(f.Estado))
        {
            // ABIERTO and CERRADO are groups rather than stored values: the first matches every
            // status outside the three closing ones, and the second matches any of those three.
            // Any other value is compared exactly after upper-casing.
            if (f.Estado.Equals("ABIERTO", StringComparison.OrdinalIgnoreCase))
            {
                where.Add("t.Estado NOT IN ('CERRADO','CANCELADO','RESUELTO')");
            }
            else if (f.Estado.Equals("CERRADO", StringComparison.OrdinalIgnoreCase))
            {
                where.Add("t.Estado IN ('CERRADO','CANCELADO','RESUELTO')");
            }
            else
            {
                where.Add("t.Estado = @estado");
                p.Add("@estado", f.Estado.ToUpperInvariant());
            }
        }
        // Priority is upper-cased, so a filter of "alta" matches a stored ALTA.
        if (!string.IsNullOrWhiteSpace(f.Prioridad)) { where.Add("t.Prioridad = @prio"); p.Add("@prio", f.Prioridad.ToUpperInvariant()); }
        if (!string.IsNullOrWhiteSpace(f.AsignadoA))
        {
            // SIN_ASIGNAR selects unassigned tickets and treats NULL and an empty string alike.
            // Any other value is matched as given, with no case change.
            if (f.AsignadoA.Equals("SIN_ASIGNAR", StringComparison.OrdinalIgnoreCase))
                where.Add("(t.AsignadoA IS NULL OR t.AsignadoA = '')");
            else
            {
                where.Add("t.AsignadoA = @asig");
                p.Add("@asig", f.AsignadoA);
            }
        }
        if (!string.IsNullOrWhiteSpace(f.Texto))
        {
            where.Add("(t.Titulo LIKE @txt OR pr.Nombre LIKE @txt OR pr.Empresa LIKE @txt)");
            // Text is trimmed and wrapped in % so it matches anywhere in the title or in the
            // prospect's name or company. Because of the LEFT JOIN, a ticket without a prospect
            // can match only on its title.
            p.Add("@txt", $"%{f.Texto.Trim()}%");
        }

        // Conditions are joined with AND. With no filters the clause is empty and every ticket
        // qualifies.
        var clausulaWhere = where.Count > 0 ? "WHERE " + string.Join(" AND ", where) : "";
        // Limits outside 1..500 fall back to 100: 0 or 1000 give 100, while 250 stays 250.
        var limite = f.Limite > 0 && f.Limite <= 500 ? f.Limite : 100;
        p.Add("@limite", limite);

        var sql = $@"
                SELECT TOP (@limite)
                    t.IdTicket, t.IdProspecto, t.Titulo, t.Prioridad, t.Estado,
                    t.AsignadoA, t.FechaCreacion, t.FechaCierre, t.SLA_Vencimiento, t.CreadoPor,
                    ISNULL(t.Nivel, 1) AS Nivel,
                    pr.Nombre AS ProspectoNombre, pr.Empresa AS ProspectoEmpresa
                FROM ECRMP_HelpDesk_Tickets t
                LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                {clausulaWhere}
                ORDER BY t.FechaCreacion DESC";

        return (await c.QueryAsync<TicketListItem>(sql, p)).ToList();
    }

    public async Task<int> ContarAbiertosAsync()
    {
        using var c = _db.OpenConnection();
        // Uses the same three closing statuses as the ABIERTO list filter, so the count agrees
        // with that filter apart from its row limit.
        return await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM ECRMP_HelpDesk_Tickets WHERE Estado NOT IN ('CERRADO','CANCELADO','RESUELTO')");
    }

    public async Task<TicketDetalle?> GetDetalleAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        var header = await c.QueryFirstOrDefaultAsync<TicketHeader>(@"
                SELECT t.IdTicket, t.IdProspecto, t.Titulo, t.Descripcion, t.Prioridad, t.Estado,
                       t.AsignadoA, t.FechaCreacion, t.FechaCierre, t.SLA_Vencimiento, t.CreadoPor,
                       t.Producto, t.Zona, t.LinkSoporteRemoto, ISNULL(t.Nivel, 1) AS Nivel,
                       pr.Nombre AS ProspectoNombre, pr.Empresa AS ProspectoEmpresa,
                       pr.Correo AS ProspectoEmail, pr.Telefono AS ProspectoTelefono
                FROM ECRMP_HelpDesk_Tickets t
                LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                WHERE t.IdTicket = @id", new { id = idTicket });
        // An unknown id returns null without querying for messages.
        if (header == null) return null;

        var mensajes = await c.QueryAsync<MensajeRow>(@"
                SELECT IdMensaje, IdTicket, Remitente, Cuerpo, Interno, FechaCreacion
                FROM ECRMP_HelpDesk_Mensajes
                WHERE IdTicket = @id
                ORDER BY FechaCreacion ASC", new { id = idTicket });

        // Messages come back with their Interno flag as stored, and no filtering by that flag
        // happens here.
        return new TicketDetalle { Ticket = header, Mensajes = mensajes.ToList() };
    }

    public async Task<int> CrearTicketAsync(CrearTicketRequest req, string usuario)
    {
        using var c = _db.OpenConnection();

        // A missing priority defaults to MEDIA. The normalised value is passed to the SLA service
        // and is also the value stored.
        var prio = (req.Prioridad ?? "MEDIA").Trim().ToUpperInvariant();
        DateTime sla;
        try
        {
            var calc = await _sla.CalcularPorProspectoAsync(req.IdProspecto, prio);
            // The deadline is now plus the service's resolution minutes, so 240 minutes gives now
            // plus 4 hours. This uses the app server's local clock, while FechaCreacion comes from
            // the database's GETDATE().
            sla = DateTime.Now.AddMinutes(calc.MinutosResolucion);
        }
        catch
        {
            // Any exception from the SLA service lands here. The fallback gives CRITICA 4 hours,
            // ALTA or URGENTE 12 hours, MEDIA 48 hours and any other priority 5 days.
            sla = prio switch
            {
                "CRITICA" => DateTime.Now.AddHours(4),
                "ALTA" or "URGENTE" => DateTime.Now.AddHours(12),
                "MEDIA" => DateTime.Now.AddHours(48),
                _ => DateTime.Now.AddDays(5)
            };
        }

        // New tickets start as NUEVO. The same batch returns the new identity through
        // SCOPE_IDENTITY.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_Tickets
                    (IdProspecto, Titulo, Descripcion, Prioridad, Estado, AsignadoA, CreadoPor, FechaCreacion, SLA_Vencimiento,
                     Producto, Zona, LinkSoporteRemoto)
                VALUES
                    (@IdProspecto, @Titulo, @Descripcion, @Prioridad, 'NUEVO', @AsignadoA, @Usuario, GETDATE(), @Sla,
                     @Producto, @Zona, @LinkSoporteRemoto);
                SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new
            {
                req.IdProspecto,
                req.Titulo,
                req.Descripcion,
                Prioridad = prio,
                req.AsignadoA,
                Usuario = usuario,
                Sla = sla,
                req.Producto,
                req.Zona,
                req.LinkSoporteRemoto
            });
    }

    public async Task<bool> AgregarMensajeAsync(int idTicket, NuevoMensajeRequest req, string usuario)
    {
        using var c = _db.OpenConnection();
        // Only the CERRADO status blocks the insert, which then affects zero rows and the method
        // returns false. CANCELADO and RESUELTO tickets still accept messages.
        var n = await c.ExecuteAsync(@"
                INSERT INTO ECRMP_HelpDesk_Mensajes
                    (IdTicket, Remitente, Cuerpo, Interno, FechaCreacion)
                SELECT @IdTicket, @Usuario, @Cuerpo, @Interno, GETDATE()
                WHERE NOT EXISTS (SELECT 1 FROM ECRMP_HelpDesk_Tickets WHERE IdTicket = @IdTicket AND Estado = 'CERRADO');",
            new { IdTicket = idTicket, Usuario = usuario, req.Cuerpo, req.Interno });
        return n > 0;
    }

    public async Task<bool> CambiarEstadoAsync(int idTicket, string nuevoEstado, string usuario)
    {
        using var c = _db.OpenConnection();
        var nuevo = nuevoEstado.Trim().ToUpperInvariant();
        // CERRADO, CANCELADO and RESUELTO count as closing statuses, and EN_ESPERA_CLIENTE is the
        // only pause status.
        var esCierre = nuevo is "CERRADO" or "CANCELADO" or "RESUELTO";
        var nuevoEsPausa = nuevo == "EN_ESPERA_CLIENTE";

        // If the ticket does not exist, the default tuple has a null EnPausaDesde, so neither
        // pause branch runs and the final update affects no rows, making the method return false.
        var meta = await c.QueryFirstOrDefaultAsync<(string Estado, DateTime? EnPausaDesde)>(
            "SELECT Estado, EnPausaDesde FROM ECRMP_HelpDesk_Tickets WHERE IdTicket = @id",
            new { id = idTicket });

        // Transición a pausa: marcar EnPausaDesde = NOW si no estaba ya pausado.
        if (nuevoEsPausa && meta.EnPausaDesde is null)
        {
            // The pause start is stamped only when the ticket is not already paused, so setting
            // the pause status again keeps the original start time.
            await c.ExecuteAsync(
                "UPDATE ECRMP_HelpDesk_Tickets SET EnPausaDesde = GETDATE() WHERE IdTicket = @id",
                new { id = idTicket });
        }
        // Transición a no-pausa desde pausa: acumular tiempo pausado y extender SLA_Vencimiento.
        else if (!nuevoEsPausa && meta.EnPausaDesde is not null)
        {
            // Example: paused at 10:00 and resumed at 10:45, TotalMinutosPausa grows by 45 and
            // SLA_Vencimiento moves 45 minutes later. In a single UPDATE both DATEDIFFs read the
            // old EnPausaDesde, and clearing it stops the same interval from being counted on the
            // next change.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_HelpDesk_Tickets
                       SET TotalMinutosPausa = ISNULL(TotalMinutosPausa, 0) + DATEDIFF(MINUTE, EnPausaDesde, GETDATE()),
                           SLA_Vencimiento   = DATEADD(MINUTE, DATEDIFF(MINUTE, EnPausaDesde, GETDATE()), SLA_Vencimiento),
                           EnPausaDesde      = NULL
                     WHERE IdTicket = @id;",
                new { id = idTicket });
        }

        // FechaCierre is set only on the first move into a closing status. Reopening and closing
        // the ticket again keeps the first close date.
        var n = await c.ExecuteAsync(@"
                UPDATE ECRMP_HelpDesk_Tickets
                   SET Estado = @e,
                       FechaCierre = CASE WHEN @cierre = 1 AND FechaCierre IS NULL THEN GETDATE() ELSE FechaCierre END
                 WHERE IdTicket = @id;",
            new { id = idTicket, e = nuevo, cierre = esCierre });
        return n > 0;
    }

    public async Task<bool> CambiarNivelAsync(int idTicket, int nuevoNivel, string usuario)
    {
        // Only levels 1 to 4 are accepted, and out-of-range values return false without touching
        // the database.
        if (nuevoNivel < 1 || nuevoNivel > 4) return false;

        using var c = _db.OpenConnection();
        // Every successful call counts as an escalation, even when the level is unchanged or
        // lowered. NivelEscaladoEn is stored in UTC, while the audit message uses local GETDATE().
        var n = await c.ExecuteAsync(@"
                UPDATE ECRMP_HelpDesk_Tickets
                   SET Nivel = @nivel,
                       NivelEscaladoEn = GETUTCDATE(),
                       EscalacionesCount = ISNULL(EscalacionesCount, 0) + 1
                 WHERE IdTicket = @id;",
            new { id = idTicket, nivel = nuevoNivel });

        if (n > 0)
        {
            // The internal audit message is written only when the ticket row was actually updated.
            await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_HelpDesk_Mensajes
                        (IdTicket, Remitente, Cuerpo, Interno, FechaCreacion)
                    VALUES
                        (@id, @u, @cuerpo, 1, GETDATE());",
                new { id = idTicket, u = usuario, cuerpo = $"🔼 Nivel cambiado manualmente a N{nuevoNivel}." });
        }
        return n > 0;
    }

    public async Task<IReadOnlyList<ProspectoLookupItem>> BuscarProspectosAsync(string? texto, int limite = 25)
    {
        using var c = _db.OpenConnection();
        var p = new DynamicParameters();
        // The limit is clamped to 1..100, so 0 becomes 1 and 500 becomes 100.
        p.Add("@limite", Math.Clamp(limite, 1, 100));

        var where = "";
        if (!string.IsNullOrWhiteSpace(texto))
        {
            where = "WHERE Nombre LIKE @t OR Empresa LIKE @t OR Correo LIKE @t OR RFC LIKE @t OR Telefono LIKE @t";
            // The text is searched across five columns. An empty text returns the most recently
            // registered prospects.
            p.Add("@t", $"%{texto.Trim()}%");
        }

        var sql = @"
                SELECT TOP (@limite)
                    IdProspecto, Nombre, Empresa, Correo, Telefono, RFC,
                    Estatus, AsignadoA, BusinessEntityID
                FROM ECRMP_Prospectos
                " + where + @"
                ORDER BY FechaRegistro DESC";

        return (await c.QueryAsync<ProspectoLookupItem>(sql, p)).ToList();
    }
}
