/*
 * Assigns a prospect to a user by walking the active routing rules in their configured order and
 * taking the first rule whose filters match and that yields a user, then writes that user onto the
 * prospect row. A rule resolves to a fixed user, to a territory's primary user, or to the next
 * user in a rotating pool. A per-rule cursor row remembers the last user handed out. The other
 * methods list, insert or update, and delete rules. Each public method opens its own connection
 * from the injected context.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Pipeline;

public class LeadRoutingService : ILeadRoutingService
{
    private readonly ICrmDbContext _db;
    public LeadRoutingService(ICrmDbContext db) { _db = db; }

    /// <summary>
    /// Returns null when the prospect row is missing or no active rule produces a user; otherwise
    /// returns the user just written to AsignadoA.
    /// </summary>
    public async Task<string?> AsignarAutomaticamenteAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        var prospecto = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT IdProspecto, Origen, Ciudad, ScoreLead FROM ECRMP_Prospectos WHERE IdProspecto = @id",
            new { id = idProspecto });
        if (prospecto == null) return null;

        // Missing columns become 0 or empty strings, so the filters below compare against defaults
        // instead of null.
        int score = (int)(prospecto.ScoreLead ?? 0);
        string origen  = prospecto.Origen ?? "";
        string ciudad  = prospecto.Ciudad ?? "";

        var reglas = (await c.QueryAsync<RoutingReglaDto>(@"
                SELECT IdRegla, Nombre, Origen, Estado, IdTerritorio, ScoreMin, TipoAsignacion,
                       UsuarioFijo, Activa, Orden
                FROM ECRMP_RoutingReglas
                WHERE Activa = 1
                ORDER BY Orden")).ToList();

        foreach (var r in reglas)
        {
            // Empty rule fields act as wildcards. Origin must match whole, ignoring case. ScoreMin
            // 50 rejects a score of 49 and accepts 50. Estado only needs to appear inside the city
            // text, so "Jal" matches "Guadalajara, Jal".
            if (!String.IsNullOrEmpty(r.Origen) && !origen.Equals(r.Origen, StringComparison.OrdinalIgnoreCase)) continue;
            if (r.ScoreMin.HasValue && score < r.ScoreMin.Value) continue;
            if (!String.IsNullOrEmpty(r.Estado) && !ciudad.Contains(r.Estado, StringComparison.OrdinalIgnoreCase)) continue;

            // A matching rule that resolves to no user does not end the search; the next rule in
            // order is tried.
            string? usuario = await ResolverUsuarioAsync(c, r);
            if (!String.IsNullOrEmpty(usuario))
            {
                await c.ExecuteAsync("UPDATE ECRMP_Prospectos SET AsignadoA = @u WHERE IdProspecto = @id",
                    new { u = usuario, id = idProspecto });
                return usuario;
            }
        }

        return null;
    }

    private static async Task<string?> ResolverUsuarioAsync(IDbConnection c, RoutingReglaDto r)
    {
        // A null or unrecognized TipoAsignacion falls through to the round-robin branch.
        switch (r.TipoAsignacion?.ToUpperInvariant())
        {
            case "USUARIO_FIJO":
                return r.UsuarioFijo;

            case "TERRITORIO":
                if (r.IdTerritorio == null) return null;
                return await c.ExecuteScalarAsync<string?>(
                    "SELECT UsuarioPrimario FROM ECRMP_Territorios WHERE IdTerritorio = @id AND Activo = 1",
                    new { id = r.IdTerritorio.Value });

            case "ROUND_ROBIN":
            default:
                List<string> pool;
                if (r.IdTerritorio != null)
                {
                    var t = await c.QueryFirstOrDefaultAsync<dynamic>(
                        "SELECT UsuarioPrimario, UsuariosSecundarios FROM ECRMP_Territorios WHERE IdTerritorio = @id AND Activo = 1",
                        new { id = r.IdTerritorio.Value });
                    if (t == null) return null;
                    // The primary user always comes first, followed by the comma-separated
                    // secondaries, trimmed and with empty entries dropped: "ana, luis," becomes
                    // [primary, ana, luis].
                    pool = new List<string> { (string)t.UsuarioPrimario };
                    string? sec = (string?)t.UsuariosSecundarios;
                    if (!String.IsNullOrEmpty(sec)) pool.AddRange(sec.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
                }
                else
                {
                    // Ordering by user name keeps the rotation sequence stable between calls.
                    pool = (await c.QueryAsync<string>(@"
                            SELECT Usuario FROM ECRMP_Usuarios WHERE Activo = 1
                            ORDER BY Usuario")).ToList();
                }

                if (pool.Count == 0) return null;
                string? ultimo = await c.ExecuteScalarAsync<string?>(
                    "SELECT UltimoUsuario FROM ECRMP_RoutingCursor WHERE IdRegla = @id", new { id = r.IdRegla });
                // With pool [a, b, c], a cursor of "b" gives index 1, so c is chosen. A cursor of
                // "c" gives (2+1)%3=0, so a is chosen. A missing cursor, or one naming a user no
                // longer in the pool, gives -1, which also picks a.
                int idx = String.IsNullOrEmpty(ultimo) ? -1 : pool.FindIndex(p => p.Equals(ultimo, StringComparison.OrdinalIgnoreCase));
                string siguiente = pool[(idx + 1) % pool.Count];
                // Creates the cursor row on a rule's first rotation and otherwise overwrites it
                // with the chosen user and the current time.
                await c.ExecuteAsync(@"
                        MERGE ECRMP_RoutingCursor AS tgt
                        USING (SELECT @id AS IdRegla) AS src ON tgt.IdRegla = src.IdRegla
                        WHEN MATCHED THEN UPDATE SET UltimoUsuario = @u, Fecha = GETDATE()
                        WHEN NOT MATCHED THEN INSERT (IdRegla, UltimoUsuario) VALUES (@id, @u);",
                    new { id = r.IdRegla, u = siguiente });
                return siguiente;
        }
    }

    public async Task<IEnumerable<RoutingReglaDto>> ListarReglasAsync()
    {
        using var c = _db.OpenConnection();
        // Active rules come first, each group sorted by Orden.
        return await c.QueryAsync<RoutingReglaDto>(@"
                SELECT IdRegla, Nombre, Origen, Estado, IdTerritorio, ScoreMin, TipoAsignacion,
                       UsuarioFijo, Activa, Orden
                FROM ECRMP_RoutingReglas
                ORDER BY Activa DESC, Orden");
    }

    public async Task<int> GuardarReglaAsync(RoutingReglaDto req)
    {
        using var c = _db.OpenConnection();
        // An IdRegla above zero updates that row and echoes the id back; zero or less inserts a
        // new row and returns the generated IdRegla through OUTPUT INSERTED.
        if (req.IdRegla > 0)
        {
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_RoutingReglas SET
                        Nombre = @Nombre, Origen = @Origen, Estado = @Estado,
                        IdTerritorio = @IdTerritorio, ScoreMin = @ScoreMin,
                        TipoAsignacion = @TipoAsignacion, UsuarioFijo = @UsuarioFijo,
                        Activa = @Activa, Orden = @Orden
                    WHERE IdRegla = @IdRegla", req);
            return req.IdRegla;
        }

        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_RoutingReglas
                    (Nombre, Origen, Estado, IdTerritorio, ScoreMin, TipoAsignacion, UsuarioFijo, Activa, Orden)
                OUTPUT INSERTED.IdRegla
                VALUES (@Nombre, @Origen, @Estado, @IdTerritorio, @ScoreMin, @TipoAsignacion, @UsuarioFijo, @Activa, @Orden)", req);
    }

    public async Task EliminarReglaAsync(int idRegla)
    {
        using var c = _db.OpenConnection();
        // The rule's cursor row is removed before the rule itself, so no rotation state is left
        // behind for a deleted rule.
        await c.ExecuteAsync("DELETE FROM ECRMP_RoutingCursor WHERE IdRegla = @id", new { id = idRegla });
        await c.ExecuteAsync("DELETE FROM ECRMP_RoutingReglas WHERE IdRegla = @id", new { id = idRegla });
    }
}
