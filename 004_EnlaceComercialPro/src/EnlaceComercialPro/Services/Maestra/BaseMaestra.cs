/*
 * Copies each shared identity table of a company database into the master database on the same
 * server, then replaces the local table with a synonym of the same name. Every step runs on one
 * connection, and each table is handled in its own transaction. The local table survives as a
 * backup whose name is the table name plus a suffix built from the UTC time. MoverIdentidad uses
 * the "_mv" suffix and SinonimosEn uses "_sm". QuitarSinonimosTemporal and
 * RepararSinonimosHuerfanos find those backups by name pattern and rename them back. When the
 * master lacks a table, ArmarIdentidadTabla and TipoSql rebuild its definition from the local
 * catalog views.
 */
using System.Reflection;
using System.Text;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Columna = (string Nombre, string Tipo, short Largo, byte Precision, byte Escala, bool Nulo, bool Identidad, (object Semilla, object Incremento, string Defecto, string NombreDefecto, string Intercalacion) Extra);

namespace EnlaceComercialPro.Services.Maestra;

/// <summary>
/// Base de identidad maestra compartida por las empresas. Las tablas de identidad de cada
/// empresa se mueven a la maestra y en la empresa queda un sinonimo que apunta a ella; la
/// tabla original de la empresa se conserva renombrada como respaldo.
/// </summary>
public static partial class BaseMaestra
{
    /// <summary>
    /// Nombre de la base de identidad. Lee NombreBd; si esta vacio usa BaseDatosMaestra.
    /// </summary>
    public static string Nombre(IConfiguration cfg)
    {
        // NombreBd wins over BaseDatosMaestra, and a missing or zero-length value counts as unset.
        // With NombreBd unset and BaseDatosMaestra set to X the result is X; with both unset it is
        // Maestra.
        var n = cfg["NombreBd"];
        if (n is { Length: > 0 }) return n;
        var b = cfg["BaseDatosMaestra"];
        return b is { Length: > 0 } ? b : "Maestra";
    }

    public static IConfiguration? Config { get; set; }

    /// <summary>
    /// Connection string del servidor en modo base-de-identidad: la misma conexion del
    /// servidor pero con el Initial Catalog puesto a la base de identidad maestra.
    /// </summary>
    public static string? ConnectionString(IConfiguration cfg)
    {
        var server = cfg.GetConnectionString("DefaultConnection");
        if (string.IsNullOrWhiteSpace(server)) return null;
        // Only the catalog and TrustServerCertificate change, so the server and credentials of
        // DefaultConnection are kept.
        return new SqlConnectionStringBuilder(server) { InitialCatalog = Nombre(cfg), TrustServerCertificate = true }.ConnectionString;
    }

    /// <summary>
    /// Tablas de identidad que se comparten con la maestra.
    /// </summary>
    public static readonly string[] TablasIdentidad =
    [
        "EMPLEA1", "EMPLEA2", "EMPLEA3", "EMPLEA4", "EMPLEA4D1", "EMPLEA6", "EMPLEA24",
        "ASIS27", "TABULA", "EMNOVE", "EMAUSE", "EMARCH"
    ];

    /// <summary>
    /// Builds a display label such as "dbo.EMPLEA1 (EMPLEA1)"; no SQL in this class uses it.
    /// </summary>
    public static string Tabla(string t) => $"dbo.{t} ({t})";

    /// <summary>
    /// Quotes an identifier for T-SQL by doubling every closing bracket, so a]b becomes [a]]b].
    /// </summary>
    private static string Corchetes(string s) => "[" + s.Replace("]", "]]") + "]";

    /// <summary>
    /// Mueve la identidad de la base principal configurada a la maestra.
    /// </summary>
    public static List<string> MoverIdentidad(IConfiguration cfg, ILogger log)
    {
        var principal = cfg.GetConnectionString("DefaultConnection");
        // Reports a missing connection string as a status line instead of throwing.
        if (string.IsNullOrWhiteSpace(principal)) return new() { "NOT_CONFIGURED" };
        return MoverIdentidad(principal, Nombre(cfg), log);
    }

