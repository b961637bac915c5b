/*
 * Decides which accounting databases a user may work in. Database names are checked against a
 * fixed pattern, the chosen database is kept in a cookie, and per-user assignments live in
 * Acceso_ContabilidadUsuario in the main database. The read and save paths each open their own
 * connection from the main connection string; saving first makes sure the table exists, then
 * deletes and reinserts the rows inside one transaction. AvisoSiOtraContabilidadAsync reads the
 * active and available companies from a request service and returns a warning text or null.
 * BorrarUsuarioAsync removes a user's rows from several access tables in one batch.
 */
using System.Security.Claims;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Contabilidad;

/// <summary>
/// Control de acceso por empresa para el módulo Contabilidad. Cada contabilidad (BD) se asigna a usuarios
/// concretos en la tabla <c>Acceso_ContabilidadUsuario</c> (misma BD principal). Un administrador de
/// Contabilidad ve y conmuta todas; un usuario normal solo sus asignadas. El cliente elige una activa en el
/// selector (cookie <see cref="Cookie"/>); cada request opera sobre esa BD de forma transparente.
/// </summary>
public static class ContabAcceso
{
    /// <summary>Claim con las BDs permitidas (separadas por '|'). Hoy vestigial: el alcance real se resuelve en vivo por tabla, para que reasignar no exija relogear.</summary>
    public const string Claim = "EmpresasContabPermitidas";
    /// <summary>Cookie con la BD contable activa elegida en el selector.</summary>
    public const string Cookie = "ECP_ContabEmpresa";

    /// <summary>
    /// The pattern is anchored at both ends and case-sensitive, so CONTABILIDAD_2024 matches while
    /// contabilidad_2024, CONTABILIDAD_202 and CONTABILIDAD_2024x do not.
    /// </summary>
    private static readonly Regex NombreBdRegex = new(@"^CONTABILIDAD_\d{4}$");

    /// <summary>Validación estricta del nombre de BD antes de interpolar en <c>USE [..]</c> (jamás input crudo).</summary>
    public static bool NombreOk(string db) => db != null && NombreBdRegex.IsMatch(db);

    /// <summary>Externo a Contabilidad (Developer/Creador): ve todas y conmuta entre ellas.</summary>
    public static bool EsAdmin(ClaimsPrincipal u) => SesionContabilidad.EstaEnContabilidad(u);

    /// <summary>¿El usuario tiene esta contabilidad concreta entre las asignadas (ignora mayúsculas)?</summary>
    public static bool Asignada(ClaimsPrincipal u, string db)
    {
        // A missing principal or claim becomes an empty string, so the loop runs zero times and
        // the method returns false instead of throwing.
        var claim = u?.FindFirst(Claim)?.Value ?? "";
        // Empty segments from doubled or trailing separators are dropped and each entry is
        // trimmed, so "A| B|" yields A and B; a null db never equals an entry, which gives false.
        foreach (var d in claim.Split('|', StringSplitOptions.RemoveEmptyEntries))
            if (string.Equals(d.Trim(), db, StringComparison.OrdinalIgnoreCase)) return true;
        return false;
    }

    /// <summary>Guarda la elección de empresa en una cookie persistente (~1 año), sobrevive a relogins.</summary>
    public static void Guardar(HttpContext http, string db)
        => http.Response.Cookies.Append(Cookie, db, new CookieOptions
        {
            HttpOnly = true,
            SameSite = SameSiteMode.Lax,
            Path = "/",
            Secure = http.Request.IsHttps,
            Expires = DateTimeOffset.UtcNow.AddYears(1)
        });

    /// <summary>Crea la tabla de asignaciones si no existe (red de seguridad; el deploy exacto la crea también).</summary>
    public static async Task AsegurarTablaAsync(SqlConnection master)
    {
        // The IF guard lets this batch run repeatedly without error. The composite primary key
        // rejects a duplicate (user, database) pair, and ON DELETE CASCADE removes a user's
        // assignments when their Acceso_Usuario row is deleted.
        const string sql = @"IF OBJECT_ID('dbo.Acceso_ContabilidadUsuario','U') IS NULL
            BEGIN
                CREATE TABLE dbo.Acceso_ContabilidadUsuario (
                    IdUsuario INT NOT NULL,
                    NombreBD NVARCHAR(128) NOT NULL,
                    CONSTRAINT PK_Acceso_ContabilidadUsuario PRIMARY KEY (IdUsuario, NombreBD),
                    CONSTRAINT FK_Acceso_ContabilidadUsuario_Usuario FOREIGN KEY (IdUsuario) REFERENCES dbo.Acceso_Usuario(Id) ON DELETE CASCADE
                );
                CREATE INDEX IX_Acceso_ContabilidadUsuario_BD ON dbo.Acceso_ContabilidadUsuario(NombreBD);
            END";
        await master.ExecuteAsync(sql);
    }

    /// <summary>BDs contables asignadas a un usuario. Si la tabla no existe aún (primer deploy) devuelve lista vacía.</summary>
    public static async Task<List<string>> AsignadasAsync(IConfiguration cfg, int idUsuario)
    {
        var cs = cfg.ConnectionPrincipal();
        // Without a main connection string the user simply has no assignments, the same result as
        // when the table is missing.
        if (cs == null) return new List<string>();
        using var m = new SqlConnection(cs);
        await m.OpenAsync();
        // ExecuteScalarAsync gives null when no row comes back, so any result other than 1 returns
        // an empty list instead of letting the next query fail on a missing table.
        var existe = await m.ExecuteScalarAsync<int?>(
            "SELECT 1 FROM sys.tables WHERE name='Acceso_ContabilidadUsuario';");
        if (existe != 1) return new List<string>();
        return (await m.QueryAsync<string>(
            "SELECT NombreBD FROM dbo.Acceso_ContabilidadUsuario WHERE IdUsuario=@id;", new { id = idUsuario })).ToList();
    }

