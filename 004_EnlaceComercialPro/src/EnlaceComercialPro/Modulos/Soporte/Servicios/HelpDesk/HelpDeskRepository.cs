/*
 * Implements the help desk's data access with Dapper over a CRM connection, plus one read against
 * a separate ECP connection that flags billed tickets. Every public method opens and disposes its
 * own connection, and most SQL text is fetched from StrRds by key. List and search methods build
 * their WHERE clauses from optional filters. State changes all go through CambiarEstadoAsync,
 * which cancellation, assignment follow-ups and the closure request, approval and rejection paths
 * rely on. Those closure paths are serialized per ticket by a lock held on the connection and
 * released in a finally block. Creation asks the SLA and calendar services for a deadline and
 * falls back to fixed offsets when either fails.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Estados;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Keeps no per-call state in fields, only the injected services; each call works on a connection
/// it opens and disposes itself.
/// </summary>
public class HelpDeskRepository : IHelpDeskRepository
{
    /// <summary>
    /// Supplies both the main connection through OpenConnection and the ECP connection that
    /// ListarAsync uses for the billed flag.
    /// </summary>
    private readonly ICrmDbContext                 _db;
    private readonly ISlaPorClienteService         _sla;
    private readonly ISlaCalendarioService         _calendario;
    /// <summary>
    /// Called after a real state change, with the previous and new states, once the history and
    /// thread notes are written.
    /// </summary>
    private readonly ITicketEstadoEffects          _effects;
    /// <summary>
    /// Stops a ticket's running timers whenever CambiarEstadoAsync moves it into a closing, paused
    /// or pending-closure state.
    /// </summary>
    private readonly ITiempoService                _tiempo;

    /// <summary>
    /// Takes the ticket's lock on the connection. Returns true when it was granted.
    /// </summary>
    private static async Task<bool> TomarBloqueoAsync(System.Data.IDbConnection c, int idTicket)
    {
        // The resource name is a fixed prefix plus the ticket id, so locks on different tickets
        // never contend with each other.
        var resultado = await c.ExecuteScalarAsync<int>(
            StrRds.Get("sql_0040"),
            new { res = StrRds.Get("txt_0001") + idTicket.ToString() });
        // Any non-negative scalar counts as granted and a negative one as refused; callers then
        // return their failure value without touching the ticket.
        return resultado >= 0;
    }

    /// <summary>
    /// Must be called on the same connection that took the lock, because the lock belongs to that
    /// connection.
    /// </summary>
    private static async Task LiberarBloqueoAsync(System.Data.IDbConnection c, int idTicket)
    {
        // Errors are swallowed because this runs inside finally blocks, where a throw would
        // replace the locked work's result or its original exception.
        try
        {
            await c.ExecuteAsync(
                StrRds.Get("sql_0041"),
                new { res = StrRds.Get("txt_0001") + idTicket.ToString() });
        }
        catch { }
    }

    public HelpDeskRepository(ICrmDbContext db,
        ISlaPorClienteService sla,
        ISlaCalendarioService calendario,
        ITicketEstadoEffects effects,
        ITiempoService tiempo)
    {
        _db = db; _sla = sla; _calendario = calendario; _effects = effects; _tiempo = tiempo;
    }

    /// <summary>
    /// Lists tickets with server-side filters.
    /// </summary>
    public async Task<IReadOnlyList<TicketListItem>> ListarAsync(
        TicketListFilter f, string? soloDe = null, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        // Each active filter adds one clause fragment and, when it needs one, its parameter; the
        // fragments are joined further down.
        var where = new List<string>();
        var pars = new DynamicParameters();

        // Tested for null rather than blank, so an empty string still filters, unlike soloDe just
        // below.
        if (empOrigen != null)
        {
            where.Add(StrRds.Get("sql_0008"));
            pars.Add("empOrigen", empOrigen);
        }

        if (!string.IsNullOrWhiteSpace(soloDe))
        {
            where.Add(StrRds.Get("sql_0009"));
            pars.Add("soloDe", soloDe);
        }

        // Three special Estado values select fixed clauses that bind no parameter, compared
        // case-insensitively; any other value is upper-cased and bound as estado.
        if (!string.IsNullOrWhiteSpace(f.Estado))
        {
            if (f.Estado.Equals("ABS", System.StringComparison.OrdinalIgnoreCase))
                where.Add(StrRds.Get("sql_0010"));
            else if (f.Estado.Equals("CONT", System.StringComparison.OrdinalIgnoreCase))
                where.Add(StrRds.Get("sql_0011"));
            else if (f.Estado.Equals(EstadosTicket.Cerrado, System.StringComparison.OrdinalIgnoreCase))
                where.Add(StrRds.Get("sql_0012"));
            else { where.Add(StrRds.Get("sql_0013")); pars.Add("estado", f.Estado.ToUpperInvariant()); }
        }
        if (!string.IsNullOrWhiteSpace(f.Prioridad)) { where.Add(StrRds.Get("sql_0014")); pars.Add("prioridad", f.Prioridad.ToUpperInvariant()); }
        if (!string.IsNullOrWhiteSpace(f.AsignadoA))
        {
            // The sentinel value adds a fixed clause and binds nothing; any other value is bound
            // as typed, with no change of case.
            if (f.AsignadoA.Equals("__MY__", System.StringComparison.OrdinalIgnoreCase))
            { where.Add(StrRds.Get("sql_0015")); }
            else
            { where.Add(StrRds.Get("sql_0016")); pars.Add("asignado", f.AsignadoA); }
        }
        if (!string.IsNullOrWhiteSpace(f.Texto))
        {
            where.Add(StrRds.Get("sql_0017"));
            // Trimmed text wrapped in % gives a contains-match; % or _ typed by the user still act
            // as wildcards.
            pars.Add("q", "%" + f.Texto.Trim() + "%");
        }
        // A Nivel that is null or outside 1..4 is ignored rather than rejected.
        if (f.Nivel is >= 1 and <= 4) { where.Add(StrRds.Get("sql_0018")); pars.Add("nivel", f.Nivel.Value); }
        // Desde is cut to midnight, so the whole of its start day is included.
        if (f.Desde is { } d1) { where.Add(StrRds.Get("sql_0019")); pars.Add("desde", d1.Date); }
        // Hasta becomes midnight of the next day, an exclusive bound: any time on day D binds the
        // start of D+1, so all of day D is included.
        if (f.Hasta is { } d2) { where.Add(StrRds.Get("sql_0020")); pars.Add("hasta", d2.Date.AddDays(1)); }

        // With no filters the clause is empty and every ticket is eligible, up to the row limit.
        var whereClause = where.Count > 0
            ? StrRds.Get("sql_0029") + string.Join(StrRds.Get("sql_0030"), where)
            : "";

        // Out-of-range limits fall back to 1000: 0 or 6000 become 1000, while 250 stays 250.
        var limite = f.Limite > 0 && f.Limite <= 5000 ? f.Limite : 1000;
        pars.Add("limite", limite);
        // Sorts by priority rank first (unknown priorities rank 3, after MEDIA), then by newest
        // IdTicket; the subquery counts each ticket's linked quotes.
        var sql =
            @"SELECT TOP (@limite) ID, IdProspecto, Titulo, Descripcion, IdPedido,
                     Canal, Prioridad, Estado, Nivel,
                     AsignadoA, CreadoPor, CreadoEn, ModificadoEn, CerradoEn,
                     CreadoDesktop, IdEmpresaOrigen, AvancePorcentaje, FechaEntregaProyectada,
                     (SELECT COUNT(*) FROM dbo.HD_TicketCotizacion tc WHERE tc.IdTicket = HD_Ticket.IdTicket) AS CotizacionesVinculadas " +
            "FROM dbo.HD_Ticket" + whereClause +
            " ORDER BY CASE Prioridad WHEN 'URGENTE' THEN 0 WHEN 'ALTA' THEN 1 WHEN 'MEDIA' THEN 2 ELSE 3 END, IdTicket DESC";
        var items = (await c.QueryAsync<TicketListItem>(sql, pars)).ToList();

        // Marks the tickets whose order still exists in ECP as billed.
        var idsPedido = items.Where(x => x.IdPedido.HasValue && x.IdPedido.Value > 0)
                              .Select(x => x.IdPedido!.Value)
                              .Distinct()
                              .ToList();
        // The ECP connection is opened only when at least one positive order id is present.
        if (idsPedido.Count > 0)
        {
            try
            {
                using var ecp = _db.OpenEcpConnection();
                // Dapper expands the id list into the IN clause; the read uses NOLOCK on the ECP
                // side.
                var vivos = (await ecp.QueryAsync<int>(
                    @"SELECT ID FROM HD_Pedido WITH (NOLOCK) WHERE ID IN @Ids",
                    new { ids = idsPedido })).ToHashSet();
                // Only sets Facturado to true; tickets whose order is not found keep the value
                // they were mapped with.
                foreach (var it in items)
                    if (it.IdPedido.HasValue && vivos.Contains(it.IdPedido.Value))
                        it.Facturado = true;
            }
            catch
            {
                // If ECP is unreachable, leave everything in Facturado=false: this does not break the Help Desk listing.
            }
        }

        return items;
    }

    public async Task<int> ContarAbiertosAsync(string? soloDe = null, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        // Joins the shared active-state predicate with the same fragment ListarAsync adds for
        // empOrigen; here it is always appended, and both values are bound even when null.
        var sql = "SELECT COUNT(*) FROM dbo.HD_Ticket WHERE " + IHelpDeskRepository.SqlActivoLike + StrRds.Get("sql_0008");
        return await c.ExecuteScalarAsync<int>(sql, new { soloDe, empOrigen });
    }

    /// <summary>
    /// Owner of the ticket (user and company), or null when the ticket is not found.
    /// </summary>
    public async Task<(string PermisoTipo, string PermisoOrigen)?> DuenoDeAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        // The nullable tuple makes a missing row come back as null rather than an empty tuple;
        // columns fill by position, so AsignadoA lands in Usuario and CreadoPor in Empresa.
        return await c.QueryFirstOrDefaultAsync<(string Usuario, string Empresa)?>(
            "SELECT AsignadoA, CreadoPor FROM dbo.HD_Ticket WHERE IdTicket = @id",
            new { id = idTicket });
    }

    /// <summary>
    /// Deletes the ticket and its dependent rows in one transaction.
    /// Returns false when the ticket is not found.
    /// </summary>
    public async Task<bool> EliminarAsync(int idTicket, string? soloDe = null)
    {
        using var c = _db.OpenConnection();
        // One transaction covers the existence check, the dependent deletes and the ticket delete,
        // so a partial deletion is never committed.
        using var tx = c.BeginTransaction();
        try
        {
            // The check binds soloDe along with the id; a null result means no row matched, which
            // rolls back and returns false.
            var encontrado = await c.QueryFirstOrDefaultAsync<int?>(
                StrRds.Get("sql_0033"), new { id = idTicket, soloDe }, tx);
            if (!encontrado.HasValue)
            {
                tx.Rollback();
                return false;
            }

            // Dependent rows are removed before the final ticket delete, which stays last.
            await c.ExecuteAsync(StrRds.Get("sql_0034"), new { id = idTicket }, tx);
            await c.ExecuteAsync(StrRds.Get("sql_0035"), new { id = idTicket }, tx);
            await c.ExecuteAsync(StrRds.Get("sql_0036"), new { id = idTicket }, tx);
            await c.ExecuteAsync(StrRds.Get("sql_0037"), new { id = idTicket }, tx);
            await c.ExecuteAsync(StrRds.Get("sql_0038"), new { id = idTicket }, tx);
            await c.ExecuteAsync(StrRds.Get("sql_0039"), new { id = idTicket }, tx);

            var n = await c.ExecuteAsync(StrRds.Get("sql_0023"), new { id = idTicket }, tx);
            tx.Commit();
            // Reports whether the final delete affected a ticket row.
            return n > 0;
        }
        catch
        {
            // Any failure rolls back the whole deletion and rethrows to the caller.
            tx.Rollback();
            throw;
        }
    }

    /// <summary>Ticket detail + messages.</summary>
    public async Task<TicketDetalle?> GetDetalleAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        var ticket = await c.QueryFirstOrDefaultAsync<TicketHeader>(
            @"SELECT IdTicket, ID, IdProspecto, Titulo, Descripcion, IdPedido,
                     Canal, ContactoReporto, ContactoTelefono, ContactoCorreo, Producto, Zona,
                     Prioridad, Estado, Nivel,
                     AsignadoA, CreadoPor, CreadoEn, MadurezEn, ModificadoEn, CerradoEn,
                     SlaVencimiento, EscaladoEn, CreadoDesktop, IdEmpresaOrigen,
                     TiempoAcumuladoSegundos, TemporizadorActivoDesde,
                     AvancePorcentaje, FechaEntregaProyectada,
                     LinkSoporteRemoto
              FROM dbo.HD_Ticket WHERE IdTicket = @id",
            new { id = idTicket });
        // A missing header returns null without running the message query.
        if (ticket is null) return null;

        // Messages come oldest first; Autor is selected twice, once aliased as Usuario, so both
        // properties carry the author.
        var mensajes = await c.QueryAsync<MensajeRow>(
            @"SELECT IdMensaje, IdTicket, [Tipo], IsSystem, Cuerpo, Autor, Autor AS Usuario, Interno, Estado, CreadoEn
              FROM dbo.HD_Mensaje WHERE IdTicket = @id ORDER BY CreadoEn ASC",
            new { id = idTicket });

        return new TicketDetalle { Ticket = ticket, Mensajes = mensajes.ToList() };
    }

    /// <summary>
    /// Creates a ticket. Calculates SLA via ISlaPorClienteService + SlaCalendario.VencimientoAsync.
    /// The initial status is open, or in process when the ticket comes assigned.
    /// If req.Nivel is missing or out of range, level 1 is used.
    /// </summary>
    public async Task<int> CrearTicketAsync(CrearTicketRequest req, string? usuario)
    {
        using var c = _db.OpenConnection();
        // A null priority becomes PrioridadNormal; the trimmed, upper-cased value drives the SLA
        // lookup and is also stored on the ticket.
        var prioridadSla = (req.Prioridad ?? IHelpDeskRepository.PrioridadNormal).Trim().ToUpperInvariant();

        DateTime vence;
        try
        {
            // Prospect's SLA (minutes)
            var sla = await _sla.CalcularPorProspectoAsync(req.IdProspecto, prioridadSla);
            // The deadline is the current time moved forward through the calendar by the
            // prospect's resolution minutes for this priority.
            vence = await _calendario.VencimientoAsync(DateTime.Now, sla.MinutosResolucion);
        }
        catch
        {
            // Even if today has no schedule or another rule fails, the policy range remains as a fallback.
            vence = prioridadSla switch
            {
                IHelpDeskRepository.PrioridadUrgente => DateTime.Now.AddHours(IHelpDeskRepository.SlaFallbackUrgenteHoras),
                IHelpDeskRepository.PrioridadAlta => DateTime.Now.AddHours(IHelpDeskRepository.SlaFallbackAltaHoras),
                _ when prioridadSla == StrRds.Get("txt_0016") => DateTime.Now.AddHours(IHelpDeskRepository.SlaFallbackAltaHoras),
                IHelpDeskRepository.PrioridadNormal => DateTime.Now.AddHours(IHelpDeskRepository.SlaFallbackBajaHoras),
                _ => DateTime.Now.AddDays(IHelpDeskRepository.SlaFallbackNormalDias)
            };
        }

        // A null, 0 or 7 all store level 1; only 1 through 4 pass through.
        var nivel = req.Nivel is >= 1 and <= 4 ? req.Nivel.Value : 1;
        // Blank channel and contact fields are stored as null; the channel is also upper-cased,
        // while the contact values are only trimmed.
        var canal = string.IsNullOrWhiteSpace(req.Canal) ? null : req.Canal.Trim().ToUpperInvariant();
        var contactoReporto = string.IsNullOrWhiteSpace(req.ContactoReporto) ? null : req.ContactoReporto.Trim();
        var contactoTel = string.IsNullOrWhiteSpace(req.ContactoTelefono) ? null : req.ContactoTelefono.Trim();
        var contactoMail = string.IsNullOrWhiteSpace(req.ContactoCorreo) ? null : req.ContactoCorreo.Trim();
        // A non-blank assignee makes the ticket start in process; otherwise it starts open.
        var estado = string.IsNullOrWhiteSpace(req.AsignadoA) ? EstadosTicket.Abierto : EstadosTicket.EnProceso;

        // The insert returns the new ticket id as a scalar; title, description, product, zone and
        // link are passed through unchanged.
        return await c.ExecuteScalarAsync<int>(
            StrRds.Get("sql_0059"),
            new
            {
                IdProspecto = req.IdProspecto,
                Titulo = req.Titulo,
                Descripcion = req.Descripcion,
                Prioridad = prioridadSla,
                Estado = estado,
                AsignadoA = req.AsignadoA,
                Usuario = usuario,
                Sla = vence,
                Producto = req.Producto,
                Zona = req.Zona,
                LinkSoporteRemoto = req.LinkSoporteRemoto,
                Nivel = nivel,
                ContactoReporto = contactoReporto,
                ContactoTelefono = contactoTel,
                ContactoCorreo = contactoMail,
                Canal = canal
            });
    }

    /// <summary>
    /// Adds a message to the ticket's thread.
    /// </summary>
    public async Task<bool> AgregarMensajeAsync(int idTicket, NuevoMensajeRequest req, string? usuario, bool esClienteExterno = false)
    {
        using var c = _db.OpenConnection();
        // The external-client flag is bound as 1 or 0, and Interno comes straight from the
        // request.
        var n = await c.ExecuteAsync(
            StrRds.Get("sql_0042"),
            new
            {
                IdTicket = idTicket,
                Usuario = usuario,
                Cuerpo = req.Cuerpo,
                Interno = req.Interno,
                EsClienteExterno = esClienteExterno ? 1 : 0
            });
        return n > 0;
    }

    /// <summary>
    /// Changes the ticket's state, records the change in the thread and applies its effects.
    /// Closing, pausing and pending-closure states stop the ticket's open timers.
    /// </summary>
    public async Task<bool> CambiarEstadoAsync(int idTicket, string nuevoEstado, string? usuario)
    {
        using var c = _db.OpenConnection();
        // Normalized before validation, so differences in case and surrounding spaces are
        // accepted.
        var nuevo = nuevoEstado.Trim().ToUpperInvariant();
        var validos = new[]
        {
            EstadosTicket.Abierto,
            EstadosTicket.Asignado,
            EstadosTicket.EnProceso,
            EstadosTicket.EsperandoCliente,
            EstadosTicket.Resuelto,
            EstadosTicket.Rechazado,
            EstadosTicket.PendienteCierre,
            EstadosTicket.Cerrado,
            EstadosTicket.Cancelado
        };
        // An unknown state throws ArgumentException with the valid list in its message, before
        // anything is read or written.
        if (Array.IndexOf(validos, nuevo) < 0)
            throw new ArgumentException(
                StrRds.Get("txt_0008") + nuevo + StrRds.Get("txt_0009") + string.Join(StrRds.Get("txt_0010"), validos));

        // These four states are passed to the update as cierre; PendienteCierre is not among them,
        // but it still stops timers below.
        var esCierre = nuevo == EstadosTicket.Cerrado
            || nuevo == EstadosTicket.Cancelado
            || nuevo == EstadosTicket.Resuelto
            || nuevo == EstadosTicket.Rechazado;
        var esPausa = nuevo == EstadosTicket.EsperandoCliente;
        var detieneTiempo = esCierre || esPausa || nuevo == EstadosTicket.PendienteCierre;

        // When no ticket matches, the default tuple has both values null, and the update further
        // down then affects no rows.
        var actual = await c.QueryFirstOrDefaultAsync<(string? Estado, DateTime? PausaDesde)>(
            StrRds.Get("sql_0052"), new { id = idTicket });

        // Entering the pause state stamps its start only if no pause is already open; any other
        // state clears an open pause, and pause to pause changes nothing.
        if (esPausa && !actual.PausaDesde.HasValue)
            await c.ExecuteAsync(StrRds.Get("sql_0053"), new { id = idTicket });
        else if (!esPausa && actual.PausaDesde.HasValue)
            await c.ExecuteAsync(StrRds.Get("sql_0054"), new { id = idTicket });

        // The previous state is bound too, so the update can compare it with the new one.
        var n = await c.ExecuteAsync(
            StrRds.Get("sql_0055"),
            new { id = idTicket, e = nuevo, cierre = esCierre, prevEstado = actual.Estado });

        // Timers are stopped only after the update actually affected a row.
        if (n > 0 && detieneTiempo)
            await _tiempo.DetenerAbiertosDelTicketAsync(idTicket, usuario);

        // History and a thread note are written only on a real change, compared
        // case-insensitively; reapplying the same state updates the row but adds no notes.
        if (n > 0 && !string.Equals(actual.Estado, nuevo, StringComparison.OrdinalIgnoreCase))
        {
            await c.ExecuteAsync(
                StrRds.Get("sql_0056"),
                new { id = idTicket, ant = actual.Estado, nuevo, u = usuario });
            // A missing previous state is shown with a fixed text in the note.
            var anterior = string.IsNullOrWhiteSpace(actual.Estado) ? StrRds.Get("txt_0012") : actual.Estado;
            await c.ExecuteAsync(
                StrRds.Get("sql_0057"),
                new
                {
                    id = idTicket,
                    u = usuario,
                    cuerpo = StrRds.Get("txt_0011") + anterior + StrRds.Get("txt_0013") + nuevo + StrRds.Get("txt_0004")
                });
        }

        // Effects run after the notes, under the same change-only condition.
        if (n > 0 && !string.Equals(actual.Estado, nuevo, StringComparison.OrdinalIgnoreCase))
            await _effects.AplicarAsync(idTicket, actual.Estado, nuevo, usuario);

        return n > 0;
    }

    public async Task<bool> CancelarAsync(int idTicket, string motivo, string? usuario)
    {
        // A null or blank reason returns false before any state change.
        motivo = (motivo ?? "").Trim();
        if (string.IsNullOrWhiteSpace(motivo)) return false;
        // Reasons are cut to their first 5000 characters.
        if (motivo.Length > 5000) motivo = motivo.Substring(0, 5000);

        // Going through CambiarEstadoAsync brings timer stops, history and effects; the reason
        // note is added afterwards on a new connection, and only when the update succeeded.
        var ok = await CambiarEstadoAsync(idTicket, EstadosTicket.Cancelado, usuario);
        if (ok)
        {
            using var c = _db.OpenConnection();
            await c.ExecuteAsync(
                StrRds.Get("sql_0057"),
                new { id = idTicket, u = usuario, cuerpo = StrRds.Get("txt_0015") + motivo });
        }
        return ok;
    }

    public async Task<bool> CambiarNivelAsync(int idTicket, int nuevoNivel, string? usuario)
    {
        // Levels outside 1..4 return false without touching the database.
        if (nuevoNivel < 1 || nuevoNivel > 4) return false;

        using var c = _db.OpenConnection();
        var n = await c.ExecuteAsync(StrRds.Get("sql_0065"), new { id = idTicket, nivel = nuevoNivel });
        // The level note is written only when the update matched a ticket.
        if (n > 0)
        {
            await c.ExecuteAsync(
                StrRds.Get("sql_0047"),
                new { id = idTicket, u = usuario, cuerpo = StrRds.Get("txt_0014") + nuevoNivel + StrRds.Get("txt_0004") });
        }
        return n > 0;
    }

    public async Task<bool> AsignarAsync(int idTicket, string? asignadoA, string? usuario)
    {
        using var c = _db.OpenConnection();
        // A null or blank assignee is passed as-is, and the thread note then uses the unassignment
        // text.
        var n = await c.ExecuteAsync(StrRds.Get("sql_0046"), new { id = idTicket, a = asignadoA });
        if (n > 0)
        {
            var cuerpo = string.IsNullOrWhiteSpace(asignadoA)
                ? StrRds.Get("txt_0005")
                : StrRds.Get("txt_0006") + asignadoA + StrRds.Get("txt_0004");
            await c.ExecuteAsync(StrRds.Get("sql_0047"), new { id = idTicket, u = usuario, cuerpo });

            // Only a non-blank assignment tries the state promotion in sql_0048.
            if (!string.IsNullOrWhiteSpace(asignadoA))
            {
                var cambiados = await c.ExecuteAsync(StrRds.Get("sql_0048"), new { id = idTicket });
                // The extra history, the note and the effects run only when that promotion changed
                // rows.
                if (cambiados > 0)
                {
                    await c.ExecuteAsync(StrRds.Get("sql_0049"), new { id = idTicket, u = usuario });
                    await c.ExecuteAsync(
                        StrRds.Get("sql_0050"),
                        new { id = idTicket, u = usuario, cuerpo = StrRds.Get("txt_0007") });
                    // Effects are applied as a fixed Abierto to Asignado move, and their errors
                    // are swallowed, so the assignment still reports success.
                    try { await _effects.AplicarAsync(idTicket, EstadosTicket.Abierto, EstadosTicket.Asignado, usuario); } catch { }
                }
            }
        }
        return n > 0;
    }

    /// <summary>
    /// Final close request: records the request, leaves the ticket pending closure
    /// and writes a comment on the thread.
    /// </summary>
    public async Task<bool> SolicitarCierreAsync(int idTicket, string tipo, string? justificacion, string? usuario)
    {
        // Only the Cerrado and Cancelado values are accepted as request types, after trimming and
        // upper-casing.
        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (tipo != EstadosTicket.Cerrado && tipo != EstadosTicket.Cancelado) return false;
        justificacion = (justificacion ?? "").Trim();
        // A blank justification is refused; longer ones keep their first 5000 characters.
        if (string.IsNullOrWhiteSpace(justificacion)) return false;
        if (justificacion.Length > 5000)
            justificacion = justificacion.Substring(0, 5000);

        using var c = _db.OpenConnection();
        // Input is validated before the lock, so rejected input never waits on it.
        if (!await TomarBloqueoAsync(c, idTicket)) return false;
        try
        {
            // Zero affected rows return false, and the finally block still releases the lock.
            var n = await c.ExecuteAsync(
                StrRds.Get("sql_0062"),
                new { id = idTicket, tipo, just = justificacion, u = usuario });
            if (n == 0) return false;

            // Moves the ticket to pending closure on its own connection, which stops timers; its
            // return value is not checked.
            await CambiarEstadoAsync(idTicket, EstadosTicket.PendienteCierre, usuario);

            var etiqueta = tipo == EstadosTicket.Cancelado ? StrRds.Get("txt_0023") : StrRds.Get("txt_0024");
            await c.ExecuteAsync(
                StrRds.Get("sql_0045"),
                new { id = idTicket, u = usuario, cuerpo = StrRds.Get("txt_0022") + etiqueta + StrRds.Get("txt_0025") + justificacion });
            return true;
        }
        finally
        {
            await LiberarBloqueoAsync(c, idTicket);
        }
    }

    public async Task<(bool ok, string nuevoEstado, string destino)> AprobarCierreAsync(int idTicket, string usuario)
    {
        using var c = _db.OpenConnection();
        if (!await TomarBloqueoAsync(c, idTicket)) return (false, "", "");
        try
        {
            // Only a ticket currently pending closure can be approved; any other state, or a
            // missing row, returns the empty failure tuple.
            var row = await c.QueryFirstOrDefaultAsync<(string? Estado, string? Tipo, string? Obs)>(
                StrRds.Get("sql_0043"), new { id = idTicket });
            if (!string.Equals(row.Estado, EstadosTicket.PendienteCierre, StringComparison.OrdinalIgnoreCase))
                return (false, "", "");

            // A null stored type becomes Cerrado, and any value other than the two closing ones is
            // also forced to Cerrado.
            var tipo = (row.Tipo ?? EstadosTicket.Cerrado).Trim().ToUpperInvariant();
            if (tipo != EstadosTicket.Cerrado && tipo != EstadosTicket.Cancelado)
                tipo = EstadosTicket.Cerrado;
            var obs = row.Obs ?? "";

            // Marks the request as approved by this user; zero rows end in failure before any
            // state change.
            var n = await c.ExecuteAsync(StrRds.Get("sql_0044"), new { id = idTicket, u = usuario });
            if (n == 0) return (false, "", "");

            // Applies the final closing state, with its timer stops, history and effects.
            await CambiarEstadoAsync(idTicket, tipo, usuario);

            await c.ExecuteAsync(
                StrRds.Get("sql_0045"),
                new
                {
                    id = idTicket,
                    u = usuario,
                    cuerpo = StrRds.Get("txt_0002") + usuario + StrRds.Get("txt_0003") + tipo + StrRds.Get("txt_0004")
                });

            // Hands back the applied type and the stored observations for the caller to use.
            return (true, tipo, obs);
        }
        finally
        {
            await LiberarBloqueoAsync(c, idTicket);
        }
    }

    public async Task<(bool ok, string nuevoEstado)> RechazarCierreAsync(int idTicket, string motivo, string usuario)
    {
        // Unlike the request, an empty reason is allowed here; it only changes the wording of the
        // note.
        motivo = (motivo ?? "").Trim();
        if (motivo.Length > 5000) motivo = motivo.Substring(0, 5000);

        using var c = _db.OpenConnection();
        if (!await TomarBloqueoAsync(c, idTicket)) return (false, "");
        try
        {
            var row = await c.QueryFirstOrDefaultAsync<(string? Estado, string? Obs)>(
                StrRds.Get("sql_0060"), new { id = idTicket });
            // The same pending-closure guard as approval; anything else fails without writes.
            if (!string.Equals(row.Estado, EstadosTicket.PendienteCierre, StringComparison.OrdinalIgnoreCase))
                return (false, "");

            var obs = row.Obs ?? "";

            // Clears or rejects the pending request; if no row changes, the state is left as it
            // was.
            var n = await c.ExecuteAsync(StrRds.Get("sql_0061"), new { id = idTicket });
            if (n == 0) return (false, "");

            // A rejected closure sends the ticket back to in process, which also clears any open
            // pause.
            await CambiarEstadoAsync(idTicket, EstadosTicket.EnProceso, usuario);

            var detalle = string.IsNullOrWhiteSpace(motivo)
                ? StrRds.Get("txt_0019")
                : StrRds.Get("txt_0020") + motivo + StrRds.Get("txt_0021");
            await c.ExecuteAsync(
                StrRds.Get("sql_0045"),
                new { id = idTicket, u = usuario, cuerpo = StrRds.Get("txt_0017") + usuario + StrRds.Get("txt_0018") + detalle });

            return (true, obs);
        }
        finally
        {
            await LiberarBloqueoAsync(c, idTicket);
        }
    }

    /// <summary>
    /// Tickets selected to be quoted.
    /// </summary>
    public async Task<IReadOnlyList<HelpDeskCotizarRow>> TicketsParaCotizarAsync(
        IEnumerable<int> idTickets, string? soloDe = null, string? empOrigen = null)
    {
        // Drops nulls, non-positive ids and duplicates; an empty result returns an empty list
        // without opening a connection.
        var ids = (idTickets ?? System.Linq.Enumerable.Empty<int>()).Where(i => i > 0).Distinct().ToList();
        if (ids.Count == 0) return new List<HelpDeskCotizarRow>();

        using var c = _db.OpenConnection();
        // NombreProspecto is always null from this query.
        var sql = @"
            SELECT
                IdTicket        = t.IdTicket,
                IdProspecto     = t.IdProspecto,
                NombreProspecto = NULL,
                Titulo          = t.Titulo,
                Canal           = t.Canal,
                Prioridad       = t.Prioridad,
                Estado          = t.Estado,
                Nivel           = t.Nivel,
                AsignadoA       = t.AsignadoA,
                CreadoEn        = t.CreadoEn,
                ModificadoEn    = t.ModificadoEn,
                CreadoPor               = t.CreadoPor,
                IdPedido                = t.IdPedido,
                AvancePorcentaje        = t.AvancePorcentaje,
                FechaEntregaProyectada  = t.FechaEntregaProyectada
              FROM dbo.HD_Ticket t
              WHERE t.IdTicket IN @Ids" + StrRds.Get("sql_0008");

        return (await c.QueryAsync<HelpDeskCotizarRow>(sql, new { ids, soloDe, empOrigen })).ToList();
    }

    /// <summary>
    /// Links tickets to a quote and leaves a comment on each ticket's thread.
    /// </summary>
    public async Task VincularCotizacionAsync(int idCotizacion, IEnumerable<int> idTickets, string? usuario)
    {
        var ids = (idTickets ?? System.Linq.Enumerable.Empty<int>()).Where(i => i > 0).Distinct().ToList();
        // A non-positive quote id or an empty id list does nothing.
        if (idCotizacion <= 0 || ids.Count == 0) return;

        using var c = _db.OpenConnection();
        // The link and note statements run one ticket at a time with no transaction, so a failure
        // partway leaves the earlier tickets linked.
        foreach (var idTicket in ids)
        {
            await c.ExecuteAsync(
                StrRds.Get("sql_0063"),
                new { t = idTicket, cot = idCotizacion, u = usuario });
            // The note text embeds the quote number, for example quote 15 gives "cotización #15".
            await c.ExecuteAsync(
                StrRds.Get("sql_0064"),
                new { t = idTicket, u = usuario, cuerpo = $"Ticket vinculado a la cotización #{idCotizacion}." });
        }
    }

    public async Task<IReadOnlyList<HelpDeskTicketCotizacion>> CotizacionesDeTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        // Returns every quote linked to the ticket, as read by sql_0058.
        return (await c.QueryAsync<HelpDeskTicketCotizacion>(StrRds.Get("sql_0058"), new { id = idTicket })).ToList();
    }

    public async Task<IReadOnlyList<ProspectoLookupItem>> BuscarProspectosAsync(string? texto, int limite = 25, string? soloDe = null, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        var p = new DynamicParameters();
        // The limit is clamped to 1..1000: 0 becomes 1, 5000 becomes 1000, and 25 stays 25.
        p.Add("limite", Math.Clamp(limite, 1, 1000));
        p.Add("soloDe", soloDe);

        var where = new System.Collections.Generic.List<string>();
        // The text filter is optional, but the two clauses after it are always added, so the WHERE
        // clause is never empty.
        if (!string.IsNullOrWhiteSpace(texto))
        {
            where.Add(StrRds.Get("sql_0027"));
            p.Add("q", "%" + texto.Trim() + "%");
        }
        where.Add(StrRds.Get("sql_0028"));
        // empOrigen is bound even when null, as soloDe is above.
        p.Add("empOrigen", empOrigen);
        where.Add(StrRds.Get("sql_0051"));

        var whereClause = StrRds.Get("sql_0029") + string.Join(StrRds.Get("sql_0030"), where);
        // The final query is a fixed prefix, the joined conditions and a fixed suffix, all fetched
        // by key.
        var sql = StrRds.Get("sql_0031") + whereClause + StrRds.Get("sql_0032");

        return (await c.QueryAsync<ProspectoLookupItem>(sql, p)).ToList();
    }
}