    /// <summary>
    /// Variante por base de datos: para cada tabla de identidad de la base indicada por
    /// <paramref name="principal"/> copia sus filas a la maestra <paramref name="m"/> (creando
    /// alli la tabla si falta), renombra la tabla local como respaldo y deja un sinonimo que
    /// apunta a la maestra. Devuelve una linea por tabla tratada o con problema.
    /// </summary>
    public static List<string> MoverIdentidad(string principal, string m, ILogger log)
    {
        // Collects one status line per table, whether the table was moved, skipped with a reason,
        // or failed.
        var problemas = new List<string>();
        // La maestra consigo misma: nada que moverla.
        if (string.Equals(new SqlConnectionStringBuilder(principal).InitialCatalog, m, StringComparison.OrdinalIgnoreCase))
        {
            problemas.Add("MASTER_IS_BASE");
            return problemas;
        }

        using var cm = new SqlConnection(principal);
        cm.Open();
        // The master must exist on the same server, because every later statement reaches it by a
        // three-part name; no row gives null.
        var maestraTiene = cm.ExecuteScalar<int?>("SELECT 1 FROM sys.databases WHERE name=@m", new { m });
        if (maestraTiene == null) { problemas.Add("MASTER_NOT_FOUND (" + m + ")"); return problemas; }
        // Every table moved in this run shares one suffix. For example, at 14:05:09 UTC, EMPLEA1
        // is renamed EMPLEA1_mv140509.
        var tempCol = "_mv" + DateTime.UtcNow.ToString("HHmmss");

        foreach (var t in TablasIdentidad)
        {
            try
            {
                // RTRIM strips the padding of the fixed-width type code, so it reads "U" for a
                // user table or "SN" for a synonym; null means no such object.
                var tipo = cm.ExecuteScalar<string>("SELECT RTRIM(type) FROM sys.objects WHERE object_id = OBJECT_ID(@t)", new { t = "dbo." + t });
                // OBJECT_ID with type 'U' and a three-part name tests for a user table in the
                // master; the CASE turns the result into 1 or 0.
                var enMaestra = cm.ExecuteScalar<int?>("SELECT CASE WHEN OBJECT_ID(@n, 'U') IS NOT NULL THEN 1 ELSE 0 END", new { n = Corchetes(m) + ".dbo." + Corchetes(t) }).GetValueOrDefault() == 1;
                if (tipo == "SN") continue; // ya es sinonimo
                // With no local object there is nothing to copy, so a synonym is created only if
                // the master already has the table.
                if (tipo == null)
                {
                    if (enMaestra)
                        cm.Execute($"CREATE SYNONYM dbo.{Corchetes(t)} FOR {Corchetes(m)}.dbo.{Corchetes(t)}");
                    continue;
                }
                // Views or other objects using the name are reported and left untouched.
                if (tipo != "U")
                {
                    problemas.Add(t + ":NOT_TABLE(" + tipo + ")");
                    continue;
                }

                // The table creation, row copy, rename and synonym share this transaction. If any
                // step throws, disposing the transaction rolls all of it back before the catch
                // logs the failure.
                using var tx = cm.BeginTransaction();
                if (!enMaestra)
                {
                    // Running the script through the master's sp_executesql makes CREATE TABLE
                    // dbo.X land in the master, not in the company database.
                    var ddl = ArmarIdentidadTabla(cm, tx, t);
                    cm.Execute("EXEC " + Corchetes(m) + ".sys.sp_executesql @s", new { s = ddl }, tx);
                }
                else if (cm.ExecuteScalar<int>("SELECT COUNT(*) FROM " + Corchetes(m) + ".dbo." + Corchetes(t), transaction: tx) > 0)
                {
                    // An existing master table that already holds rows is left alone, so local
                    // rows are never merged into it.
                    tx.Rollback();
                    problemas.Add(t + ":MASTER_HAS_DATA");
                    continue;
                }

                // Computed and timestamp columns are excluded because they cannot take explicit
                // values in an INSERT. The column list comes from the local table, so the master
                // table needs the same column names.
                var columnas = cm.Query<(string, bool)>(
                    "SELECT c.name, c.is_identity FROM sys.columns c JOIN sys.types ty ON ty.user_type_id = c.user_type_id WHERE c.object_id = OBJECT_ID(@t) AND c.is_computed = 0 AND ty.name <> 'timestamp' ORDER BY c.column_id",
                    new { t = "dbo." + t }, tx).ToList();
                var lista = string.Join(", ", columnas.Select(x => Corchetes(x.Item1)));
                // With an identity column in the explicit list, the INSERT fails unless
                // IDENTITY_INSERT is on; turning it on keeps the original identity values.
                var conIdentidad = columnas.Any(x => x.Item2);
                // Execute returns the rows affected by the INSERT, which is the count reported in
                // the MOVED line.
                var filas = cm.Execute(
                    (conIdentidad ? $"SET IDENTITY_INSERT {Corchetes(m)}.dbo.{Corchetes(t)} ON; " : "") +
                    $"INSERT INTO {Corchetes(m)}.dbo.{Corchetes(t)} ({lista}) SELECT {lista} FROM dbo.{Corchetes(t)};" +
                    (conIdentidad ? $" SET IDENTITY_INSERT {Corchetes(m)}.dbo.{Corchetes(t)} OFF;" : ""),
                    transaction: tx);
                // The local table has to be renamed first, because the synonym needs the same name
                // in the dbo schema.
                cm.Execute("EXEC sp_rename @a, @b", new { a = "dbo." + t, b = t + tempCol }, tx);
                cm.Execute($"CREATE SYNONYM dbo.{Corchetes(t)} FOR {Corchetes(m)}.dbo.{Corchetes(t)}", transaction: tx);
                tx.Commit();
                // Status format is table:MOVED:rows:master, for example EMPLEA1:MOVED:250:Maestra.
                problemas.Add($"{t}:MOVED:{filas}:{m}");
            }
            catch (Exception ex) { log.LogError(ex, "MoverIdentidad tabla {T}", t); problemas.Add($"{t}:FAILED:{ex.Message}"); }
        }

        // After all tables are processed, the named procedure in the master is refreshed if it
        // exists; a failure here is only logged and does not change the result.
        try
        {
            var cs = new SqlConnectionStringBuilder(principal) { InitialCatalog = m, TrustServerCertificate = true };
            using var cb = new SqlConnection(cs.ConnectionString);
            cb.Open();
            cb.Execute("IF OBJECT_ID(N'dbo.SP_Sincronizar_Empleado1_Local', N'P') IS NOT NULL EXEC sp_refreshsqlmodule N'dbo.SP_Sincronizar_Empleado1_Local';");
        }
        catch (Exception ex) { log.LogWarning(ex, "MOVER.SP_Sincronizar_Empleado1_Local"); }

        return problemas;
    }

