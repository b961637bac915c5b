/*
 * Picks an adviser for a prospect by going through the active routing rules in priority order.
 * Each rule can require a source, a minimum score, and a state that matches either the lead's
 * state or a token in its city text. The first rule that matches resolves to a fixed user, a
 * territory's top-weighted agent, or the next candidate in a rotation. Users are checked in
 * ECP_USUARIO over the ECP connection, while prospects, rules, territories and projects use the
 * CRM connection. Unless forced, assignment only fills an empty CuentaPor, and the rotation
 * position is stored in the rule's UltimoAsignado column.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Data;
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    public class LeadRoutingService : ILeadRoutingService
    {
        /// <summary>
        /// Gives two kinds of connection: OpenConnection for the CRM tables and OpenEcpConnection
        /// for the user directory. Public methods open and dispose their own, and the private
        /// helpers reuse the caller's.
        /// </summary>
        private readonly ICrmDbContext _db;

        public LeadRoutingService(ICrmDbContext db)
        {
            _db = db;
        }

        /// <summary>
        /// The roles accepted by AgenteValidoAsync: the same list as _rolesAsignables plus one
        /// extra role.
        /// </summary>
        private static readonly string[] _rolesAgente = new[]
            { "Nuevo","Asignado","Contactado","Calificado","En seguimiento","Prospecto","Propuesta enviada","Rol adicional" };
        private static readonly string[] _rolesAsignables = new[]
            { "Nuevo","Asignado","Contactado","Calificado","En seguimiento","Prospecto","Propuesta enviada" };
        /// <summary>
        /// Users in these groups pass the company filter whatever their domain is.
        /// </summary>
        private static readonly string[] _rolesAdmin = new[] { "Nuevo", "Asignado", "Contactado" };
        /// <summary>
        /// The preferred pool for ObtenerAsesoresAsync, which widens to _rolesAsignables only when
        /// this pool finds nobody.
        /// </summary>
        private static readonly string[] _rolesVendedor = new[] { "Prospecto", "En seguimiento" };

        /// <summary>
        /// Normaliza un usuario (con/sin DOMINIO\) y verifica que ESTÉ ACTIVO en ECP_USUARIO.
        /// Devuelve el formato DOMINIO\usuario (o null si no es válido/activo).
        /// </summary>
        public async Task<string?> AgenteValidoAsync(string? usuario)
        {
            // Blank input returns null without a database query.
            if (string.IsNullOrWhiteSpace(usuario)) return null;
            using var c = _db.OpenEcpConnection();
            return await c.QueryFirstOrDefaultAsync<string>(@"
                SELECT TOP 1 ut.dominio + N'\' + ut.usuario
                FROM ECP_USUARIO ut
                LEFT JOIN ECP_USUARIO up ON ut.id_usuario_padre = up.id_usuario
                LEFT JOIN ECP_CORREOS c  ON c.id_usuario = ut.id_usuario
                WHERE (ut.dominio + N'\' + ut.usuario = @u OR ut.usuario = @u OR c.mail_correo = @u)
                  AND (ut.activo = 1 OR ut.activo = N'X' OR ut.activo = N'x')
                  AND (ut.grupo IN @roles
                       OR (ut.usuario_original = N'Y' AND up.grupo IN @roles))
                ORDER BY ut.grupo DESC",
                new { u = usuario.Trim(), roles = _rolesAgente });
        }

        /// <summary>
        /// Reads a column from a Dapper row as trimmed invariant-culture text. A missing column,
        /// null, DBNull, or text that is blank after trimming all give null, so callers need only
        /// one null check.
        /// </summary>
        private static string? Fila(System.Collections.Generic.IDictionary<string, object> row, string col)
        {
            if (row == null || !row.TryGetValue(col, out var v) || v == null || v == DBNull.Value)
                return null;
            var s = Convert.ToString(v, CultureInfo.InvariantCulture)?.Trim();
            return string.IsNullOrEmpty(s) ? null : s;
        }

        /// <summary>
        /// Asignación automática del prospecto según las reglas activas en ECP_CRM_ROUTING_REGLA.
        /// Recorre las reglas por orden de prioridad; la primera cuyo criterio coincide decide el
        /// asesor: usuario fijo, ejecutivo de la zona o rotación entre los candidatos.
        /// </summary>
        public async Task<string?> AsignarAutomaticamenteAsync(int idProspecto, bool forzar = false)
        {
            // This connection is passed to the private helpers, so the rotation transaction in
            // ResolverRegla also runs on it.
            using var c = _db.OpenConnection();

            // Datos del prospecto.
            var ev = await c.QueryFirstOrDefaultAsync<object?>(@"
                SELECT CuentaPor AS CuentaPor, Fuente AS Fuente, Score AS Score, Estado AS Estado,
                       Ciudad AS Ciudad, Plaza AS Plaza, DESDE AS ProspectoDe
                FROM ECP_CRM_PROSPECTOS WHERE Id_Prospecto = @id", new { id = idProspecto });
            string? actual = null;
            // Dapper's untyped row is read through its dictionary interface. If no prospect has
            // this id, ev is null, the pattern fails and the method returns null.
            if (ev is not System.Collections.Generic.IDictionary<string, object> ed)
                return null;
            actual = Fila(ed, "CuentaPor");
            // Without forzar, an adviser that is already set is kept and returned. With forzar,
            // routing runs again and may overwrite it.
            if (!forzar && actual != null) return actual;

            // A missing or non-numeric score counts as 0, so any rule with ScoreMin above 0 skips
            // the lead. For example, "85" gives 85 and "alto" gives 0.
            int score = int.TryParse(Fila(ed, "Score"), out var sc) ? sc : 0;
            var fuente = Fila(ed, "Fuente") ?? "";
            var ciudad = Fila(ed, "Ciudad") ?? "";
            var estado = Fila(ed, "Estado");
            var empresaOrigen = Fila(ed, "ProspectoDe");

            // Reglas por origen / score / estado, por orden de prioridad
            var reglas = (await c.QueryAsync<RoutingReglaDto>(@"
                SELECT ID_REGLA IdRegla, NOMBRE Nombre, Activo, Prioridad, Origen,
                       ScoreMin, Estado, CiudadIn CiudadesIn, TipoAsignacion,
                       UsuarioFijo, IdZona, IdTerritorio
                FROM ECP_CRM_ROUTING_REGLA
                WHERE Activo = 1 ORDER BY Prioridad ASC, ID_REGLA ASC")).ToList();

            foreach (var r in reglas)
            {
                // A blank criterion on a rule matches every lead. The source comparison ignores
                // only case.
                if (!string.IsNullOrWhiteSpace(r.Origen)
                    && !string.Equals(fuente, r.Origen, StringComparison.OrdinalIgnoreCase))
                    continue;
                if (r.ScoreMin.HasValue && score < r.ScoreMin.Value) continue;
                if (!string.IsNullOrWhiteSpace(r.Estado) && !CoincideEstado(r.Estado, estado, ciudad)) continue;

                var asesor = await ResolverRegla(c, r, empresaOrigen);
                // A rule that resolves to nobody does not stop the loop; the next rule by priority
                // is tried.
                if (string.IsNullOrWhiteSpace(asesor)) continue;

                // The first rule that yields an adviser ends the loop either way. If the update
                // changed no row, for example because CuentaPor was filled meanwhile and forzar is
                // false, the adviser now stored is returned instead.
                if (await AsignarAsync(c, idProspecto, asesor, forzar))
                    return asesor;
                return await AsesorActualAsync(c, idProspecto);
            }

            // Sin regla aplicable: reparto equitativo según la configuración
            var primeraRegla = await c.ExecuteScalarAsync<string>(
                "SELECT Nombre FROM ECP_CRM_ROUTING_REGLA WHERE Activo = 1 ORDER BY Prioridad ASC, ID_REGLA ASC");
            // The least-loaded fallback runs only when the top-priority active rule is named
            // 'Zona', ignoring case. With no active rules, primeraRegla is null and this step is
            // skipped.
            if (string.Equals(primeraRegla, "Zona", StringComparison.OrdinalIgnoreCase))
            {
                var asesor = await SiguienteRoundRobin(c, empresaOrigen);
                if (!string.IsNullOrWhiteSpace(asesor))
                {
                    if (await AsignarAsync(c, idProspecto, asesor, forzar))
                        return asesor;
                    return await AsesorActualAsync(c, idProspecto);
                }
            }

            // With forzar, the earlier adviser is returned even though nothing changed. Without
            // it, null means no adviser was found.
            return forzar ? actual : null;
        }

        /// <summary>
        /// Returns whether a row was updated. Without forzar, the WHERE clause only fills a null or
        /// empty CuentaPor, so an adviser set in the meantime is not replaced.
        /// </summary>
        private static async Task<bool> AsignarAsync(IDbConnection c, int idProspecto, string usuario, bool forzar)
        {
            int n;
            if (forzar)
                n = await c.ExecuteAsync(
                    "UPDATE ECP_CRM_PROSPECTOS SET CuentaPor=@u WHERE Id_Prospecto=@id",
                    new { id = idProspecto, u = usuario });
            else
                n = await c.ExecuteAsync(
                    "UPDATE ECP_CRM_PROSPECTOS SET CuentaPor=@u WHERE Id_Prospecto=@id AND (CuentaPor IS NULL OR CuentaPor = N'')",
                    new { id = idProspecto, u = usuario });
            return n > 0;
        }

        /// <summary>
        /// Re-reads CuentaPor so callers can report the stored adviser after a failed update. Gives
        /// null if the prospect has no adviser or no longer exists.
        /// </summary>
        private static Task<string?> AsesorActualAsync(IDbConnection c, int idProspecto)
        {
            return c.ExecuteScalarAsync<string>(
                "SELECT CuentaPor FROM ECP_CRM_PROSPECTOS WHERE Id_Prospecto=@id",
                new { id = idProspecto });
        }

        /// <summary>
        /// Example: rule 'Jalisco', lead state null, city 'Guadalajara, Jalisco'. The state check
        /// is skipped, the city splits on , ; / | into 'Guadalajara' and ' Jalisco', and the
        /// trimmed second token matches, so the result is true.
        /// </summary>
        private static bool CoincideEstado(string estadoRegla, string? estadoLead, string ciudad)
        {
            var e = estadoRegla.Trim();
            if (!string.IsNullOrWhiteSpace(estadoLead)
                && estadoLead.Trim().Equals(e, StringComparison.OrdinalIgnoreCase))
                return true;
            if (string.IsNullOrWhiteSpace(ciudad)) return false;
            var list = ciudad.Split(new[] { ',', ';', '/', '|' }, StringSplitOptions.RemoveEmptyEntries);
            return list.Any(t => t.Trim().Equals(e, StringComparison.OrdinalIgnoreCase));
        }

        private async Task<List<string>> ValidarAgentesAsync(IEnumerable<string> candidatos, string? empresaOrigen)
        {
            var lista = candidatos.Where(x => !string.IsNullOrWhiteSpace(x))
                .Select(x => x.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            // An empty list returns early and skips the query.
            if (lista.Count == 0) return lista;
            using var c = _db.OpenEcpConnection();
            var buenos = (await c.QueryAsync<string>(@"
                SELECT ut.dominio + N'\' + ut.usuario FROM ECP_USUARIO ut
                LEFT JOIN ECP_USUARIO up ON ut.id_usuario_padre = up.id_usuario
                WHERE (ut.dominio + N'\' + ut.usuario IN @lista OR ut.usuario IN @lista)
                  AND (ut.activo = 1 OR ut.activo = N'X' OR ut.activo = N'x')
                  AND (ut.grupo IN @roles OR (ut.usuario_original = N'Y' AND up.grupo IN @roles))
                  AND (@emp IS NULL OR @emp = N'' OR ut.dominio = @emp OR ut.grupo IN @admins)",
                new { lista, roles = _rolesAsignables, admins = _rolesAdmin, emp = empresaOrigen }))
                .ToList();
            var setBuenos = new HashSet<string>(buenos, StringComparer.OrdinalIgnoreCase);
            return lista
                .Select(x => setBuenos.Contains(x)
                    ? buenos.First(b => b.Equals(x, StringComparison.OrdinalIgnoreCase))
                    : buenos.FirstOrDefault(b => b.EndsWith("\\" + x, StringComparison.OrdinalIgnoreCase)))
                .OfType<string>()
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Uses the same active-user and company filter as ValidarAgentesAsync, but without the
        /// usuario_original parent-group path.
        /// </summary>
        private async Task<List<string>> ObtenerAsesoresAsync(string? empresaOrigen)
        {
            const string sql = @"
                SELECT ut.dominio + N'\' + ut.usuario FROM ECP_USUARIO ut
                LEFT JOIN ECP_USUARIO up ON ut.id_usuario_padre = up.id_usuario
                WHERE ut.grupo IN @roles AND (ut.activo = 1 OR ut.activo = N'X' OR ut.activo = N'x')
                  AND (@emp IS NULL OR @emp = N'' OR ut.dominio = @emp OR ut.grupo IN @admins)";
            using var c = _db.OpenEcpConnection();
            var asesores = (await c.QueryAsync<string>(sql,
                new { roles = _rolesVendedor, admins = _rolesAdmin, emp = empresaOrigen }))
                .ToList();
            // If no user in _rolesVendedor qualifies, the same query is run again with the wider
            // _rolesAsignables list.
            if (asesores.Count == 0)
                asesores = (await c.QueryAsync<string>(sql,
                    new { roles = _rolesAsignables, admins = _rolesAdmin, emp = empresaOrigen }))
                    .ToList();
            return asesores;
        }

        /// <summary>Reparto equitativo: el asesor con menos prospectos asignados.</summary>
        private async Task<string?> SiguienteRoundRobin(IDbConnection c, string? empresaOrigen)
        {
            var asesores = await ObtenerAsesoresAsync(empresaOrigen);
            if (asesores.Count == 0) return null;
            var cargas = (await c.QueryAsync<(string u, int n)>(@"
                SELECT CuentaPor AS u, COUNT(*) AS n
                FROM ECP_CRM_PROSPECTOS
                WHERE CuentaPor IN @pool
                GROUP BY CuentaPor", new { pool = asesores }))
                .ToDictionary(x => x.u, x => x.n, StringComparer.OrdinalIgnoreCase);

            return asesores.OrderBy(u => cargas.TryGetValue(u, out var n) ? n : 0).First();
        }

        /// <summary>Calcula el asesor de una regla. Si no puede, devuelve null.</summary>
        private async Task<string?> ResolverRegla(IDbConnection c, RoutingReglaDto r, string? empresaOrigen)
        {
            // A null or unknown type falls into the rotation branch together with PROYECTO.
            switch ((r.TipoAsignacion ?? "").ToUpperInvariant())
            {
                case "USUARIO":
                {
                    if (string.IsNullOrWhiteSpace(r.UsuarioFijo)) return null;
                    return (await ValidarAgentesAsync(new[] { r.UsuarioFijo }, empresaOrigen)).FirstOrDefault();
                }
                case "ZONA":
                {
                    // The territory comes from IdTerritorio, not IdZona. The active agent with the
                    // highest PesoAsignacion is taken and must still pass ValidarAgentesAsync.
                    if (r.IdTerritorio == null) return null;
                    var u = await c.ExecuteScalarAsync<string>(@"
                        SELECT TOP 1 UsuarioAgente FROM ECP_CRM_TERRITORIO_VENDEDOR
                        WHERE IdTerritorio = @id AND Activo = 1 ORDER BY PesoAsignacion DESC",
                        new { id = r.IdTerritorio.Value });
                    if (string.IsNullOrWhiteSpace(u)) return null;
                    return (await ValidarAgentesAsync(new[] { u }, empresaOrigen)).FirstOrDefault();
                }
                case "PROYECTO":
                default:
                {
                    List<string> candidatos;
                    // In this branch IdTerritorio is used as a project id. The project's
                    // UsuarioAutoriza and the comma-separated UsuarioAutoriza2 form the candidate
                    // list. A missing or inactive project gives null.
                    if (r.IdTerritorio != null)
                    {
                        var t = await c.QueryFirstOrDefaultAsync<object?>(@"
                            SELECT UsuarioAutoriza AS Usuario1, UsuarioAutoriza2 AS Usuario2
                            FROM ECP_CRM_PROYECTOS WHERE Id_Proyecto = @id AND Activo=1",
                            new { id = r.IdTerritorio.Value });
                        if (t is not System.Collections.Generic.IDictionary<string, object> td)
                            return null;
                        var lista = new List<string>();
                        var u1 = Fila(td, "Usuario1");
                        if (u1 != null) lista.Add(u1);
                        var u2 = Fila(td, "Usuario2");
                        if (u2 != null) lista.AddRange(u2.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
                        candidatos = await ValidarAgentesAsync(lista, empresaOrigen);
                    }
                    else
                    {
                        // Without an id, all eligible advisers from ObtenerAsesoresAsync take part
                        // in the rotation.
                        candidatos = await ObtenerAsesoresAsync(empresaOrigen);
                    }
                    if (candidatos.Count == 0) return null;

                    // Rotación: sigue desde el último asignado de la regla y vuelve al inicio al llegar al final.
                    if (c.State != ConnectionState.Open) c.Open();
                    // The read of UltimoAsignado and its update share one transaction on the
                    // caller's connection, which is opened just above if it was closed.
                    using var tx = c.BeginTransaction();
                    var ultimo = await c.ExecuteScalarAsync<string>(
                        "SELECT UltimoAsignado FROM ECP_CRM_ROUTING_REGLA WHERE ID_REGLA=@id",
                        new { id = r.IdRegla }, tx);
                    // Example with candidates [A, B, C]: last B gives index 1, so (1+1)%3 = 2 and
                    // C is next. Last C gives index 2, so A is next. A last value that is blank or
                    // no longer in the list gives -1, so A is next.
                    var idx = string.IsNullOrWhiteSpace(ultimo)
                        ? -1
                        : candidatos.FindIndex(p => p.Equals(ultimo, StringComparison.OrdinalIgnoreCase));
                    var siguiente = candidatos[(idx + 1) % candidatos.Count];
                    // The pointer moves as soon as a candidate is picked, before the caller
                    // attempts the prospect update.
                    await c.ExecuteAsync(
                        "UPDATE ECP_CRM_ROUTING_REGLA SET UltimoAsignado=@u WHERE ID_REGLA=@id",
                        new { id = r.IdRegla, u = siguiente }, tx);
                    tx.Commit();
                    return siguiente;
                }
            }
        }

        /// <summary>
        /// Lista todas las reglas de enrutamiento para el panel (incluye las inactivas
        /// para poder reactivarlas).
        /// </summary>
        public async Task<IEnumerable<RoutingReglaDto>> ListarReglasAsync()
        {
            // Active rules come first, then rules are ordered by priority and id, which matches
            // the evaluation order within each group.
            using var c = _db.OpenConnection();
            return await c.QueryAsync<RoutingReglaDto>(@"
SELECT ID_REGLA IdRegla, NOMBRE Nombre, Activo, Prioridad, Origen,
       ScoreMin, Estado, CiudadIn CiudadesIn, TipoAsignacion,
       UsuarioFijo, IdZona, IdTerritorio
FROM ECP_CRM_ROUTING_REGLA
ORDER BY Activo DESC, Prioridad ASC, ID_REGLA ASC");
        }

        /// <summary>
        /// Guarda una regla (alta o edición). Devuelve el IdRegla.
        /// </summary>
        public async Task<int> GuardarReglaAsync(RoutingReglaDto req)
        {
            using var c = _db.OpenConnection();
            // An IdRegla of 0 or less means a new rule. UltimoAsignado is not among the columns
            // written, so editing a rule keeps its rotation position.
            if (req.IdRegla > 0)
            {
                await c.ExecuteAsync(@"
UPDATE ECP_CRM_ROUTING_REGLA SET NOMBRE=@Nombre, Activo=@Activo, Prioridad=@Prioridad,
 Origen=@Origen, ScoreMin=@ScoreMin, Estado=@Estado, CiudadIn=@CiudadesIn,
 TipoAsignacion=@TipoAsignacion, UsuarioFijo=@UsuarioFijo, IdZona=@IdZona, IdTerritorio=@IdTerritorio
WHERE ID_REGLA=@IdRegla", req);
                return req.IdRegla;
            }
            // SCOPE_IDENTITY returns the identity created by this insert in the batch, and Dapper
            // converts it to int.
            return await c.ExecuteScalarAsync<int>(@"
INSERT INTO ECP_CRM_ROUTING_REGLA(NOMBRE,Activo,Prioridad,Origen,ScoreMin,Estado,CiudadIn,TipoAsignacion,UsuarioFijo,IdZona,IdTerritorio)
VALUES(@Nombre,@Activo,@Prioridad,@Origen,@ScoreMin,@Estado,@CiudadesIn,@TipoAsignacion,@UsuarioFijo,@IdZona,@IdTerritorio);
SELECT SCOPE_IDENTITY();", req);
        }

        public async Task EliminarReglaAsync(int idRegla)
        {
            // Sets the row inactive and then deletes it. An unknown id affects no rows and raises
            // no error.
            using var c = _db.OpenConnection();
            await c.ExecuteAsync("UPDATE ECP_CRM_ROUTING_REGLA SET Activo=0 WHERE ID_REGLA=@id", new { id = idRegla });
            await c.ExecuteAsync("DELETE FROM ECP_CRM_ROUTING_REGLA WHERE ID_REGLA=@id", new { id = idRegla });
        }
    }
}
