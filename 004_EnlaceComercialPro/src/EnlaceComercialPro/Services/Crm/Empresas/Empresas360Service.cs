/*
 * Serves the company 360 screens over the CRM database: it reads and edits the parent/child
 * company hierarchy, lists and edits the account team, merges events from several tables into one
 * timeline, and reads and writes extra per-company fields. Every method opens its own connection
 * from the injected context, runs Dapper queries and disposes the connection when it returns, so
 * calls share no state beyond the context. The two hierarchy-editing methods use the same
 * recursive descendant query. GetEmpresasDisponiblesParaPadreAsync uses it to filter the list of
 * parents offered, and CambiarPadreAsync repeats the cycle check itself before saving.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

public class Empresas360Service : IEmpresas360Service
{
    private readonly ICrmDbContext _db;

    public Empresas360Service(ICrmDbContext db) => _db = db;

    /// <summary>
    /// Returns the subtree under idEmpresaRaiz as nested nodes, and an empty list when no company
    /// has that id.
    /// </summary>
    public async Task<List<EmpresaJerarquiaNodo>> GetJerarquiaCompletaAsync(int idEmpresaRaiz)
    {
        using var cn = _db.OpenConnection();

        // The anchor row is the requested company at depth 0, and each recursive step adds the
        // direct children of the previous level. The Profundidad < 10 filter stops at depth 10,
        // which stays within MAXRECURSION 10. Ordering by depth puts every parent row before its
        // children.
        const string sqlTree = @"
                ;WITH Tree AS (
                    SELECT IdEmpresa, IdEmpresaPadre, RazonSocial, RFC, Sector, 0 AS Profundidad
                    FROM ECRMP_Empresas WHERE IdEmpresa = @id
                    UNION ALL
                    SELECT e.IdEmpresa, e.IdEmpresaPadre, e.RazonSocial, e.RFC, e.Sector, t.Profundidad + 1
                    FROM ECRMP_Empresas e
                    INNER JOIN Tree t ON e.IdEmpresaPadre = t.IdEmpresa
                    WHERE t.Profundidad < 10
                )
                SELECT * FROM Tree ORDER BY Profundidad, RazonSocial
                OPTION (MAXRECURSION 10)";
        var all = (await cn.QueryAsync<EmpresaJerarquiaNodo>(sqlTree, new { id = idEmpresaRaiz })).ToList();

        // Construir el árbol en memoria: meter cada nodo en los hijos de su padre.
        var dict = all.ToDictionary(e => e.IdEmpresa);
        var root = new List<EmpresaJerarquiaNodo>();
        foreach (var e in all)
        {
            // Example: for root 5 with children 7 and 9, nodes 7 and 9 find parent 5 in the
            // dictionary and go into its Hijos. The parent of 5 is not in the result set, so 5
            // lands in the returned list. The id comparison keeps a row whose parent id equals its
            // own id out of its own Hijos.
            if (e.IdEmpresaPadre is int padre && dict.TryGetValue(padre, out var padreNodo)
                && padreNodo.IdEmpresa != e.IdEmpresa)
                padreNodo.Hijos.Add(e);
            else
                root.Add(e); // empresa raíz de la consulta (sin padre relevante)
        }
        return root;
    }

    /// <summary>
    /// Returns the active companies that may be offered as a new parent for idEmpresa, sorted by
    /// RazonSocial.
    /// </summary>
    public async Task<List<Empresa>> GetEmpresasDisponiblesParaPadreAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        // Excluir la empresa actual y sus descendientes (para evitar ciclos de jerarquía).
        var descendientes = (await cn.QueryAsync<int>(@"
                ;WITH Descendientes AS (
                    SELECT IdEmpresa FROM ECRMP_Empresas WHERE IdEmpresa = @id
                    UNION ALL
                    SELECT e.IdEmpresa FROM ECRMP_Empresas e
                    INNER JOIN Descendientes d ON e.IdEmpresaPadre = d.IdEmpresa
                )
                SELECT IdEmpresa FROM Descendientes
                OPTION (MAXRECURSION 10)", new { id = idEmpresa }))
            .ToHashSet();

        const string sql = @"
                SELECT IdEmpresa, NombreComercial, RazonSocial, RFC, Sector, Estatus
                FROM ECRMP_Empresas WHERE Estatus = 'ACTIVA'
                ORDER BY RazonSocial";
        var all = (await cn.QueryAsync<Empresa>(sql)).ToList();
        // The descendant set includes idEmpresa itself because the anchor row is the company, so
        // this filter removes both the company and its whole subtree. The filtering runs in memory
        // after every active company has been loaded.
        return all.Where(e => !descendientes.Contains(e.IdEmpresa)).ToList();
    }

    public async Task CambiarPadreAsync(int idEmpresa, int? idEmpresaPadre)
    {
        // This check runs before any connection is opened. A null idEmpresaPadre skips both checks
        // and detaches the company, which makes it a root.
        if (idEmpresaPadre.HasValue && idEmpresaPadre.Value == idEmpresa)
            throw new ArgumentException("Una empresa no puede ser su propia padre.");

        using var cn = _db.OpenConnection();

        if (idEmpresaPadre.HasValue)
        {
            // Verificar que el nuevo padre no sea descendiente de esta empresa (ciclo).
            var descendientes = (await cn.QueryAsync<int>(@"
                    ;WITH Descendientes AS (
                        SELECT IdEmpresa FROM ECRMP_Empresas WHERE IdEmpresa = @id
                        UNION ALL
                        SELECT e.IdEmpresa FROM ECRMP_Empresas e
                        INNER JOIN Descendientes d ON e.IdEmpresaPadre = d.IdEmpresa
                    )
                    SELECT IdEmpresa FROM Descendientes
                    OPTION (MAXRECURSION 10)", new { id = idEmpresa }))
                .ToHashSet();
            // Example: in the chain 3 → 8 → 12, where 3 is the parent of 8, moving 3 under 12 is
            // rejected because 12 is in the descendant set of 3.
            if (descendientes.Contains(idEmpresaPadre.Value))
                throw new ArgumentException("La empresa padre seleccionada es descendiente de esta empresa (generaría ciclo).");
        }

        // Dapper sends a null padre as a database NULL, which clears the parent. An id with no
        // matching row updates nothing and raises no error.
        await cn.ExecuteAsync(
            "UPDATE ECRMP_Empresas SET IdEmpresaPadre = @padre WHERE IdEmpresa = @id",
            new { id = idEmpresa, padre = idEmpresaPadre });
    }

    public async Task<IEnumerable<MiembroTeamDto>> ListarTeamAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        // The principal member comes first, then members are ordered by role and then by user
        // name.
        return await cn.QueryAsync<MiembroTeamDto>(@"
                SELECT IdMiembro, IdEmpresa, Usuario, RolEnEquipo, EsPrincipal, FechaAlta, Notas
                FROM ECRMP_EmpresasTeam
                WHERE IdEmpresa = @id
                ORDER BY EsPrincipal DESC, RolEnEquipo, Usuario", new { id = idEmpresa });
    }

    public async Task<int> AgregarMiembroAsync(int idEmpresa, AgregarMiembroTeamReq req)
    {
        using var cn = _db.OpenConnection();
        // The flag is cleared on every member of the company before the insert, so the new member
        // ends up as the only principal. When the request is not principal, the existing principal
        // is kept.
        if (req.EsPrincipal)
        {
            // Solo puede haber un principal por empresa.
            await cn.ExecuteAsync(
                "UPDATE ECRMP_EmpresasTeam SET EsPrincipal = 0 WHERE IdEmpresa = @id",
                new { id = idEmpresa });
        }
        // OUTPUT INSERTED.IdMiembro returns the identity value generated by the database, and that
        // value becomes the method's result.
        return await cn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_EmpresasTeam (IdEmpresa, Usuario, RolEnEquipo, EsPrincipal, Notas)
                OUTPUT INSERTED.IdMiembro
                VALUES (@IdEmpresa, @Usuario, @RolEnEquipo, @EsPrincipal, @Notas)",
            new { IdEmpresa = idEmpresa, req.Usuario, req.RolEnEquipo, req.EsPrincipal, req.Notas });
    }

    public async Task QuitarMiembroAsync(int idMiembro)
    {
        using var cn = _db.OpenConnection();
        // Deletes by member id only, with no company filter. An unknown id deletes nothing and
        // raises no error.
        await cn.ExecuteAsync("DELETE FROM ECRMP_EmpresasTeam WHERE IdMiembro = @id", new { id = idMiembro });
    }

    public async Task<IEnumerable<EventoTimeline>> GetTimelineAsync(int idEmpresa, int limite = 100)
    {
        using var cn = _db.OpenConnection();
        // Las actividades/notas/quotes/tickets se atan al prospecto, que comparte el
        // RFC/BusinessEntityID con la empresa. Usamos esos campos como puente estable.
        var info = await cn.QueryFirstOrDefaultAsync<Empresa>(
            "SELECT IdEmpresa, RFC, BusinessEntityID FROM ECRMP_Empresas WHERE IdEmpresa = @id",
            new { id = idEmpresa });
        // An unknown company returns an empty timeline, and the union query is never run.
        if (info is null) return Array.Empty<EventoTimeline>();

        // Each branch of the union maps its source table onto the same seven columns, which take
        // their names from the first branch. When the company has neither BusinessEntityID nor
        // RFC, both comparisons evaluate to NULL and no prospect matches, so only the explicit
        // timeline rows remain. Activities are dated by their scheduled date, not their creation
        // date.
        const string sql = @"
                ;WITH Eventos AS (
                    -- Eventos explícitos del timeline
                    SELECT Tipo, Subtipo, Titulo, Cuerpo, IdEntidadOrigen, Usuario, Fecha
                    FROM ECRMP_ActivityTimeline
                    WHERE IdEmpresa = @idEmpresa

                    UNION ALL

                    -- Tickets del HelpDesk
                    SELECT 'TICKET' AS Tipo,
                           t.Estado AS Subtipo,
                           CONCAT('Ticket #', t.IdTicket, ': ', t.Titulo) AS Titulo,
                           t.Descripcion AS Cuerpo,
                           t.IdTicket AS IdEntidadOrigen,
                           t.CreadoPor AS Usuario,
                           t.FechaCreacion AS Fecha
                    FROM ECRMP_HelpDesk_Tickets t
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                    WHERE (p.BusinessEntityID = @beId OR p.RFC = @rfc)

                    UNION ALL

                    -- Cotizaciones
                    SELECT 'QUOTE' AS Tipo,
                           c.Estatus AS Subtipo,
                           CONCAT('Cotización ', ISNULL(c.FolioWeb, CAST(c.IdCotizacion AS NVARCHAR))) AS Titulo,
                           c.NotasAdicionales AS Cuerpo,
                           c.IdCotizacion AS IdEntidadOrigen,
                           c.CreadoPor AS Usuario,
                           c.FechaCreacion AS Fecha
                    FROM ECRMP_Cotizaciones c
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                    WHERE (p.BusinessEntityID = @beId OR p.RFC = @rfc)

                    UNION ALL

                    -- Actividades CRM
                    SELECT 'TASK' AS Tipo,
                           a.Tipo AS Subtipo,
                           ISNULL(a.Asunto, 'Actividad') AS Titulo,
                           a.Notas AS Cuerpo,
                           a.IdActividad AS IdEntidadOrigen,
                           a.CreadoPor AS Usuario,
                           a.FechaProgramada AS Fecha
                    FROM ECRMP_Actividades a
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = a.IdProspecto
                    WHERE (p.BusinessEntityID = @beId OR p.RFC = @rfc)

                    UNION ALL

                    -- Notas en prospectos
                    SELECT 'NOTE' AS Tipo,
                           NULL AS Subtipo,
                           CONCAT('Nota — ', LEFT(n.Nota, 80)) AS Titulo,
                           n.Nota AS Cuerpo,
                           n.IdNota AS IdEntidadOrigen,
                           n.CreadoPor AS Usuario,
                           n.FechaCreacion AS Fecha
                    FROM ECRMP_Notas n
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = n.IdProspecto
                    WHERE (p.BusinessEntityID = @beId OR p.RFC = @rfc)
                )
                SELECT TOP (@limite) *
                FROM Eventos
                ORDER BY Fecha DESC";
        // TOP (@limite) is applied after all events are sorted newest first. With the default of
        // 100, the result holds the 100 most recent events across all sources.
        return await cn.QueryAsync<EventoTimeline>(sql, new { idEmpresa, beId = info.BusinessEntityID, rfc = info.RFC, limite });
    }

    public async Task<EmpresaExtras> GetExtrasAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        // A missing company yields a default EmpresaExtras rather than null.
        return await cn.QueryFirstOrDefaultAsync<EmpresaExtras>(@"
                SELECT HealthScore, AccountPlan, UltimaActividadFecha, IndustriaSegmento
                FROM ECRMP_Empresas WHERE IdEmpresa = @id",
            new { id = idEmpresa }) ?? new EmpresaExtras();
    }

    public async Task ActualizarExtrasAsync(int idEmpresa, ActualizarExtrasEmpresaReq req)
    {
        using var cn = _db.OpenConnection();
        // All three fields are overwritten, so a null in the request clears the stored value.
        // UltimaActividadFecha is not touched here.
        await cn.ExecuteAsync(@"
                UPDATE ECRMP_Empresas
                   SET HealthScore = @HealthScore,
                       AccountPlan = @AccountPlan,
                       IndustriaSegmento = @IndustriaSegmento
                 WHERE IdEmpresa = @IdEmpresa",
            new
            {
                IdEmpresa = idEmpresa,
                req.HealthScore,
                req.AccountPlan,
                req.IndustriaSegmento
            });
    }
}