    /// <summary>
    /// Deja los sinonimos de la empresa apuntando a la maestra: para cada tabla de identidad
    /// que exista en la maestra, la tabla local (si la hay) se renombra como respaldo y se crea
    /// el sinonimo. Otros objetos con ese nombre no se tocan. Devuelve cuantas tablas se alinearon.
    /// </summary>
    public static int SinonimosEn(string connEmpresa, IConfiguration cfg, ILogger? log = null)
    {
        // Unlike MoverIdentidad, no rows are copied here. The local table is only renamed, so its
        // rows stay in the backup while the synonym reads the master.
        var nombreMaestra = Nombre(cfg);
        var alineadas = 0;
        try
        {
            using var c = new SqlConnection(connEmpresa);
            c.Open();
            if (string.Equals(c.Database, nombreMaestra, StringComparison.OrdinalIgnoreCase)) return 0; // la maestra no apunta a si misma
            var principal = cfg.GetConnectionString("DefaultConnection");
            // The database named in DefaultConnection is also skipped; MoverIdentidad(cfg) is the
            // method that moves that one.
            if (!string.IsNullOrWhiteSpace(principal) && string.Equals(c.Database, new SqlConnectionStringBuilder(principal).InitialCatalog, StringComparison.OrdinalIgnoreCase)) return 0;
            var maestraTiene = c.ExecuteScalar<int?>("SELECT 1 FROM sys.databases WHERE name=@m", new { m = nombreMaestra });
            if (maestraTiene == null) return 0;
            // The "_sm" suffix is what QuitarSinonimosTemporal searches for when it undoes this
            // method.
            var temp = "_sm" + DateTime.UtcNow.ToString("HHmmss");
            foreach (var t in TablasIdentidad)
            {
                var enMaestra = c.ExecuteScalar<int?>("SELECT CASE WHEN OBJECT_ID(@n, 'U') IS NOT NULL THEN 1 ELSE 0 END", new { n = Corchetes(nombreMaestra) + ".dbo." + Corchetes(t) });
                // Only tables that already exist as user tables in the master get a synonym.
                if (enMaestra.GetValueOrDefault() != 1) continue;
                var tipo = c.ExecuteScalar<string>("SELECT RTRIM(type) FROM sys.objects WHERE object_id = OBJECT_ID(@t)", new { t = "dbo." + t });
                if (tipo == "SN") continue;
                using var tx = c.BeginTransaction();
                // A local user table is renamed out of the way; with no local object, only the
                // synonym is created.
                if (tipo == "U") c.Execute("EXEC sp_rename @a, @b", new { a = "dbo." + t, b = t + temp }, tx);
                else if (tipo != null) { tx.Rollback(); continue; } // otro objeto con ese nombre: nunca repointar
                c.Execute($"CREATE SYNONYM dbo.{Corchetes(t)} FOR {Corchetes(nombreMaestra)}.dbo.{Corchetes(t)}", transaction: tx);
                tx.Commit();
                // The count includes both renamed tables and synonyms created where no local
                // object existed.
                alineadas++;
            }
        }
        catch (Exception ex) { log?.LogWarning(ex, "SinonimosEn {DB}", new SqlConnectionStringBuilder(connEmpresa).InitialCatalog); }
        return alineadas;
    }

