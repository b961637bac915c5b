/*
 * Serves the support desk's back-office data: reply templates, recent tickets, operational
 * indicators, agent lists, team and skill assignment, similar-ticket search, ticket merge and
 * split, merge suggestions and a per-prospect timeline. Every method opens its own connections per
 * call, so calls share no state beyond the two injected dependencies. Tickets, teams, skills and
 * templates come from the CRM connection, while user names come from the separate Ecp connection.
 * Assignment links the two by name: member ids are mapped to names, and open tickets are then
 * counted by ResponsableNombre. Only the merge wraps its steps in a transaction.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Extras de Soporte: plantillas de respuesta, tickets recientes, timeline combinado, KPIs operativos de Soporte,
/// detección de tickets similares, merge/split de tickets y asignación por skills y carga dentro de un equipo.
/// </summary>
public partial class HelpDeskExtrasService : IHelpDeskExtrasService
{
    /// <summary>
    /// CRM context that opens both the support database connection and the Ecp connection that
    /// holds the Usuarios table.
    /// </summary>
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Optional; when it is null or its current company is blank, ListarAgentesAsync applies no
    /// company filter.
    /// </summary>
    private readonly ICompanyContext? _company;
    public HelpDeskExtrasService(ICrmDbContext db, ICompanyContext? company) { _db = db; _company = company; }

    /// <summary>
    /// Reads template rows with Eliminado=0, ordered by name.
    /// </summary>
    public async Task<IEnumerable<HelpDeskPlantillaDto>> ListarPlantillasAsync()
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<HelpDeskPlantillaDto>(
            "SELECT IdPlantilla, Nombre, Cuerpo, Categoria, Activa, Atajo, UsuarioCreo, FechaCreacion, FechaModifico FROM HelpDeskPlantillas WHERE Eliminado=0 ORDER BY Nombre");
    }

    /// <summary>
    /// Inserta o actualiza la plantilla. El atajo se normaliza: sin '/' inicial, sin espacios y en minúsculas.
    /// </summary>
    public async Task<int> GuardarPlantillaAsync(HelpDeskPlantillaDto p, string usuario)
    {
        // Normalizes the shortcut so lookups are uniform: " /Saludo Inicial " becomes
        // "saludoinicial", and blank or null input becomes null.
        p.Atajo = string.IsNullOrWhiteSpace(p.Atajo) ? null
            : p.Atajo.Trim().TrimStart('/').Replace(" ", "").ToLowerInvariant();
        // A shortcut made only of slashes and spaces, such as "/", is empty after normalizing and
        // is stored as null rather than as an empty string.
        if (p.Atajo == "") p.Atajo = null;

        using var cn = _db.OpenConnection();
        // A positive id means update; zero or negative means insert. The update path returns the
        // given id even when no row matched it.
        if (p.IdPlantilla > 0)
        {
            // Creator and creation date are left untouched on update; only the editable fields and
            // FechaModifico change.
            await cn.ExecuteAsync("""
                UPDATE HelpDeskPlantillas
                   SET Nombre=@Nombre, Cuerpo=@Cuerpo, Categoria=@Categoria, Activa=@Activa, Atajo=@Atajo,
                       FechaModifico=GETUTCDATE()
                 WHERE IdPlantilla=@IdPlantilla
                """, p);
            return p.IdPlantilla;
        }
        // New rows start with Eliminado=0 and the caller as UsuarioCreo; the identity is read back
        // with SCOPE_IDENTITY in the same batch.
        var newId = await cn.ExecuteScalarAsync<int>("""
            INSERT INTO HelpDeskPlantillas (Nombre, Cuerpo, Categoria, Activa, Atajo, Eliminado, UsuarioCreo, FechaCreacion)
            VALUES (@Nombre, @Cuerpo, @Categoria, @Activa, @Atajo, 0, @CreadoPor, GETUTCDATE());
            SELECT CAST(SCOPE_IDENTITY() AS int);
            """, new { p.Nombre, p.Cuerpo, p.Categoria, p.Activa, p.Atajo, CreadoPor = usuario });
        return newId;
    }

    public async Task EliminarPlantillaAsync(int idPlantilla)
    {
        using var cn = _db.OpenConnection();
        // Soft delete: the row stays and only Eliminado and FechaModifico change, so an unknown id
        // changes nothing and raises no error.
        await cn.ExecuteAsync("UPDATE HelpDeskPlantillas SET Eliminado=1, FechaModifico=GETUTCDATE() WHERE IdPlantilla=@id", new { id = idPlantilla });
    }

    /// <summary>Últimos N tickets creados.</summary>
    public async Task<IEnumerable<HelpDeskTicketReciente>> RecientesAsync(int top = 8)
    {
        using var cn = _db.OpenConnection();
        // TOP takes the parameter directly; the LEFT JOIN keeps tickets without a prospect, whose
        // name and company come back as empty strings.
        return await cn.QueryAsync<HelpDeskTicketReciente>("""
            SELECT TOP (@top) T.IdTicket, T.Titulo, T.Estado, T.Prioridad, T.FechaCreacion,
                ISNULL(P.Nombre,'') AS ProspectoNombre, ISNULL(P.Empresa,'') AS ProspectoEmpresa
              FROM HelpDeskTickets T
              LEFT JOIN Prospectos P ON P.IdProspecto = T.IdProspecto
              WHERE T.Eliminado=0
              ORDER BY T.FechaCreacion DESC
            """, new { top });
    }

    /// <summary>KPIs operativos del módulo Soporte (últimos N días). Separados del BI de ventas por definición.</summary>
    public async Task<object> KpisOperativosAsync(int dias = 30, string? soloDe = null)
    {
        // Clamps the window to 1–365 days before any query runs, so 0 becomes 1 and 500 becomes
        // 365.
        if (dias < 1) dias = 1; if (dias > 365) dias = 365;
        try
        {
            // Only SqlException is caught below; any other failure still propagates to the caller.
            return await CalcularKpisOperativosAsync(dias, soloDe);
        }
        /* Sin BD provisionada o tabla ausente: la página de Soporte sigue respondiendo, en vez de un 500
           que tira la página completa. */
        catch (Microsoft.Data.SqlClient.SqlException)
        {
            // The fallback has a different shape from the normal result, so consumers tell them
            // apart by the disponible flag.
            return new { disponible = false, motivo = "Los indicadores de Soporte no están disponibles." };
        }
    }

    /// <summary>
    /// Runs five statements in one batch, all sharing the same day window and the optional DePerfil
    /// filter, where null means every profile.
    /// </summary>
    private async Task<object> CalcularKpisOperativosAsync(int dias, string? soloDe)
    {
        using var cn = _db.OpenConnection();
        // A closed ticket counts as compliant when the whole hours from creation to close are at
        // most its SlaRespuestaHoras. First response is the earliest non-deleted message with
        // TipoAutor 'Usuario'. CROSS APPLY drops tickets that have no such message, while the
        // backlog's OUTER APPLY keeps them so they can be counted as unanswered.
        using var multi = await cn.QueryMultipleAsync("""
            -- SLA: cerrados en la ventana y cuántos dentro de su SLA
            SELECT COUNT(*) AS cerrados,
                   SUM(CASE WHEN DATEDIFF(hour, T.FechaCreacion, T.FechaCierre) <= T.SlaRespuestaHoras THEN 1 ELSE 0 END) AS dentroSla
              FROM HelpDeskTickets T
             WHERE T.Eliminado=0 AND T.Estado='Cerrado' AND T.FechaCierre >= DATEADD(day, -@dias, GETUTCDATE())
               AND (@soloDe IS NULL OR T.DePerfil=@soloDe);

            -- Primera respuesta del agente
            SELECT COUNT(*) AS respondidos, AVG(CAST(DATEDIFF(minute, T.FechaCreacion, R.FechaEnvio) AS float)) AS minutosPromedio
              FROM HelpDeskTickets T
              CROSS APPLY (SELECT TOP 1 M.FechaEnvio FROM HelpDeskMensajes M
                            WHERE M.IdTicket=T.IdTicket AND M.TipoAutor='Usuario' AND M.Eliminado=0
                            ORDER BY M.FechaEnvio) R
             WHERE T.Eliminado=0 AND T.FechaCreacion >= DATEADD(day, -@dias, GETUTCDATE())
               AND (@soloDe IS NULL OR T.DePerfil=@soloDe);

            -- Backlog actual
            SELECT COUNT(*) AS abiertos,
                   SUM(CASE WHEN R.FechaEnvio IS NULL THEN 1 ELSE 0 END) AS sinPrimeraRespuesta,
                   AVG(CAST(DATEDIFF(hour, T.FechaCreacion, GETUTCDATE()) AS float)) AS antiguedadHorasPromedio,
                   SUM(CASE WHEN DATEDIFF(hour, T.FechaCreacion, GETUTCDATE()) > T.SlaRespuestaHoras THEN 1 ELSE 0 END) AS slaVencido
              FROM HelpDeskTickets T
              OUTER APPLY (SELECT TOP 1 M.FechaEnvio FROM HelpDeskMensajes M
                            WHERE M.IdTicket=T.IdTicket AND M.TipoAutor='Usuario' AND M.Eliminado=0
                            ORDER BY M.FechaEnvio) R
             WHERE T.Eliminado=0 AND T.Estado='Abierto'
               AND (@soloDe IS NULL OR T.DePerfil=@soloDe);

            -- Reabiertos en la ventana
            SELECT COUNT(*)
              FROM HelpDeskTickets T
             WHERE T.Eliminado=0 AND T.FechaReapertura >= DATEADD(day, -@dias, GETUTCDATE())
               AND (@soloDe IS NULL OR T.DePerfil=@soloDe);

            -- Tickets por canal
            SELECT ISNULL(T.CanalOrigen, N'') AS canal, COUNT(*) AS total
              FROM HelpDeskTickets T
             WHERE T.Eliminado=0 AND T.FechaCreacion >= DATEADD(day, -@dias, GETUTCDATE())
               AND (@soloDe IS NULL OR T.DePerfil=@soloDe)
             GROUP BY ISNULL(T.CanalOrigen, N'')
             ORDER BY total DESC;
            """, new { dias, soloDe });
        // Result sets must be read in the same order as the SELECTs in the batch. SUM and AVG
        // return NULL when no row matches, hence the nullable fields.
        var sla = await multi.ReadFirstAsync<(int cerrados, int? dentroSla)>();
        var primera = await multi.ReadFirstAsync<(int respondidos, double? minutosPromedio)>();
        var backlog = await multi.ReadFirstAsync<(int abiertos, int? sinPrimeraRespuesta, double? antiguedadHoras, int? slaVencido)>();
        var reabiertos = await multi.ReadFirstAsync<int>();
        var canales = (await multi.ReadAsync<(string canal, int total)>()).ToList();
        // Compliance comes from the first set: 40 closed tickets with 31 inside SLA give 31*100/40
        // = 77.5. With no closed tickets it is null instead of a division by zero. Averages are
        // rounded to one decimal, and missing sums become 0.
        return new
        {
            dias,
            sla = new
            {
                cerrados = sla.cerrados,
                dentroSla = sla.dentroSla ?? 0,
                cumplimientoPct = sla.cerrados > 0 ? Math.Round(sla.dentroSla.GetValueOrDefault() * 100.0 / sla.cerrados, 1) : (double?)null
            },
            primeraRespuesta = new
            {
                respondidos = primera.respondidos,
                minutosPromedio = primera.minutosPromedio.HasValue ? Math.Round(primera.minutosPromedio.Value, 1) : (double?)null
            },
            backlog = new
            {
                abiertos = backlog.abiertos,
                sinPrimeraRespuesta = backlog.sinPrimeraRespuesta ?? 0,
                slaVencido = backlog.slaVencido ?? 0,
                antiguedadHorasPromedio = backlog.antiguedadHoras.HasValue ? Math.Round(backlog.antiguedadHoras.Value, 1) : (double?)null
            },
            reabiertos,
            canales = canales.Select(x => new { canal = x.canal, total = x.total })
        };
    }

    /// <summary>
    /// Agentes asignables: primero los usuarios que son miembros de algún equipo de Soporte; si no hay, los usuarios
    /// activos y, en último caso, todos. Se filtra por la empresa actual cuando la tabla de usuarios la registra.
    /// </summary>
    public async Task<IEnumerable<HelpDeskAgenteDto>> ListarAgentesAsync()
    {
        // A blank current company counts as no company, so no filter is added later.
        var empActual = string.IsNullOrWhiteSpace(_company?.EmpresaActual) ? null : _company!.EmpresaActual!.Trim();
        List<int> ids;
        using (var cn = _db.OpenConnection())
        {
            // Team membership comes from the support database; DISTINCT lists a user who belongs
            // to several teams only once.
            ids = (await cn.QueryAsync<int>("SELECT DISTINCT IdUsuario FROM HelpDeskEquipoMiembros")).ToList();
        }

        // Usuarios is reached through the Ecp connection, so the rest of the method uses it.
        using var ecp = _db.OpenEcpConnection();
        var filtroEmpresa = "";
        if (empActual != null)
        {
            bool tieneEmpresa;
            try
            {
                // COL_LENGTH returns NULL when Usuarios has no Empresa column. The filter is
                // appended only when the column exists, and any error while checking is treated as
                // a missing column.
                tieneEmpresa = await ecp.ExecuteScalarAsync<int>(
                    "SELECT CASE WHEN COL_LENGTH('Usuarios','Empresa') IS NULL THEN 0 ELSE 1 END") == 1;
            }
            catch { tieneEmpresa = false; }
            // Only this fixed text is concatenated into the SQL; the company value travels as the
            // @empActual parameter.
            if (tieneEmpresa) filtroEmpresa = " AND U.Empresa=@empActual";
        }

        // With no team members this step is skipped. With members, the team list is returned only
        // if at least one of them passes the company filter.
        if (ids.Count > 0)
        {
            var porEquipo = (await ecp.QueryAsync<HelpDeskAgenteDto>(
                "SELECT U.IdUsuario AS IdHelpDeskAgente, U.Nombre FROM Usuarios U WHERE U.IdUsuario IN @ids" + filtroEmpresa + " ORDER BY U.Nombre",
                new { ids, empActual })).ToList();
            if (porEquipo.Count > 0) return porEquipo;
        }

        // Second fallback when no team member qualifies: active users, ordered by name.
        var activos = (await ecp.QueryAsync<HelpDeskAgenteDto>(
            "SELECT U.IdUsuario AS IdHelpDeskAgente, U.Nombre FROM Usuarios U WHERE U.Activo=1" + filtroEmpresa + " ORDER BY U.Nombre",
            new { empActual })).ToList();
        if (activos.Count > 0) return activos;

        // Last fallback drops the Activo condition and returns every user that passes the company
        // filter, which may be none.
        return (await ecp.QueryAsync<HelpDeskAgenteDto>(
            "SELECT U.IdUsuario AS IdHelpDeskAgente, U.Nombre FROM Usuarios U WHERE 1=1" + filtroEmpresa + " ORDER BY U.Nombre",
            new { empActual })).ToList();
    }

    /// <summary>
    /// Counts agent replies per agent in the range. BETWEEN includes both endpoints, so a hasta at
    /// midnight leaves out the rest of that day. Only messages whose AutorId matches a non-deleted
    /// HelpDeskAgentes row are counted, and agents without replies do not appear.
    /// </summary>
    public async Task<IEnumerable<HelpDeskTiempoAgenteReporte>> ReporteTiempoAgenteAsync(DateTime desde, DateTime hasta)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<HelpDeskTiempoAgenteReporte>("""
            SELECT A.Nombre AS Agente, COUNT(M.IdMensaje) AS Respuestas, COUNT(DISTINCT M.IdTicket) AS Tickets,
                   AVG(M.SegundosUltimaRevision) AS PromedioSegundos
              FROM HelpDeskMensajes M JOIN HelpDeskAgentes A ON A.IdHelpDeskAgente=M.AutorId
              WHERE M.TipoAutor='Usuario' AND M.Eliminado=0 AND A.Eliminado=0 AND M.FechaEnvio BETWEEN @desde AND @hasta
              GROUP BY A.IdHelpDeskAgente, A.Nombre ORDER BY Respuestas DESC, A.Nombre
            """, new { desde, hasta });
    }

    // -- Skills y equipos (asignación por skill + carga) --
    public async Task<IEnumerable<HelpDeskEquipoDto>> ListarEquiposAsync()
    {
        using var cn = _db.OpenConnection();
        // Lists non-deleted teams, active and inactive alike, ordered by name.
        return await cn.QueryAsync<HelpDeskEquipoDto>("SELECT IdEquipo, Nombre, Activo, Round0 FROM HelpDeskEquipos WHERE Eliminado=0 ORDER BY Nombre");
    }

    public async Task<IEnumerable<HelpDeskSkillDto>> ListarSkillsAsync()
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<HelpDeskSkillDto>("SELECT IdSkill, Nombre FROM HelpDeskSkills WHERE Eliminado=0 ORDER BY Nombre");
    }

    /// <summary>Marca el equipo (y los skills requeridos) en el ticket.</summary>
    public async Task AsignarEquipoAsync(int idTicket, AsignarEquipoReq req)
    {
        using var cn = _db.OpenConnection();
        // Both columns are overwritten on every call, so sending null skills clears the earlier
        // requirement.
        await cn.ExecuteAsync("UPDATE HelpDeskTickets SET IdEquipo=@e, SkillsRequeridos=@s WHERE IdTicket=@id",
            new { id = idTicket, e = req.IdEquipo, s = req.SkillsRequeridos });
    }

    /// <summary>
    /// Elige al miembro del equipo con más skills que coinciden con los requeridos por el ticket y, a igualdad,
    /// con menos tickets abiertos; el empate final se resuelve por nombre.
    /// </summary>
    public async Task<string?> ElegirMiembroMenosCargadoAsync(int idEquipo, int idTicket = 0)
    {
        using var cn = _db.OpenConnection();
        var miembros = (await cn.QueryAsync<int>(
            "SELECT IdUsuario FROM HelpDeskEquipoMiembros WHERE IdEquipo=@e",
            new { e = idEquipo })).ToList();
        // Returns null when the team has no members, or below when none of the member ids exists
        // in Usuarios.
        if (miembros.Count == 0) return null;

        using var ecp = _db.OpenEcpConnection();
        var usuarios = (await ecp.QueryAsync<(int Id, string Nombre)>(
            "SELECT IdUsuario, Nombre FROM Usuarios WHERE IdUsuario IN @ids",
            new { ids = miembros })).ToList();
        if (usuarios.Count == 0) return null;
        // From here on, candidates are identified by name, because open-ticket load is stored as
        // ResponsableNombre and not as a user id.
        var nombres = usuarios.Select(x => x.Nombre).ToList();

        // Members with no open tickets are absent from the dictionary and count as load 0 below.
        // Ordinal comparison means names must match exactly, including case.
        var cargas = (await cn.QueryAsync<(string Responsable, int Cnt)>(
            "SELECT T.ResponsableNombre, COUNT(*) FROM HelpDeskTickets T WHERE T.Eliminado=0 AND T.Estado='Abierto' AND T.ResponsableNombre IN @us GROUP BY T.ResponsableNombre",
            new { us = nombres })).ToDictionary(x => x.Responsable, x => x.Cnt, StringComparer.Ordinal);
        // Skill score per member name; members without any matching skill stay absent and count as
        // 0.
        var score = new Dictionary<string, int>(StringComparer.Ordinal);

        // Without a ticket id (the default 0), every score is 0 and the choice depends only on
        // load and then name.
        if (idTicket > 0)
        {
            var skillTicket = await cn.ExecuteScalarAsync<string?>(
                "SELECT SkillsRequeridos FROM HelpDeskTickets WHERE IdTicket=@id",
                new { id = idTicket });

            if (!string.IsNullOrWhiteSpace(skillTicket))
            {
                // Matching is a case-insensitive substring test of each skill name against the raw
                // required text. With "Facturación, SQL" required, a member with skills SQL and
                // Redes scores 1. A skill name that occurs inside a longer word of that text also
                // counts.
                var reqLower = skillTicket.ToLowerInvariant();
                var skillsMiembros = (await cn.QueryAsync<(int IdUsuario, string Skill)>(
                    "SELECT M.IdUsuario, S.Nombre FROM HelpDeskAgenteSkills M JOIN HelpDeskSkills S ON S.IdSkill=M.IdSkill WHERE M.IdUsuario IN @ids AND S.Eliminado=0",
                    new { ids = miembros })).ToList();
                var nombrePorId = usuarios.ToDictionary(x => x.Id, x => x.Nombre);
                foreach (var grupo in skillsMiembros.GroupBy(x => x.IdUsuario))
                {
                    // Skill rows for ids that are absent from Usuarios are ignored.
                    if (!nombrePorId.TryGetValue(grupo.Key, out var nombre)) continue;
                    var coincidencias = grupo.Count(x => !string.IsNullOrWhiteSpace(x.Skill) && reqLower.Contains(x.Skill.ToLowerInvariant()));
                    if (coincidencias > 0) score[nombre] = coincidencias;
                }
            }
        }

        // Score is compared first, then load, then name in ordinal order. For example, A with
        // score 2 and 5 open tickets, B with score 2 and 3, and C with score 0 and 0 give B.
        return nombres
            .OrderByDescending(u => score.TryGetValue(u, out var s) ? s : 0)
            .ThenBy(u => cargas.TryGetValue(u, out var c) ? c : 0)
            .ThenBy(u => u)
            .First();
    }

    /// <summary>
    /// Tickets del mismo prospecto cuyo título comparte alguna palabra (4+ letras) con el título dado; los más
    /// recientes primero. Top N.
    /// </summary>
    public async Task<IEnumerable<HelpDeskTicketSimilar>> SimilaresAsync(int? idTicket, int? idProspecto, string? titulo, int limit = 5, string? soloDe = null)
    {
        using var cn = _db.OpenConnection();
        // When an id is given but the prospect or title is missing, the ticket row supplies them.
        // ??= replaces only nulls, so a blank but non-null title stays blank and gives an empty
        // result below.
        if (idTicket.HasValue && (!idProspecto.HasValue || string.IsNullOrWhiteSpace(titulo)))
        {
            var fromId = await cn.QueryFirstOrDefaultAsync<(int IdProspecto, string Titulo)?>(
                "SELECT T.IdProspecto, T.Titulo FROM HelpDeskTickets T WHERE T.IdTicket=@id AND T.Eliminado=0",
                new { id = idTicket });
            // An unknown or deleted source ticket gives an empty result rather than an error.
            if (fromId is null) return Array.Empty<HelpDeskTicketSimilar>();
            idProspecto ??= fromId.Value.IdProspecto;
            titulo ??= fromId.Value.Titulo;
        }
        if (!idProspecto.HasValue || string.IsNullOrWhiteSpace(titulo)) return Array.Empty<HelpDeskTicketSimilar>();

        // Splits on spaces only and keeps words of four or more characters, punctuation included.
        // It wraps them for LIKE and takes at most four: "Error al facturar pedido" gives %Error%,
        // %facturar% and %pedido%.
        var palabras = titulo.Split(' ', StringSplitOptions.RemoveEmptyEntries)
            .Where(p => p.Length >= 4).Select(p => "%" + p + "%").Take(4).ToList();
        // Titles made only of short words produce no filter and therefore no results.
        if (palabras.Count == 0) return Array.Empty<HelpDeskTicketSimilar>();

        var pFilter = new DynamicParameters();
        pFilter.Add("@IdP", idProspecto.Value);
        // With no ticket id this is 0 rather than NULL, so the exclusion compares ticket ids
        // against 0.
        pFilter.Add("@ExcluirId", idTicket.GetValueOrDefault());
        pFilter.Add("@Lim", limit);
        pFilter.Add("@DePerfil", soloDe); // scope por perfil: en Soporte se compara solo contra el perfil del agente

        /* LIKE paramétrico — NO interpolar la palabra al SQL (el título es texto libre del visitante: inyección) */
        var orPalabras = string.Join(" OR ", Enumerable.Range(0, palabras.Count).Select(i => $"T.Titulo LIKE @P{i}"));
        // Each word gets its own numbered parameter, matching the @P{i} names in the OR clause, so
        // the SQL text holds only parameter names.
        for (int i = 0; i < palabras.Count; i++) pFilter.Add($"@P{i}", palabras[i]);
        // A match on any one word is enough. Results are limited to the prospect, the optional
        // profile and Lim rows, newest first.
        var sql = @"
                SELECT TOP (@Lim) T.IdTicket, T.Titulo, T.Estado, T.Prioridad, T.FechaCreacion,
                    ISNULL(P.Nombre,'') AS ProspectoNombre, ISNULL(P.Empresa,'') AS ProspectoEmpresa,
                    T.DePerfil AS MotivoPerfil
                  FROM HelpDeskTickets T
                  LEFT JOIN Prospectos P ON P.IdProspecto = T.IdProspecto
                  WHERE T.IdProspecto=@IdP AND T.Eliminado=0
                    AND (@ExcluirId IS NULL OR T.IdTicket<>@ExcluirId)
                    AND (@DePerfil IS NULL OR T.DePerfil=@DePerfil)
                    AND (" + orPalabras + @")
                  ORDER BY T.FechaCreacion DESC";
        return await cn.QueryAsync<HelpDeskTicketSimilar>(sql, pFilter);
    }

    /// <summary>Merge: copia mensajes del ticket origen al destino (mismo prospecto), marca el origen como Mergeado y deja traza.</summary>
    public async Task<bool> MergeAsync(int idOrigen, MergeTicketReq req, string usuario)
    {
        using var cn = _db.OpenConnection();
        // All reads and writes share one transaction; any failure rolls everything back and
        // rethrows, so the method returns true or throws, never false.
        using var tx = cn.BeginTransaction();
        try
        {
            var origen = await cn.ExecuteScalarAsync<int?>("SELECT IdProspecto FROM HelpDeskTickets WHERE IdTicket=@id AND Eliminado=0", new { id = idOrigen }, tx);
            var destino = await cn.ExecuteScalarAsync<int?>("SELECT IdProspecto FROM HelpDeskTickets WHERE IdTicket=@id AND Eliminado=0", new { id = req.IdTicketDestino }, tx);
            // Both tickets must exist, be non-deleted and belong to the same prospect; otherwise
            // InvalidOperationException aborts the merge before anything is written.
            if (!origen.HasValue || !destino.HasValue || origen.Value != destino.Value) throw new InvalidOperationException("Ticket origen o destino no válido");

            // Messages are copied, not moved: the origin keeps its rows, and the destination gets
            // duplicates that keep the author, privacy flag and original send time.
            await cn.ExecuteAsync("""
                INSERT INTO HelpDeskMensajes (IdTicket, TipoAutor, AutorId, AutorNombre, Cuerpo, Privado, FechaEnvio)
                SELECT @dest, M.TipoAutor, M.AutorId, M.AutorNombre, M.Cuerpo, M.Privado, M.FechaEnvio FROM HelpDeskMensajes M
                 WHERE M.IdTicket=@orig AND M.Eliminado=0
                 ORDER BY M.FechaEnvio, M.IdMensaje;
                """, new { orig = idOrigen, dest = req.IdTicketDestino }, tx);

            // The origin stays in the table with state Mergeado and IdDerivadoDe pointing at the
            // destination; it is not soft-deleted.
            await cn.ExecuteAsync("UPDATE HelpDeskTickets SET Estado=N'Mergeado', IdDerivadoDe=@b, UsuarioModifico=@por, FechaModifico=GETUTCDATE() WHERE IdTicket=@a",
                new { a = idOrigen, b = req.IdTicketDestino, por = usuario }, tx);

            // The trace note is public (Privado 0) on the destination, authored by the caller with
            // AutorId 0. A null reason is written as "sin especificar".
            await cn.ExecuteAsync("""
                INSERT INTO HelpDeskMensajes (IdTicket, TipoAutor, AutorId, AutorNombre, Cuerpo, Privado, FechaEnvio)
                VALUES (@dest, N'Usuario', 0, @por, @msg, 0, GETUTCDATE())
                """, new { dest = req.IdTicketDestino, por = usuario,
                    msg = $"Ticket combinado desde Caso #{idOrigen}. Razón: {req.Razon ?? "sin especificar"}" }, tx);

            tx.Commit();
            return true;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>Split: crea un ticket derivado en el mismo prospecto (mismo responsable y nivel) y deja traza en el original.</summary>
    public async Task<int> SplitAsync(int idPadre, SplitTicketReq req, string usuario)
    {
        using var cn = _db.OpenConnection();
        // The child inherits prospect, responsible name and level from the parent. A missing or
        // deleted parent raises ArgumentException before any insert.
        var padre = await cn.QueryFirstOrDefaultAsync<(int IdProspecto, string Responsable, int Nivel)?>(
            "SELECT IdProspecto, ResponsableNombre, Nivel FROM HelpDeskTickets WHERE IdTicket=@id AND Eliminado=0", new { id = idPadre });
        if (padre is null) throw new ArgumentException("Ticket original no válido");
        // Asunto and Titulo both take the new title. A null description becomes empty and a null
        // priority becomes Media. Channel and profile are fixed to Puente and Soporte, and
        // IdDerivadoDe links the child back to the parent.
        var idNuevo = await cn.ExecuteScalarAsync<int>("""
            INSERT INTO HelpDeskTickets (IdProspecto, Asunto, Titulo, Descripcion, Estado, Prioridad, CanalOrigen, ResponsableNombre, Nivel, UsuarioCreo, FechaCreacion, DePerfil, IdDerivadoDe)
            VALUES(@p, @titulo, @titulo, ISNULL(@desc, N''), N'Abierto', ISNULL(@prio, N'Media'), N'Puente', @asig, @nivel, @por, GETUTCDATE(), N'Soporte', @padre);
            SELECT CAST(SCOPE_IDENTITY() AS int);
            """, new { p = padre.Value.IdProspecto, titulo = req.TituloNuevo, desc = req.Descripcion, prio = req.Prioridad,
                asig = padre.Value.Responsable, por = usuario, nivel = padre.Value.Nivel, padre = idPadre });
        // The trace goes on the parent as a private note (Privado 1) that names the new ticket's
        // id.
        await cn.ExecuteAsync("""
            INSERT INTO HelpDeskMensajes (IdTicket, TipoAutor, AutorId, AutorNombre, Cuerpo, Privado, FechaEnvio)
            VALUES (@a, N'Usuario', 0, @por, CONCAT(N'Se derivó el Caso #', @b), 1, GETUTCDATE())
            """, new { a = idPadre, b = idNuevo, por = usuario });
        return idNuevo;
    }

    /// <summary>Sugerencias de unión: grupos por prospecto+mes de tickets parecidos, con puntaje.</summary>
    public async Task<IEnumerable<MergeSugerenciaGrupo>> SugerenciasMergeAsync(int año, int? mes, int? idProspecto, int minTickets, int minScore)
    {
        // A group needs at least two tickets, so lower values are raised to 2.
        if (minTickets < 2) minTickets = 2;
        using var cn = _db.OpenConnection();
        // A missing or out-of-range month means the whole year. Mes 13 gives 1 January up to 1
        // January of the next year, and mes 3 gives 1 March up to, but not including, 1 April.
        int m = (mes.HasValue && mes.Value >= 1 && mes.Value <= 12) ? mes.Value : 0;
        DateTime fi = m > 0 ? new DateTime(año, m, 1) : new DateTime(año, 1, 1);
        DateTime ff = m > 0 ? fi.AddMonths(1) : fi.AddYears(1);

        // The correlated subquery keeps only tickets whose prospect has at least minTickets
        // non-deleted tickets in the same calendar month. Each row also carries its count of
        // non-deleted messages.
        var rows = await cn.QueryAsync<object>("""
            SELECT T.IdProspecto, YEAR(T.FechaCreacion) AS Año, MONTH(T.FechaCreacion) AS Mes,
                   T.IdTicket, T.Titulo, T.Estado, T.Prioridad, T.FechaCreacion, T.FechaCierre, T.Categoria, T.Nivel,
                   (SELECT COUNT(*) FROM HelpDeskMensajes M WHERE M.IdTicket=T.IdTicket AND M.Eliminado=0) AS MensajesCount
              FROM HelpDeskTickets T
             WHERE T.Eliminado=0 AND T.FechaCreacion>=@desde AND T.FechaCreacion<@hasta
               AND (@idProspecto IS NULL OR T.IdProspecto=@idProspecto)
               AND (SELECT COUNT(*) FROM HelpDeskTickets X
                     WHERE X.IdProspecto=T.IdProspecto AND X.Eliminado=0
                       AND YEAR(X.FechaCreacion)=YEAR(T.FechaCreacion) AND MONTH(X.FechaCreacion)=MONTH(T.FechaCreacion)) >= @minTickets
             ORDER BY T.IdProspecto, T.FechaCreacion
            """, new { desde = fi, hasta = ff, idProspecto, minTickets });

        var lista = rows.ToList();
        if (lista.Count == 0) return Array.Empty<MergeSugerenciaGrupo>();

        // Resolvemos los prospectos en una segunda query paramétrica (agrega empresa para mostrarla) — IDs numéricos, no hay inyección posible
        var ids = lista.Select(r => (int)((dynamic)r).IdProspecto).Distinct().ToArray();
        // Prospect names come from a second query over the distinct prospect ids of the rows. The
        // rows are untyped Dapper rows read through dynamic, so each column is cast explicitly.
        var prospectos = await cn.QueryAsync<(int Id, string Nombre, string Empresa)>(
            "SELECT IdProspecto AS Id, ISNULL(Nombre,'') AS Nombre, ISNULL(Empresa,'') AS Empresa FROM Prospectos WHERE IdProspecto IN @ids", new { ids });
        var prospectosDict = prospectos.ToDictionary(p => p.Id);

        // One group per prospect, year and month, matching the grouping used by the subquery
        // filter.
        var grupos = lista.GroupBy(r => new
        {
            IdProspecto = (int)((dynamic)r).IdProspecto,
            Año = (int)((dynamic)r).Año,
            Mes = (int)((dynamic)r).Mes
        }).Select(g =>
        {
            // Tickets are sorted by creation so that the first and last give the day span below.
            var tks = g.Select(r => new MergeSugerenciaTicket()
            {
                IdTicket = ((dynamic)r).IdTicket,
                Titulo = ((dynamic)r).Titulo ?? "",
                Estado = ((dynamic)r).Estado ?? "",
                Prioridad = ((dynamic)r).Prioridad ?? "",
                FechaCreacion = ((dynamic)r).FechaCreacion,
                FechaCierre = ((dynamic)r).FechaCierre as DateTime?,
                Categoria = ((dynamic)r).Categoria as string,
                Nivel = ((dynamic)r).Nivel as int?,
                MensajesCount = ((dynamic)r).MensajesCount
            }).OrderBy(t => t.FechaCreacion).ToList();

            // A prospect absent from Prospectos leaves the default tuple, so its name and company
            // are null.
            var info = prospectosDict.TryGetValue(g.Key.IdProspecto, out var nom) ? nom : default;
            var g2 = new MergeSugerenciaGrupo()
            {
                IdProspecto = g.Key.IdProspecto, Año = g.Key.Año, Mes = g.Key.Mes,
                MesNombre = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(g.Key.Mes),
                ProspectoNombre = info.Nombre, ProspectoEmpresa = info.Empresa,
                Tickets = tks
            };

            // Scoring starts at 25. Each ticket beyond the first adds 15, capped at 40, so three
            // tickets add 30 and four or more add 40.
            int score = 25; // Same month
            score += Math.Min(40, (tks.Count - 1) * 15);

            // Whole days between the first and last creation, with fractional days truncated. A
            // span of 7 or less adds 20; up to 31 adds 10.
            int diasRango = (tks[tks.Count - 1].FechaCreacion - tks[0].FechaCreacion).Days;
            g2.DiasRango = diasRango;
            if (diasRango <= 7) score += 20;
            else if (diasRango <= 31) score += 10;

            g2.Categorias = tks.Where(t => !string.IsNullOrWhiteSpace(t.Categoria)).Select(t => t.Categoria!).Distinct().ToList();
            // Adds 10 only when every ticket has a category and all share the same one.
            if (g2.Categorias.Count == 1 && tks.All(t => !string.IsNullOrWhiteSpace(t.Categoria))) score += 10;

            var titles = tks.Select(t => PalabrasAsuntoParaMerge(t.Titulo)).ToList();
            // Title similarity is the share of words common to all titles over all distinct words,
            // times 30 and truncated. Any title with no usable words turns this part off.
            if (titles.Count >= 2 && titles.All(t => t.Count > 0))
            {
                var common = titles.Aggregate((a, b) => a.Intersect(b).ToHashSet());
                var all = titles.SelectMany(t => t).Distinct().ToHashSet();
                double ratio = all.Count == 0 ? 0 : (double)common.Count / all.Count;
                // Example: common words {factura, error} out of 5 distinct words give 0.4*30 = 12.
                score += (int)(ratio * 30);
                g2.PalabrasComunes = common.OrderBy(p => p).ToList();
            }

            // Worked total: three tickets within 5 days, one shared category and ratio 0.4 give
            // 25+30+20+10+12 = 97, level Alta. Scores cap at 99; 75 or more is Alta, 55 or more is
            // Media, anything lower is Baja. Groups under minScore are dropped, and the rest sort
            // by score, then by size.
            g2.Score = Math.Min(99, score);
            g2.Nivel = g2.Score >= 75 ? "Alta" : g2.Score >= 55 ? "Media" : "Baja";
            return g2;
        }).Where(g => g.Score >= minScore).OrderByDescending(g => g.Score).ThenByDescending(g => g.Tickets.Count).ToList();

        return grupos;
    }

    /// <summary>Timeline combinado: mensajes de los tickets del prospecto en el tiempo, marcando los derivados de un split.</summary>
    public async Task<IEnumerable<TimelineEventoConsolidado>> TimelineConsolidadoAsync(int idMaster)
    {
        using var cn = _db.OpenConnection();
        // idMaster is compared with IdProspecto, so every non-deleted ticket of that prospect
        // appears. The LEFT JOIN gives a ticket without messages one row with null message fields.
        // Ordering by ticket creation and then send time groups the timeline per ticket rather
        // than interleaving it. EsDerivado is set for split children and for merged origins, since
        // both write IdDerivadoDe.
        const string sql = """
            SELECT T.IdTicket AS IdTicket, T.Titulo, T.FechaCreacion, M.IdMensaje, M.TipoAutor, M.AutorNombre, M.Cuerpo,
                   CAST(CASE WHEN T.IdDerivadoDe IS NOT NULL THEN 1 ELSE 0 END AS BIT) AS EsDerivado, ISNULL(AD.Nombre,'') AS DeByNombre
              FROM HelpDeskTickets T
              LEFT JOIN HelpDeskTickets AD ON AD.IdTicket = T.IdDerivadoDe AND AD.Eliminado=0
              LEFT JOIN HelpDeskMensajes M ON M.IdTicket = T.IdTicket AND M.Eliminado=0
             WHERE T.IdProspecto=@master AND T.Eliminado=0
             ORDER BY T.FechaCreacion, M.FechaEnvio
            """;
        return await cn.QueryAsync<TimelineEventoConsolidado>(sql, new { master = idMaster });
    }
}