    /// <summary>
    /// Reemplaza las asignaciones de un usuario (borra las suyas y vuelve a crear), validando cada BD
    /// contra la lista autoritativa (existe y es contabilidad) y deduplicando. ATÓMICO en transacción:
    /// conserva FK a Acceso_Usuario y es seguro ante concurrencia (no hay ventana borrado+leído). Devuelve
    /// las que se guardaron.
    /// </summary>
    public static async Task<List<string>> GuardarAsignacionesAsync(
        IConfiguration cfg, int idUsuario, IEnumerable<string> dbs, ISet<string> validas)
    {
        // Each entry is trimmed, then blanks and names not in validas are dropped, and names that
        // differ only in case collapse to the first one. For example, [" A ", "A", "", "X"] with
        // validas {A} yields [A]; whether a lowercase "a" passes depends on the comparer of the
        // validas set.
        var seleccionadas = (dbs ?? Enumerable.Empty<string>())
            .Select(s => s.Trim())
            .Where(s => s.Length > 0 && validas.Contains(s))
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();

        const string del = "DELETE FROM dbo.Acceso_ContabilidadUsuario WHERE IdUsuario=@idUsuario;";
        const string ins = "INSERT INTO dbo.Acceso_ContabilidadUsuario(IdUsuario, NombreBD) VALUES (@idUsuario, @db);";

        // Unlike the read path, a missing connection string is an error here, so a save is never
        // silently skipped.
        var cs = cfg.ConnectionPrincipal() ?? throw new InvalidOperationException("No se pudo resolver la conexión principal.");
        using var m = new SqlConnection(cs);
        await m.OpenAsync();
        // This runs before the transaction starts, so a table created here stays even if a later
        // step fails.
        await AsegurarTablaAsync(m); // si el usuario se creó antes de que existiera la tabla
        // The delete and the inserts share one transaction; if an insert throws, disposal without
        // Commit rolls everything back and the previous assignments remain.
        using var tx = m.BeginTransaction();
        await m.ExecuteAsync(del, new { idUsuario }, tx);
        foreach (var db in seleccionadas)
            await m.ExecuteAsync(ins, new { idUsuario, db }, tx);
        tx.Commit();

        // The filtered list is returned, so the caller can see which requested names were
        // discarded.
        return seleccionadas;
    }

    /// <summary>
    /// Si hay servicio de contabilidad y empresa activa, y la BD contable <paramref name="destinoDb"/> (o, sin
    /// ella, la primera empresa ligada) es distinta de la activa, devuelve un aviso con los nombres de la
    /// empresa activa y la de destino. En cualquier otro caso, o ante un error, devuelve null.
    /// </summary>
    public static async Task<string?> AvisoSiOtraContabilidadAsync(HttpContext? ctx, string? destinoDb = null)
    {
        // A null context or an unregistered service returns null outside the try block.
        var svc = ctx?.RequestServices.GetService(typeof(IContabilidadEmpresaService)) as IContabilidadEmpresaService;
        if (svc == null) return null;
        try
        {
            var disponibles = await svc.DisponiblesAsync();
            var u = await svc.ActualAsync();
            // With no active company there is nothing to switch away from.
            if (u == null) return null;
            // Si la BD destino está pasada, se compara contra ésa (conmutación adelantada); si no, contra la primera ligada.
            var destino = string.IsNullOrWhiteSpace(destinoDb) ? disponibles.FirstOrDefault(e => e.Ligada)?.Db : destinoDb;
            // The same database in any casing means no switch and no warning: active
            // CONTABILIDAD_0001 against target contabilidad_0001 returns null. When destinoDb is
            // blank and no entry is Ligada, destino is null and this line also returns null.
            if (string.IsNullOrWhiteSpace(destino) || string.Equals(u.Db, destino, StringComparison.OrdinalIgnoreCase)) return null;
            // Falls back to the raw database name when the target is not among the available
            // entries.
            var nombre = disponibles.FirstOrDefault(e => string.Equals(e.Db, destino, StringComparison.OrdinalIgnoreCase))?.Nombre ?? destino;
            return $"Salida: {u.Nombre} operó la contabilidad «{nombre}» (BD {nombre}).";
        }
        catch { return null; } // degradar en silencio ante cualquier fallo; nunca rompe ni bloquea la conmutación
    }

    /// <summary>
    /// Elimina a un usuario y sus datos asociados en la BD principal. Si no se puede resolver la conexión
    /// principal, no hace nada.
    /// </summary>
    public static async Task BorrarUsuarioAsync(IConfiguration cfg, int idUsuario)
    {
        // The other access tables are cleared first and the user row last, in one batch with no
        // explicit transaction. The accounting assignments are not listed because their foreign
        // key cascades from Acceso_Usuario.
        const string delU = @"
DELETE FROM dbo.Acceso_AuditLogin WHERE IdUsuario=@id;
DELETE FROM dbo.Acceso_Sesion WHERE IdUsuario=@id;
DELETE FROM dbo.Acceso_EmpresaUsuario WHERE IdUsuario=@id;
DELETE FROM dbo.Acceso_PermisoUsuario WHERE IdUsuario=@id;
DELETE FROM dbo.Acceso_Usuario WHERE Id=@id;";

        var cs = cfg.ConnectionPrincipal();
        // Returning quietly here gives the caller no signal that nothing was deleted.
        if (cs == null) return;
        using var m = new SqlConnection(cs);
        await m.OpenAsync();
        await m.ExecuteAsync(delU, new { id = idUsuario });
    }
}