    /// <summary>
    /// Deshace lo que hace SinonimosEn: retira los sinonimos de identidad de la empresa y
    /// devuelve a su nombre la tabla de respaldo mas reciente, si existe. Devuelve cuantas
    /// tablas se trataron.
    /// </summary>
    public static int QuitarSinonimosTemporal(string connEmpresa, IConfiguration cfg, ILogger? log = null)
    {
        var alineadas = 0;
        try
        {
            var nombreMaestra = Nombre(cfg);
            using var c = new SqlConnection(connEmpresa);
            c.Open();
            // A connection whose current database is the master returns 0 at once.
            if (string.Equals(c.Database, nombreMaestra, StringComparison.OrdinalIgnoreCase)) return 0;
            // mismo recorte que SinonimosEn.
            var principal = cfg.GetConnectionString("DefaultConnection");
            if (!string.IsNullOrWhiteSpace(principal) && string.Equals(c.Database, new SqlConnectionStringBuilder(principal).InitialCatalog, StringComparison.OrdinalIgnoreCase)) return 0;
            foreach (var t in TablasIdentidad)
            {
                var tipo = c.ExecuteScalar<string>("SELECT RTRIM(type) FROM sys.objects WHERE object_id = OBJECT_ID(@t)", new { t = "dbo." + t });
                // Only names that are currently synonyms are undone; local tables are never
                // touched.
                if (tipo != "SN") continue;
                // The [_] escapes the LIKE wildcard, so for EMPLEA4 the pattern matches
                // EMPLEA4_sm140509 but not EMPLEA4D1_sm140509. The most recently created match
                // wins.
                var temp = c.ExecuteScalar<string>("SELECT TOP 1 name FROM sys.tables WHERE name LIKE @p ORDER BY create_date DESC", new { p = t + "[_]sm%" });
                using var tx = c.BeginTransaction();
                c.Execute("DROP SYNONYM dbo." + Corchetes(t), transaction: tx);
                // Without a matching backup, for example when only an "_mv" backup exists, the
                // synonym is dropped and nothing takes its name.
                if (temp != null)
                    c.Execute("EXEC sp_rename @a, @b", new { a = "dbo." + temp, b = t }, tx);
                tx.Commit();
                alineadas++;
            }
        }
        catch (Exception ex) { log?.LogWarning(ex, "QuitarSinonimosTemporal {DB}", new SqlConnectionStringBuilder(connEmpresa).InitialCatalog); }
        // As in SinonimosEn, an exception ends the loop, and the count covers only the tables
        // committed before it.
        return alineadas;
    }

