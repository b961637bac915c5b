/*
 * Runs the Help Desk's extra data operations against SQL Server through Dapper: response
 * templates, recent tickets, a per-agent time report, teams and skills, the similar-ticket search,
 * ticket merge and split, scored merge suggestions and a consolidated timeline. Each method opens
 * its own connection from the injected context and disposes it when it returns, so the context is
 * the only state shared between calls. MergeAsync closes the source ticket and sets
 * IdTicketMergeDestino. SugerenciasMergeAsync uses that column to leave out tickets that are
 * already merged, and TimelineConsolidadoAsync uses it to gather their messages. The marker
 * message written by MergeAsync is what the timeline query detects with its LIKE patterns.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk;

/// <summary>
/// Servicio que agrupa funcionalidades extras del Help Desk no incluidas en el servicio principal.
/// </summary>
public class HelpDeskExtrasService : IHelpDeskExtrasService
{
    /// <summary>
    /// Connection factory that every method calls once per call through a using declaration, so no
    /// connection outlives a single method.
    /// </summary>
    private readonly ICrmDbContext _db;

    public HelpDeskExtrasService(ICrmDbContext db)
    {
        _db = db;
    }

    // ------------------------------------------------------------------
    // PLANTILLAS
    // ------------------------------------------------------------------

    public async Task<IEnumerable<HelpDeskPlantillaDto>> ListarPlantillasAsync()
    {
        using var c = _db.OpenConnection();
        // Only active templates are returned. Rows soft-deleted by EliminarPlantillaAsync stay in
        // the table but are hidden here. They are sorted by Categoria and then by Nombre.
        return await c.QueryAsync<HelpDeskPlantillaDto>(@"
                SELECT IdPlantilla, Nombre, Cuerpo, Categoria, Activa
                FROM ECRMP_HelpDesk_Plantillas
                WHERE Activa = 1
                ORDER BY Categoria, Nombre");
    }

    /// <summary>
    /// Upsert keyed on IdPlantilla: any positive id updates that row, and zero or a negative id
    /// inserts a new one. The returned value is the id of the row involved.
    /// </summary>
    public async Task<int> GuardarPlantillaAsync(HelpDeskPlantillaDto p, string usuario)
    {
        using var c = _db.OpenConnection();
        if (p.IdPlantilla > 0)
        {
            // The whole DTO is bound as parameters and CreadoPor is left unchanged. If no row has
            // that id, nothing is written but the caller's id is still returned.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_HelpDesk_Plantillas
                       SET Nombre = @Nombre, Cuerpo = @Cuerpo, Categoria = @Categoria, Activa = @Activa
                     WHERE IdPlantilla = @IdPlantilla", p);
            return p.IdPlantilla;
        }
        // OUTPUT INSERTED.IdPlantilla returns the generated key in the same statement. The usuario
        // argument is stored only on insert, as CreadoPor.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_Plantillas (Nombre, Cuerpo, Categoria, Activa, CreadoPor)
                OUTPUT INSERTED.IdPlantilla
                VALUES (@Nombre, @Cuerpo, @Categoria, @Activa, @CreadoPor)",
            new { p.Nombre, p.Cuerpo, p.Categoria, p.Activa, CreadoPor = usuario });
    }

    public async Task EliminarPlantillaAsync(int idPlantilla)
    {
        using var c = _db.OpenConnection();
        // Soft delete: the row is kept with Activa = 0. Saving it again through
        // GuardarPlantillaAsync with Activa set to true makes it visible again.
        await c.ExecuteAsync("UPDATE ECRMP_HelpDesk_Plantillas SET Activa = 0 WHERE IdPlantilla = @id",
            new { id = idPlantilla });
    }

    public async Task<IEnumerable<HelpDeskTicketReciente>> RecientesAsync(int top = 8)
    {
        using var c = _db.OpenConnection();
        // The top value is formatted into the SQL text rather than bound as a parameter, and it
        // defaults to 8. The LEFT JOIN keeps tickets that have no prospect, and their
        // ProspectoNombre and ProspectoEmpresa come back null.
        return await c.QueryAsync<HelpDeskTicketReciente>($@"
                SELECT TOP ({top}) t.IdTicket, t.Titulo, t.Estado, t.Prioridad, t.Nivel, t.FechaCreacion,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_HelpDesk_Tickets t
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                ORDER BY t.FechaCreacion DESC");
    }

    // ------------------------------------------------------------------
    // TIEMPO POR AGENTE (Timesheet reporting)
    // ------------------------------------------------------------------

    public async Task<IEnumerable<HelpDeskTiempoAgenteReporte>> ReporteTiempoAgenteAsync(DateTime desde, DateTime hasta)
    {
        using var c = _db.OpenConnection();
        // Only finished log entries (FechaFin not null) are counted, over the half-open range
        // desde ≤ FechaFin < hasta. To cover a whole day, pass the following midnight as hasta.
        // Entries with no creator are grouped under '(sin asignar)', and Tickets counts distinct
        // tickets per agent.
        return await c.QueryAsync<HelpDeskTiempoAgenteReporte>(@"
                SELECT
                    ISNULL(l.UsuarioCreador, '(sin asignar)') AS Agente,
                    SUM(l.MinutosRegistrados)                  AS MinutosTotal,
                    SUM(CASE WHEN l.EsFacturable = 1 THEN l.MinutosRegistrados ELSE 0 END) AS MinutosFacturables,
                    COUNT(DISTINCT l.IdTicket)                 AS Tickets
                FROM ECRMP_HelpDesk_TiempoLog l
                WHERE l.FechaFin IS NOT NULL
                  AND l.FechaFin >= @desde AND l.FechaFin < @hasta
                GROUP BY l.UsuarioCreador
                ORDER BY MinutosTotal DESC",
            new { desde, hasta });
    }

    // ------------------------------------------------------------------
    // EQUIPOS
    // ------------------------------------------------------------------

    public async Task<IEnumerable<HelpDeskEquipoDto>> ListarEquiposAsync()
    {
        using var c = _db.OpenConnection();
        // MiembrosCount comes from a correlated count of membership rows, so a team with no
        // members shows 0. Only active teams are listed.
        return await c.QueryAsync<HelpDeskEquipoDto>(@"
                SELECT e.IdEquipo, e.Nombre, e.Descripcion, e.Activo,
                       (SELECT COUNT(*) FROM ECRMP_HelpDesk_Usuarios_Equipos WHERE IdEquipo = e.IdEquipo) AS MiembrosCount
                FROM ECRMP_HelpDesk_Equipos e
                WHERE e.Activo = 1
                ORDER BY e.Nombre");
    }

    public async Task<IEnumerable<HelpDeskSkillDto>> ListarSkillsAsync()
    {
        using var c = _db.OpenConnection();
        // Only active skills are returned, sorted by name.
        return await c.QueryAsync<HelpDeskSkillDto>(@"
                SELECT IdSkill, Nombre FROM ECRMP_HelpDesk_Skills WHERE Activa = 1 ORDER BY Nombre");
    }

    public async Task AsignarEquipoAsync(int idTicket, AsignarEquipoReq req)
    {
        using var c = _db.OpenConnection();
        // Both columns are always overwritten together. A request that carries only a team still
        // replaces SkillsRequeridos with whatever the request holds, null included.
        await c.ExecuteAsync(@"
                UPDATE ECRMP_HelpDesk_Tickets
                   SET IdEquipo = @e, SkillsRequeridos = @s
                 WHERE IdTicket = @id",
            new { id = idTicket, e = req.IdEquipo, s = req.SkillsRequeridos });
    }

    // ------------------------------------------------------------------
    // MERGE / SPLIT
    // ------------------------------------------------------------------

    public async Task<IEnumerable<HelpDeskTicketSimilar>> SimilaresAsync(int? idTicket, int? idProspecto, string titulo, int limit = 5)
    {
        using var c = _db.OpenConnection();
        // When a ticket id is given but the prospect or the title is missing, the missing values
        // are read from that ticket. Values the caller passed explicitly are kept (??= and the
        // blank check).
        if (idTicket.HasValue && (!idProspecto.HasValue || string.IsNullOrWhiteSpace(titulo)))
        {
            // A nullable tuple is used so that a ticket id with no row yields null instead of a
            // default tuple.
            var ticket = await c.QueryFirstOrDefaultAsync<(int, string)?>(
                "SELECT IdProspecto, Titulo FROM ECRMP_HelpDesk_Tickets WHERE IdTicket = @id", new { id = idTicket });
            if (ticket == null) return Array.Empty<HelpDeskTicketSimilar>();
            idProspecto ??= ticket.Value.Item1;
            if (string.IsNullOrWhiteSpace(titulo)) titulo = ticket.Value.Item2;
        }
        // Both a prospect and a title are needed to search, otherwise the result is empty.
        if (!idProspecto.HasValue || string.IsNullOrWhiteSpace(titulo)) return Array.Empty<HelpDeskTicketSimilar>();
        // Splits only on spaces, keeps words of four or more characters, takes at most four of
        // them and wraps each in % for a contains match. For "No funciona la impresora del piso"
        // this gives %funciona%, %impresora% and %piso%. Punctuation stays attached to the words.
        var palabras = titulo.Split(' ', StringSplitOptions.RemoveEmptyEntries)
            .Where(p => p.Length >= 4).Select(p => "%" + p + "%").Take(4).ToList();
        // A title made only of short words produces no search terms, so nothing is queried.
        if (palabras.Count == 0) return Array.Empty<HelpDeskTicketSimilar>();
        // For two words this builds "Titulo LIKE @p0 OR Descripcion LIKE @p0 OR Titulo LIKE @p1 OR
        // Descripcion LIKE @p1". The words themselves are bound as the parameters p0 to p3.
        var conditions = string.Join(" OR ", palabras.Select((_, i) => $"Titulo LIKE @p{i} OR Descripcion LIKE @p{i}"));
        var p = new DynamicParameters();
        p.Add("idProspecto", idProspecto.Value);
        // Without a ticket id, 0 is bound, and the IdTicket <> @idTicket filter compares against
        // 0.
        p.Add("idTicket", idTicket ?? 0);
        p.Add("lim", limit);
        for (int i = 0; i < palabras.Count; i++) p.Add($"p{i}", palabras[i]);
        // The OR chain is wrapped in parentheses so that the prospect filter and the
        // self-exclusion apply to every keyword match. Results are the newest first, up to lim
        // rows.
        return await c.QueryAsync<HelpDeskTicketSimilar>(
            "SELECT TOP (@lim) IdTicket, Titulo, Estado, Prioridad, FechaCreacion, FechaCierre, Nivel\n                   FROM ECRMP_HelpDesk_Tickets\n                   WHERE IdProspecto = @idProspecto\n                     AND IdTicket <> @idTicket\n                     AND (" + conditions + ")\n                   ORDER BY FechaCreacion DESC",
            p);
    }

    /// <summary>
    /// The three writes run in one transaction, so the copied messages, the link, the closed source
    /// ticket and the marker message are committed together or not at all.
    /// </summary>
    public async Task<bool> MergeAsync(int idOrigen, MergeTicketReq req, string usuario)
    {
        using var c = _db.OpenConnection();
        // BeginTransaction needs an open connection, so the connection is opened here only if it
        // is not already open.
        if (c.State != System.Data.ConnectionState.Open) c.Open();
        // The transaction is passed to every ExecuteAsync below. Commands on a connection with a
        // pending transaction must be enlisted in it.
        using var tx = c.BeginTransaction();
        try
        {
            // 1. Copiar los mensajes del ticket origen al destino
            await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_HelpDesk_Mensajes (IdTicket, Remitente, Cuerpo, Interno, FechaCreacion)
                    SELECT @dest, Remitente,
                           '[Mensaje migrado del ticket #TK-' + CAST(@orig AS NVARCHAR) + ']' + CHAR(10) + Cuerpo,
                           Interno, FechaCreacion
                    FROM ECRMP_HelpDesk_Mensajes WHERE IdTicket = @orig",
                new { orig = idOrigen, dest = req.IdTicketDestino }, tx);

            // 2. Vincular y cerrar el origen
            await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_HelpDesk_TicketsVinculos (IdTicketA, IdTicketB, Tipo, CreadoPor)
                    VALUES (@a, @b, 'DUPLICATE', @por);
                    UPDATE ECRMP_HelpDesk_Tickets
                       SET Estado = 'CERRADO', FechaCierre = GETDATE(), IdTicketMergeDestino = @b
                     WHERE IdTicket = @a;",
                new { a = idOrigen, b = req.IdTicketDestino, por = usuario }, tx);

            // 3. Mensaje en destino
            await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_HelpDesk_Mensajes (IdTicket, Remitente, Cuerpo, Interno, FechaCreacion)
                    VALUES (@dest, @por, @msg, 1, GETDATE())",
                new { dest = req.IdTicketDestino, por = usuario, msg = $"⇆ Ticket #{idOrigen} mergeado aquí. Razón: {req.Razon ?? "(sin razón)"}" }, tx);

            // Commit happens only after all three steps succeed. The source messages are copied,
            // not moved, and each copy keeps its original FechaCreacion with a prefix naming the
            // source ticket.
            tx.Commit();
            // Any failure is rolled back and rethrown, so the method either returns true or
            // throws. It never returns false.
            return true;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// The child ticket takes the parent's prospect, assignee and Nivel (a null Nivel becomes 1),
    /// starts as 'NUEVO' and records the parent in IdTicketOrigenSplit. A PARENT link is then added
    /// with the parent as IdTicketA.
    /// </summary>
    public async Task<int> SplitAsync(int idPadre, SplitTicketReq req, string usuario)
    {
        using var c = _db.OpenConnection();
        var padre = await c.QueryFirstOrDefaultAsync<(int IdProspecto, string? AsignadoA, int Nivel)?>(
            "SELECT IdProspecto, AsignadoA, ISNULL(Nivel,1) AS Nivel FROM ECRMP_HelpDesk_Tickets WHERE IdTicket = @id", new { id = idPadre });
        // An unknown parent id throws before anything is inserted.
        if (padre == null) throw new ArgumentException("Ticket padre no encontrado.");

        var idHijo = await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_Tickets
                    (IdProspecto, Titulo, Descripcion, Prioridad, Estado, AsignadoA, CreadoPor, FechaCreacion, Nivel, IdTicketOrigenSplit)
                OUTPUT INSERTED.IdTicket
                VALUES (@p, @titulo, @desc, @prio, 'NUEVO', @asig, @por, GETDATE(), @nivel, @padre)",
            new
            {
                p = padre.Value.IdProspecto,
                titulo = req.TituloNuevo,
                desc = req.Descripcion,
                prio = req.Prioridad,
                asig = padre.Value.AsignadoA,
                por = usuario,
                nivel = padre.Value.Nivel,
                padre = idPadre
            });

        await c.ExecuteAsync(@"
                INSERT INTO ECRMP_HelpDesk_TicketsVinculos (IdTicketA, IdTicketB, Tipo, CreadoPor)
                VALUES (@a, @b, 'PARENT', @por)",
            new { a = idPadre, b = idHijo, por = usuario });

        // Returns the generated id of the new child ticket.
        return idHijo;
    }

    public async Task<IEnumerable<MergeSugerenciaGrupo>> SugerenciasMergeAsync(
        int año, int? mes, int? idProspecto, int minTickets, int minScore)
    {
        // A group needs at least two tickets to have anything to merge, so smaller values are
        // raised to 2.
        if (minTickets < 2) minTickets = 2;
        using var c = _db.OpenConnection();

        // Una sola pasada: obtenemos tickets candidatos con su IdProspecto/Año/Mes.
        // Por ticket se traen además categoría, nivel y conteo de mensajes.
        const string sql = @"
                WITH GruposCandidatos AS (
                    SELECT
                        t.IdProspecto,
                        YEAR(t.FechaCreacion)  AS Año,
                        MONTH(t.FechaCreacion) AS Mes,
                        COUNT(*) AS Cnt
                    FROM ECRMP_HelpDesk_Tickets t
                    WHERE YEAR(t.FechaCreacion) = @año
                      AND (@mes IS NULL OR MONTH(t.FechaCreacion) = @mes)
                      AND (@idProspecto IS NULL OR t.IdProspecto = @idProspecto)
                      AND ISNULL(t.IdTicketMergeDestino, 0) = 0
                    GROUP BY t.IdProspecto, YEAR(t.FechaCreacion), MONTH(t.FechaCreacion)
                    HAVING COUNT(*) >= @minTickets
                )
                SELECT
                    t.IdTicket,
                    t.IdProspecto,
                    t.Titulo,
                    t.Estado,
                    t.Prioridad,
                    t.Categoria,
                    t.Nivel,
                    t.FechaCreacion,
                    t.FechaCierre,
                    (SELECT COUNT(*) FROM ECRMP_HelpDesk_Mensajes m WHERE m.IdTicket = t.IdTicket) AS MensajesCount,
                    YEAR(t.FechaCreacion) AS Año,
                    MONTH(t.FechaCreacion) AS Mes
                FROM ECRMP_HelpDesk_Tickets t
                INNER JOIN GruposCandidatos g
                  ON g.IdProspecto = t.IdProspecto
                 AND YEAR(t.FechaCreacion) = g.Año
                 AND MONTH(t.FechaCreacion) = g.Mes
                WHERE ISNULL(t.IdTicketMergeDestino, 0) = 0
                ORDER BY t.IdProspecto, t.FechaCreacion;";

        // Dapper devuelve filas dinámicas; se proyectan manualmente.
        var rows = (await c.QueryAsync(sql, new { año, mes, idProspecto, minTickets })).ToList();
        // No qualifying groups means no prospect lookup and an empty result.
        if (rows.Count == 0) return Array.Empty<MergeSugerenciaGrupo>();

        // Cargar nombres de prospectos (batch en una sola query)
        var idsProspecto = rows.Select(r => (int)r.IdProspecto).Distinct().ToArray();
        // Dapper expands IN @ids into one parameter per element of the array, so all prospect
        // names are loaded in a single round trip.
        const string sqlProspectos = @"SELECT IdProspecto, NombreCompleto AS Nombre, Empresa
                  FROM ECRMP_Prospectos WHERE IdProspecto IN @ids";
        var prospectos = (await c.QueryAsync<(int IdProspecto, string? Nombre, string? Empresa)>(sqlProspectos, new { ids = idsProspecto }))
            .ToDictionary(p => p.IdProspecto);

        // Rows are regrouped in memory on the same key as the CTE, prospect plus year plus month,
        // so each group matches one candidate group from SQL.
        return rows
            .GroupBy(r => new { IdProspecto = (int)r.IdProspecto, Año = (int)r.Año, Mes = (int)r.Mes })
            .Select(g =>
            {
                // The rows are dynamic. Null text columns become empty strings, and the nullable
                // columns go through as-casts so that DBNull becomes null.
                var tickets = g.Select(r => new MergeSugerenciaTicket
                {
                    IdTicket = (int)r.IdTicket,
                    Titulo = (string)(r.Titulo ?? ""),
                    Estado = (string)(r.Estado ?? ""),
                    Prioridad = (string)(r.Prioridad ?? ""),
                    FechaCreacion = (DateTime)r.FechaCreacion,
                    FechaCierre = r.FechaCierre as DateTime?,
                    Categoria = r.Categoria as string,
                    Nivel = r.Nivel as int?,
                    MensajesCount = (int)r.MensajesCount
                })
                .OrderBy(t => t.FechaCreacion)
                .ToList();

                // A prospect with no row in the dictionary leaves prof as the default tuple, so
                // both names stay null.
                prospectos.TryGetValue(g.Key.IdProspecto, out var prof);
                var grupo = new MergeSugerenciaGrupo
                {
                    IdProspecto = g.Key.IdProspecto,
                    Año = g.Key.Año,
                    Mes = g.Key.Mes,
                    MesNombre = System.Globalization.CultureInfo.GetCultureInfo("es-MX").DateTimeFormat.GetMonthName(g.Key.Mes),
                    ProspectoNombre = prof.Nombre,
                    ProspectoEmpresa = prof.Empresa,
                    Tickets = tickets,
                };

                // ---------- Scoring 0-100 ----------
                // Base: 30 pts por estar en el mismo prospecto+mes (ya agrupados).
                // + Cantidad de tickets (log2 × 8):
                //     2 → +8, 3 → +12, 4 → +16, 6 → +20, 8+ → +24 (cap).
                // + Cercanía temporal (los más apretados suman más):
                //     0-7 días → +20, 8-14 → +10, 15+ → 0.
                // + Misma categoría en TODOS los tickets → +10.
                // + Similitud de palabras clave en títulos (intersect ratio) → hasta +16.
                // ------------------------------------
                int score = 30;
                // Worked values: 5 tickets give log2(5)·8 = 18.6, truncated to 18. 16 tickets give
                // 32, capped at 24.
                score += (int)Math.Min(24, Math.Log2(tickets.Count) * 8); // 8 pts por duplicación

                // Tickets are sorted by date, so last minus first is the span of the group. Days
                // truncates, so 7 days and 23 hours counts as 7 and still earns +20.
                var diasRango = (tickets[^1].FechaCreacion - tickets[0].FechaCreacion).Days;
                grupo.DiasRango = diasRango;
                if (diasRango <= 7) score += 20;
                else if (diasRango <= 14) score += 10;

                var cats = tickets.Where(t => !string.IsNullOrWhiteSpace(t.Categoria)).Select(t => t.Categoria!).Distinct().ToList();
                grupo.Categorias = cats;
                // The +10 requires exactly one distinct category and no ticket with a blank
                // category. One blank category in the group cancels the bonus.
                if (cats.Count == 1 && tickets.All(t => !string.IsNullOrWhiteSpace(t.Categoria))) score += 10;

                // If any title yields no keywords, the group gets no similarity points and
                // PalabrasComunes is left unset.
                var titulosBags = tickets.Select(t => ExtractKeywords(t.Titulo)).ToList();
                if (titulosBags.Count >= 2)
                {
                    if (titulosBags.All(b => b.Count > 0))
                    {
                        // The ratio is keywords shared by every title over all distinct keywords.
                        // {impresora, oficina} and {impresora, atasco} give 1/3, and 0.33·16
                        // truncates to +5.
                        var intersectAll = titulosBags.Aggregate((a, b) => a.Intersect(b).ToHashSet());
                        var unionAll = titulosBags.SelectMany(b => b).Distinct().ToHashSet();
                        var ratio = unionAll.Count == 0 ? 0 : (double)intersectAll.Count / unionAll.Count;
                        score += (int)(ratio * 16);
                        grupo.PalabrasComunes = intersectAll.OrderBy(p => p).ToList();
                    }
                }

                // The highest possible total is 30+24+20+10+16 = 100, and the cap guards that
                // bound. For example, 3 tickets within 5 days with mixed categories and no shared
                // words score 30+12+20 = 62, which is "Medio".
                grupo.Score = Math.Min(100, score);
                grupo.Nivel = grupo.Score >= 75 ? "Alto" : grupo.Score >= 55 ? "Medio" : "Bajo";
                return grupo;
            })
            .Where(g => g.Score >= minScore)
            .OrderByDescending(g => g.Score)
            .ThenByDescending(g => g.Tickets.Count)
            .ToList();
    }

    /// <summary>Extrae palabras clave (longitud ≥4 y no stop-word) de un título para comparar similitud.</summary>
    private static HashSet<string> ExtractKeywords(string? titulo)
    {
        // Words are compared in invariant lowercase after splitting on whitespace and common
        // punctuation. They must be at least four characters long and not in the stop list, which
        // is rebuilt on every call.
        if (string.IsNullOrWhiteSpace(titulo)) return new HashSet<string>();
        var stop = new HashSet<string> {
            "para","sobre","desde","hasta","entre","cuando","donde","como","esto","esta","estos",
            "estas","pero","porque","tambien","tampoco","aunque","mientras","luego","antes","sino",
            "quien","ticket","problema","error","fallo","ayuda","favor"
        };
        return titulo.ToLowerInvariant()
            .Split(new[] { ' ', '.', ',', ';', ':', '-', '_', '/', '\\', '(', ')', '[', ']', '"', '\'', '?', '¿', '!', '¡', '\n', '\r', '\t' }, StringSplitOptions.RemoveEmptyEntries)
            .Where(w => w.Length >= 4 && !stop.Contains(w))
            .ToHashSet();
    }

    // ─────────────────────────────────────────────────────────────
    // Timeline consolidado de un master + merges
    // Muestra todo el histórico de un cliente unificado en un solo ticket master
    // con marcas visuales de cada ticket mergeado (separador con fecha y origen).
    // ─────────────────────────────────────────────────────────────
    public async Task<IEnumerable<TimelineEventoConsolidado>> TimelineConsolidadoAsync(int idMaster)
    {
        // Returns the master's own messages, including copies made by MergeAsync, plus the
        // messages still stored on tickets whose IdTicketMergeDestino points at the master.
        // EsTicketMaster tells the two apart.
        using var c = _db.OpenConnection();

        // Mensajes propios del master + los migrados via merge (IdTicket = master).
        // Cada grupo de tickets mergeados termina marcado por una fila especial con
        // prefijo "⇆ Ticket #X mergeado aquí" que usamos como separador en UI.
        const string sql = @"
                SELECT
                    m.IdMensaje,
                    m.IdTicket,
                    CAST(CASE WHEN m.IdTicket = @master THEN 1 ELSE 0 END AS BIT) AS EsTicketMaster,
                    m.Remitente,
                    m.Cuerpo,
                    m.Interno,
                    m.FechaCreacion,
                    CASE
                        WHEN m.Cuerpo LIKE N'⇆ Ticket #%mergeado aqu%' THEN N'MERGE_MARKER'
                        WHEN m.Cuerpo LIKE N'[Mensaje migrado del ticket #TK-%' THEN N'MENSAJE'
                        WHEN m.Remitente = N'SISTEMA' OR m.Interno = 1 THEN N'SISTEMA'
                        ELSE N'MENSAJE'
                    END AS Tipo
                FROM ECRMP_HelpDesk_Mensajes m
                WHERE m.IdTicket = @master
                   OR m.IdTicket IN (
                        SELECT IdTicket FROM ECRMP_HelpDesk_Tickets
                        WHERE IdTicketMergeDestino = @master
                   )
                ORDER BY m.FechaCreacion ASC, m.IdMensaje ASC;";

        // Tipo is chosen in CASE order: the merge marker first, then copied messages as MENSAJE
        // even when internal, then SISTEMA for the SISTEMA sender or internal rows. Ties on
        // FechaCreacion are ordered by IdMensaje so the sequence stays stable.
        return await c.QueryAsync<TimelineEventoConsolidado>(sql, new { master = idMaster });
    }
}