    /// <summary>
    /// Busca sinonimos de identidad cuyo objeto destino ya no existe, los retira y, si hay
    /// una tabla de respaldo, la devuelve a su nombre. Devuelve una linea por arreglo.
    /// </summary>
    public static List<string> RepararSinonimosHuerfanos(string connEmpresa, ILogger? log = null)
    {
        var arreglos = new List<string>();
        try
        {
            using var c = new SqlConnection(connEmpresa);
            c.Open();
            foreach (var t in TablasIdentidad)
            {
                // Returns the synonym's target text only when OBJECT_ID cannot resolve it, so
                // synonyms whose target still exists give null and are skipped.
                var f = c.ExecuteScalar<string>("SELECT base_object_name FROM sys.synonyms WHERE name = @t AND OBJECT_ID(base_object_name) IS NULL", new { t });
                if (f == null) continue;
                // The pattern requires an underscore right after the table name, so it matches
                // both "_mv" and "_sm" backups; the most recently created one is restored.
                var g = c.ExecuteScalar<string>("SELECT TOP 1 name FROM sys.tables WHERE name LIKE @p ORDER BY create_date DESC", new { p = t + "[_]%" });
                using var tx = c.BeginTransaction();
                c.Execute("DROP SYNONYM dbo." + Corchetes(t), transaction: tx);
                if (g != null)
                    c.Execute("EXEC sp_rename @a, @b", new { a = "dbo." + g, b = t }, tx);
                tx.Commit();
                // Each line gives the table, the old target text, and either the backup that was
                // restored or "limpio" when there was none.
                arreglos.Add(t + "<-" + f + ": " + (g != null ? "restaurada " + g : "limpio"));
            }
        }
        catch (Exception ex) { log?.LogWarning(ex, "RepararSinonimosHuerfanos"); arreglos.Add("error"); }
        return arreglos;
    }

    /// <summary>Nombre de la base para el setup: la configurada o, si no hay, segun las bases existentes en el servidor.</summary>
    public static string NombreParaSetup(IConfiguration cfg, string connServidor)
    {
        // A configured name always wins; the server is queried only when neither setting has a
        // value.
        if (cfg["NombreBd"] is { Length: > 0 } || cfg["BaseDatosMaestra"] is { Length: > 0 })
            return Nombre(cfg);
        using var c = new SqlConnection(connServidor);
        c.Open();
        // Without configuration, the default name from Nombre (Maestra) is used whether or not a
        // database by that name already exists.
        var existen = c.ExecuteScalar<int?>("SELECT 1 FROM sys.databases WHERE name=N'Maestra'");
        return Nombre(cfg);
    }

    /// <summary>
    /// true si la base tiene filas de usuarios.
    /// </summary>
    public static bool TieneUsuarios(string conn)
    {
        using var c = new SqlConnection(conn);
        c.Open();
        // ExecuteScalar returns the 1 from the first row, or null for an empty table, so only an
        // empty EMNOVE gives false. The name also resolves through a synonym.
        return c.ExecuteScalar<int?>("SELECT 1 FROM dbo.EMNOVE") == 1;
    }

    /// <summary>
    /// true si alguno de los recursos embebidos indicados menciona una tabla de identidad.
    /// </summary>
    public static bool TocaIdentidad(IEnumerable<string> recursos)
    {
        var asm = Assembly.GetExecutingAssembly();
        foreach (var rec in recursos)
        {
            // A resource name not found in the assembly is skipped rather than treated as an
            // error.
            using var s = asm.GetManifestResourceStream(rec);
            if (s == null) continue;
            using var sr = new StreamReader(s);
            var txt = sr.ReadToEnd();
            // This is a plain case-insensitive substring test, so an identity table name inside
            // comments or inside a longer name also counts.
            if (TablasIdentidad.Any(t => txt.Contains(t, StringComparison.OrdinalIgnoreCase))) return true;
        }
        return false;
    }

    /// <summary>
    /// Script CREATE TABLE (columnas, IDENTITY, DEFAULT, clave primaria, restricciones UNIQUE
    /// e indices) de la tabla local, para crearla igual en la maestra.
    /// </summary>
    private static string ArmarIdentidadTabla(SqlConnection c, SqlTransaction tx, string t)
    {
        // The twelve selected columns follow the order of the Columna alias, and the last five
        // fill Extra. IDENTITYPROPERTY returns null for columns without identity, and the default
        // columns are null when there is no default constraint.
        var cols = c.Query<Columna>(
            @"SELECT c.name, ty.name, c.max_length, c.precision, c.scale, c.is_nullable, c.is_identity,
    IDENTITYPROPERTY(c.object_id, 'SeedValue'), IDENTITYPROPERTY(c.object_id, 'IncrementValue'),
    dc.definition, dc.name, c.collation_name
FROM sys.columns c
JOIN sys.types ty ON ty.user_type_id = c.user_type_id
LEFT JOIN sys.default_constraints dc ON dc.object_id = c.default_object_id
WHERE c.object_id = OBJECT_ID(@t)
ORDER BY c.column_id", new { t = "dbo." + t }, tx).ToList();

        var sb = new StringBuilder("CREATE TABLE dbo." + Corchetes(t) + " (");
        // Each column line is the quoted name, the type, an optional COLLATE (collation_name is
        // null for non-character types), optional IDENTITY(seed,increment), nullability, and a
        // named DEFAULT copied verbatim from the local definition.
        sb.Append(string.Join(",", cols.Select(x => string.Concat(new[]
        {
            "\n    ",
            Corchetes(x.Nombre),
            " ",
            TipoSql(x),
            x.Extra.Intercalacion != null ? " COLLATE " + x.Extra.Intercalacion : "",
            x.Identidad ? $" IDENTITY({Convert.ToInt64(x.Extra.Semilla)},{Convert.ToInt64(x.Extra.Incremento)})" : "",
            x.Nulo ? " NULL" : " NOT NULL",
            x.Extra.Defecto != null ? " CONSTRAINT " + Corchetes(x.Extra.NombreDefecto) + " DEFAULT " + x.Extra.Defecto : ""
        }))));

        // type > 0 leaves out the heap entry, so only real indexes are scripted, in index_id
        // order.
        var indices = c.Query<(int Id, string Nombre, string Tipo, bool Unico, bool Primaria, bool Restriccion)>(
            "SELECT index_id, name, type_desc, is_unique, is_primary_key, is_unique_constraint FROM sys.indexes WHERE object_id = OBJECT_ID(@t) AND type > 0 ORDER BY index_id",
            new { t = "dbo." + t }, tx).ToList();
        var extra = new StringBuilder();
        foreach (var h in indices)
        {
            var ic = c.Query<(string Nombre, bool Desc, bool Incluida)>(
                "SELECT col.name, ic.is_descending_key, ic.is_included_column FROM sys.index_columns ic JOIN sys.columns col ON col.object_id = ic.object_id AND col.column_id = ic.column_id WHERE ic.object_id = OBJECT_ID(@t) AND ic.index_id = @i ORDER BY ic.key_ordinal, ic.index_column_id",
                new { t = "dbo." + t, i = h.Id }, tx).ToList();
            // Ordering by key_ordinal keeps the key column order; included columns have no key
            // position and are filtered into INCLUDE instead.
            var clave = string.Join(", ", ic.Where(x => !x.Incluida).Select(x => Corchetes(x.Nombre) + (x.Desc ? " DESC" : " ASC")));
            var incluye = ic.Any(x => x.Incluida)
                ? " INCLUDE (" + string.Join(", ", ic.Where(x => x.Incluida).Select(x => Corchetes(x.Nombre))) + ")"
                : "";
            // Any type_desc that begins with CLUSTERED is scripted as CLUSTERED, and every other
            // type as NONCLUSTERED.
            var tipo = h.Tipo.StartsWith("CLUSTERED") ? "CLUSTERED" : "NONCLUSTERED";
            // Primary keys and unique constraints go inside CREATE TABLE; other indexes are
            // collected into separate CREATE INDEX statements.
            if (h.Primaria)
                sb.Append(",\n    CONSTRAINT " + Corchetes(h.Nombre) + " PRIMARY KEY " + tipo + " (" + clave + ")");
            else if (h.Restriccion)
                sb.Append(",\n    CONSTRAINT " + Corchetes(h.Nombre) + " UNIQUE " + tipo + " (" + clave + ")");
            else
                extra.Append("\nCREATE " + (h.Unico ? "UNIQUE " : "") + tipo + " INDEX " + Corchetes(h.Nombre) + " ON dbo." + Corchetes(t) + " (" + clave + ")" + incluye + ";");
        }
        // The result is one batch: CREATE TABLE first, then the index statements, which need the
        // table to exist.
        sb.Append("\n);").Append(extra);
        return sb.ToString();
    }

    /// <summary>
    /// max_length is in bytes and nchar types use two bytes per character, so nvarchar with
    /// max_length 100 becomes nvarchar(50), and -1 becomes max. For time types the scale is the
    /// fractional-seconds precision; every other type is written by name alone.
    /// </summary>
    private static string TipoSql(Columna x) => x.Tipo switch
    {
        "nvarchar" or "nchar" => $"{x.Tipo}({(x.Largo == -1 ? "max" : (x.Largo / 2).ToString())})",
        "varchar" or "char" or "varbinary" or "binary" => $"{x.Tipo}({(x.Largo == -1 ? "max" : x.Largo.ToString())})",
        "decimal" or "numeric" => $"{x.Tipo}({x.Precision},{x.Escala})",
        "time" or "datetime2" or "datetimeoffset" => $"{x.Tipo}({x.Escala})",
        _ => x.Tipo
    };
}
