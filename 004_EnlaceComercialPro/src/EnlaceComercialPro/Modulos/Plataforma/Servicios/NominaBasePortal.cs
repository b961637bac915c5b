/*
 * Moves a payroll company's tables from its source database into a separate work database on the
 * same SQL Server instance, and back again. MoverAsync runs RevisarAsync's checks and takes a
 * session-owned application lock. It then backs up and verifies the source, creates the work
 * database with the source's collation and compatibility level, adds synonyms through
 * SincronizarAtajos, copies the tables in one transaction through CopiarAsync, records the work
 * database with _centro.FijarBasePortal and renames the copied source tables through ApartarAsync.
 * RegresarAsync walks the reverse path under the same lock, and local flags decide what a failure
 * reports. CrearVaciaAsync and ApartarViejasAsync reuse the same helpers without copying data.
 */
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// La base de trabajo de una cliente de nómina.
///
/// **Mover**: respalda la base de origen, crea la base de trabajo con la misma colación,
/// le pone atajos hacia las tablas de la base de origen, copia las tablas de nómina dentro
/// de una transacción (comparando renglones y sumas de verificación) y aparta las tablas
/// copiadas en la base de origen con <see cref="PrefijoViejas"/>.
///
/// **Regresar**: respalda la base de trabajo, devuelve las tablas apartadas a su nombre,
/// copia los datos de vuelta a la base de origen y archiva la base de trabajo con fecha.
///
/// Cada operación toma un candado de aplicación por base, de modo que dos sesiones no
/// trabajan a la vez sobre la misma cliente.
/// </summary>
public sealed class NominaBasePortal
{
    /// <summary>Prefijo de la base de trabajo.</summary>
    public const string Prefijo = "Enlace_";
    /// <summary>Prefijo de las tablas apartadas en la base de origen.</summary>
    public const string PrefijoViejas = "ECP_old_";
    /// <summary>
    /// Prefix of the application-lock resource. The resource is this prefix plus the source
    /// database name, so MoverAsync and RegresarAsync on the same company compete for one lock.
    /// </summary>
    private const string ProvedorExt = "ECP_BasePortal:";

    /// <summary>
    /// Migration history table. CopiarAsync leaves it out of both the destination list and the
    /// missing-table check, and MoverAsync renames it in the source along with the copied tables.
    /// </summary>
    private const string Versiones = "SchemaVersions";
    private const string SqlTomarCandado = "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;";
    /// <summary>
    /// Must run on the same connection that took the lock, since a 'Session' lock belongs to that
    /// connection.
    /// </summary>
    private const string SqlSoltarCandado = "EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session';";
    /// <summary>
    /// Returns the source's collation and compatibility level, which are reused when creating the
    /// work database so that both databases compare text the same way.
    /// </summary>
    private const string SqlColacion = "SELECT collation_name, CAST(compatibility_level AS int) FROM sys.databases WHERE name = @db";
    /// <summary>
    /// OBJECT_ID with type 'U' matches only user tables, so a synonym or view with the same name
    /// reads as 0.
    /// </summary>
    private const string SqlExisteTabla = "SELECT CASE WHEN OBJECT_ID(@t, 'U') IS NULL THEN 0 ELSE 1 END";

    private readonly NominaConnection _conn;
    private readonly CentroEmpresas _centro;
    private readonly NominaSchemaProvisioner _prov;
    private readonly IConfiguration _cfg;
    private readonly ILogger<NominaBasePortal> _log;

    /// <summary>After maintenance: the pooled connections this process holds on the portal base's server are let go.</summary>
    public static void Soltar(string servidorCs, string db, ILogger log)
    {
        SqlConnection.ClearPool(new SqlConnection(servidorCs));
        log.LogInformation("Base del portal de {Db} soltada", db);
    }

    public NominaBasePortal(NominaConnection conn, CentroEmpresas centro, NominaSchemaProvisioner prov, IConfiguration cfg, ILogger<NominaBasePortal> log)
    {
        _conn = conn;
        _centro = centro;
        _prov = prov;
        _cfg = cfg;
        _log = log;
    }

    /// <summary>Nombre de la base de trabajo de una base de origen.</summary>
    public static string Nombre(string db) => Prefijo + db;

    /// <summary>
    /// Quotes an identifier by doubling any closing bracket, so "a]b" becomes "[a]]b]". Every
    /// database, table and column name concatenated into SQL in this class goes through it.
    /// </summary>
    private static string Bracket(string s) => "[" + s.Replace("]", "]]") + "]";

    /// <summary>Las tablas de la base de origen que llevan atajo en la base de trabajo.</summary>
    public static bool LlevaAtajo(string tabla) => tabla.StartsWith(Prefijo, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Checked only in SincronizarAtajos, before the source name is used there.
    /// </summary>
    private static readonly Regex NombreValido = new(@"^[A-Za-z0-9_\-]+$");
    /// <summary>
    /// The collation is concatenated into CREATE DATABASE, where it cannot be a parameter, so only
    /// letters, digits and underscores are accepted.
    /// </summary>
    private static readonly Regex ColacionValida = new(@"^[A-Za-z0-9_]+$");
    /// <summary>
    /// Source tables that may hold rows and still be missing from the destination without making
    /// CopiarAsync fail.
    /// </summary>
    private static readonly HashSet<string> TablasIgnorables = new(StringComparer.OrdinalIgnoreCase) { "sysdiagrams", "Emp_Sesiones", "Emp_Bitacora" };
    /// <summary>
    /// Columns of these types still get copied, but they are left out of the BINARY_CHECKSUM that
    /// CopiarAsync compares.
    /// </summary>
    private static readonly HashSet<string> TiposSinChecksum = new(StringComparer.OrdinalIgnoreCase) { "text", "ntext", "image", "xml", "geography", "geometry", "hierarchyid", "sql_variant", "timestamp" };

    /// <summary>
    /// Deja en la base de <paramref name="enlaceConn"/> un atajo por cada tabla de
    /// <paramref name="britevexDb"/> que lo lleva: borra los atajos que sobran o apuntan a
    /// otro lado y crea los que faltan, salvo donde ya hay una tabla con ese nombre.
    /// Devuelve (creados, borrados).
    /// </summary>
    public static (int creados, int borrados) SincronizarAtajos(string enlaceConn, string britevexDb, ILogger? log = null)
    {
        // The name is used inside SELECT and ALTER DATABASE text, so it is limited to letters,
        // digits, underscores and hyphens.
        if (!NombreValido.IsMatch(britevexDb)) throw new ArgumentException("BD inválida");
        using var srv = new SqlConnection(enlaceConn);
        srv.Open();

        // Switching a read-only source to read-write is best effort: any failure here is logged,
        // and the sync goes on.
        try
        {
            var soloLectura = srv.ExecuteScalar<int?>("SELECT CAST(is_read_only AS int) FROM sys.databases WHERE name = @db", new { db = britevexDb });
            if (soloLectura == 1)
            {
                srv.Execute("ALTER DATABASE " + Bracket(britevexDb) + " SET READ_WRITE WITH ROLLBACK IMMEDIATE;");
                log?.LogInformation("ECP_PORTAL: {Db} quedó en lectura-escritura", britevexDb);
            }
        }
        catch (Exception ex)
        {
            log?.LogError(ex, "ECP_PORTAL: revisar el estado de {Db}", britevexDb);
        }

        // Source tables that qualify for a shortcut, read through a three-part name from the
        // connection's own database.
        var propios = srv.Query<string>("SELECT t.name FROM " + Bracket(britevexDb) + ".sys.tables t WHERE t.is_ms_shipped = 0")
            .Where(LlevaAtajo).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Synonyms and tables are both read from the dbo schema of the database that enlaceConn
        // opens, that is, the work database.
        var atajos = srv.Query<(string Nombre, string Tabla)>("""
            SELECT s.name AS Nombre, s.base_object_name AS Tabla
            FROM sys.synonyms s
            WHERE s.schema_id = SCHEMA_ID('dbo')
            """).ToDictionary(x => x.Nombre, x => x.Tabla, StringComparer.OrdinalIgnoreCase);
        var tablas = srv.Query<string>("SELECT t.name FROM sys.tables t WHERE t.schema_id = SCHEMA_ID('dbo')")
            .ToHashSet(StringComparer.OrdinalIgnoreCase);

        var creados = 0; var borrados = 0;
        // First pass: drops every dbo synonym that either no longer matches a qualifying source
        // table or points somewhere other than Objetivo(name).
        foreach (var (name, tableName) in atajos)
        {
            if (propios.Contains(name) && string.Equals(tableName, Objetivo(name), StringComparison.OrdinalIgnoreCase)) continue;
            srv.Execute($"DROP SYNONYM {Bracket(name)}");
            borrados++;
        }
        // Second pass: creates the missing synonyms. A synonym dropped in the first pass for a
        // wrong target is still in atajos with its old target, so the target comparison fails and
        // it is recreated here.
        foreach (var n in propios)
        {
            if (atajos.TryGetValue(n, out var actual) && string.Equals(actual, Objetivo(n), StringComparison.OrdinalIgnoreCase)) continue;
            // A real table with the same name wins, and no synonym is created for it.
            if (tablas.Contains(n))
            {
                log?.LogInformation("SincronizarAtajos: {Atajo} ya es una tabla, no se crea atajo hacia {Db}", n, britevexDb);
                continue;
            }
            srv.Execute($"CREATE SYNONYM {Bracket(n)} FOR {Objetivo(n)}");
            creados++;
        }
        if (creados + borrados > 0 && log != null) log.LogInformation("ECP_PORTAL: atajos ({Db}) {Creados} creados, {Borrados} borrados", britevexDb, creados, borrados);
        return (creados, borrados);

        // Target of a shortcut, for example "[Acme].dbo.[Enlace_X]" for source "Acme" and table
        // "Enlace_X".
        string Objetivo(string t) => Bracket(britevexDb) + ".dbo." + Bracket(t);
    }

    /// <summary>
    /// Counts rows from the partition metadata of the heap (index 0) or clustered index (1), summed
    /// over partitions, so the figures are catalog counts and not an exact COUNT.
    /// </summary>
    private static async Task<List<TablaInfo>> TablasAsync(SqlConnection c, string db)
    {
        var tablas = await c.QueryAsync<TablaInfo>($"""
            SELECT t.name AS Tabla, SUM(p.rows) AS Renglones
            FROM {Bracket(db)}.sys.tables t
            JOIN {Bracket(db)}.sys.partitions p ON p.object_id = t.object_id AND p.index_id IN (0, 1)
            WHERE t.is_ms_shipped = 0
            GROUP BY t.name
            ORDER BY t.name
            """);
        return tablas.ToList();
    }

    private static async Task<bool> ExisteBaseAsync(SqlConnection srv, string nombre)
    {
        return await srv.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.databases WHERE name = @n", new { n = nombre }) > 0;
    }

    /// <summary>
    /// Returns the columns in column_id order. The table is located with OBJECT_ID on a bracketed
    /// three-part name, so the lookup works from a connection to either database.
    /// </summary>
    private static async Task<List<Columna>> ColumnasAsync(SqlConnection c, string db, string tabla, SqlTransaction? tx = null)
    {
        var columnas = await c.QueryAsync<Columna>($"""
            SELECT c.name AS Nombre, ty.name AS Tipo, c.is_identity AS Identidad, c.is_computed AS Calculada,
                   c.max_length AS Largo, c.precision AS Precision, c.scale AS Escala
            FROM {Bracket(db)}.sys.columns c
            JOIN {Bracket(db)}.sys.types ty ON ty.user_type_id = c.user_type_id
            WHERE c.object_id = OBJECT_ID(@full)
            ORDER BY c.column_id
            """, new { full = Bracket(db) + ".dbo." + Bracket(tabla) }, tx);
        return columnas.ToList();
    }

    /// <summary>
    /// Builds a column type for ALTER TABLE ADD. max_length is in bytes and -1 means max, so
    /// varchar 50 gives varchar(50), nvarchar 100 gives nvarchar(50), and -1 gives max. decimal
    /// uses precision and scale, for example decimal(18,2), and time, datetime2 and datetimeoffset
    /// take the scale as their fractional precision.
    /// </summary>
    private static string TipoSql(Columna x)
    {
        var t = x.Tipo.ToLowerInvariant();
        // The type name ends up in DDL text, so anything outside lowercase letters, digits and
        // underscores throws.
        if (!Regex.IsMatch(t, "^[a-z0-9_]+$"))
            throw new InvalidOperationException("Tipo de columna no admitido: " + x.Tipo);
        return t switch
        {
            "varchar" or "char" or "varbinary" or "binary" => t + "(" + (x.Largo != -1 ? x.Largo.ToString() : "max") + ")",
            "nvarchar" or "nchar" => t + "(" + (x.Largo != -1 ? (x.Largo / 2).ToString() : "max") + ")",
            "decimal" or "numeric" => $"{t}({x.Precision},{x.Escala})",
            "time" or "datetime2" or "datetimeoffset" => $"{t}({x.Escala})",
            _ => t,
        };
    }

    /// <summary>
    /// Takes the backup folder from the CarpetaRespaldos setting in the Enlace database. Any error
    /// there is swallowed, and an empty or relative value falls back to the instance's default
    /// backup path. The result is that folder plus the sub folder, which gets created.
    /// </summary>
    private string CarpetaRespaldos(string sub)
    {
        string? carpeta = null;
        try
        {
            var cs = _cfg.GetConnectionString("Enlace");
            if (cs != null)
            {
                using var c = new SqlConnection(cs);
                carpeta = c.ExecuteScalar<string>("SELECT Valor FROM SIST_CONFIGURACION WHERE Clave = 'CarpetaRespaldos'");
            }
        }
        catch
        {
        }
        if (string.IsNullOrWhiteSpace(carpeta) || !Path.IsPathRooted(carpeta))
        {
            using var c = new SqlConnection(_conn.Servidor("master"));
            carpeta = c.ExecuteScalar<string>("SELECT CAST(SERVERPROPERTY('InstanceDefaultBackupPath') AS nvarchar(4000))");
        }
        if (string.IsNullOrWhiteSpace(carpeta))
            throw new InvalidOperationException("No hay carpeta de respaldos configurada.");
        var ruta = Path.Combine(carpeta.Trim(), sub);
        Directory.CreateDirectory(ruta);
        return ruta;
    }

    /// <summary>
    /// The file name is the database name and a local timestamp, under a folder named after the
    /// reason. COPY_ONLY leaves the server's regular backup sequence untouched, and INIT overwrites
    /// any backup sets already in the file. A commandTimeout of 0 disables the client timeout.
    /// </summary>
    private async Task<string> RespaldarAsync(SqlConnection srv, string db, string motivo)
    {
        var archivo = Path.Combine(CarpetaRespaldos(motivo), $"{db}_{DateTime.Now:yyyyMMdd_HHmmss}.bak");
        await srv.ExecuteAsync("BACKUP DATABASE " + Bracket(db) + " TO DISK = @f WITH COPY_ONLY, INIT, NAME = @n",
            new { f = archivo, n = "Respaldo " + motivo + " de " + db }, commandTimeout: 0);
        // Reads the file back. If it is unreadable, the call throws, so the caller stops before
        // changing anything.
        await srv.ExecuteAsync("RESTORE VERIFYONLY FROM DISK = @f", new { f = archivo }, commandTimeout: 0);
        return archivo;
    }

    /// <summary>
    /// Only collects problems and does not throw for them. Puede is true only when the list is
    /// empty. The source's table list and its total catalog row count come back along with the
    /// problems.
    /// </summary>
    public async Task<Revision> RevisarAsync(string db)
    {
        var rev = new Revision
        {
            Db = db,
            Destino = Nombre(db),
            BasePortal = _centro.BasePortal(db),
        };
        using var srv = new SqlConnection(_conn.Servidor("master"));
        await srv.OpenAsync();
        rev.ExisteDestino = await ExisteBaseAsync(srv, rev.Destino);
        if (rev.BasePortal != null)
            rev.Problemas.Add("Ya trabaja en la base " + rev.BasePortal + ".");
        else if (rev.ExisteDestino)
            rev.Problemas.Add("Ya existe la base " + rev.Destino + "; hay que quitarla antes de mover.");
        if (!string.Equals(_centro.Estado("Nomina", db), "Activa", StringComparison.OrdinalIgnoreCase))
            rev.Problemas.Add("La nómina de esta empresa no está activa.");
        if (OperacionesNomina.EnCurso(db))
            rev.Problemas.Add("Ya hay una operación en curso sobre esta base.");
        rev.Tablas = await TablasAsync(srv, db);
        rev.Renglones = rev.Tablas.Sum(t => t.Renglones);
        return rev;
    }

    public async Task<Resultado> MoverAsync(string db, string usuario)
    {
        var res = new Resultado();
        var rev = await RevisarAsync(db);
        // Every problem message is joined into the result, and nothing gets locked or changed.
        if (!rev.Puede)
        {
            res.Mensaje = string.Join(" ", rev.Problemas);
            return res;
        }
        var destino = rev.Destino;
        var enlaceCs = _cfg.GetConnectionString("Enlace") ?? throw new InvalidOperationException("Falta la cadena de conexión de Enlace.");
        // This connection has to stay open until the finally block, because it owns the session
        // lock.
        using var candado = new SqlConnection(enlaceCs);
        await candado.OpenAsync();
        if (await candado.ExecuteScalarAsync<int>(SqlTomarCandado, new { res = ProvedorExt + db }) < 0)
        {
            res.Mensaje = "Otra sesión está trabajando con esta base.";
            return res;
        }
        // creada and fijada decide both the cleanup and the message in the catch block. A database
        // that was created but never recorded gets dropped, while one already recorded counts as
        // success.
        var creada = false;
        var fijada = false;
        OperacionesNomina.Iniciar(db, usuario + " (mover)");
        try
        {
            try
            {
                await Task.Delay(1000);
                using var srv = new SqlConnection(_conn.Servidor("master"));
                await srv.OpenAsync();
                var origenCs = _conn.Britevex(db, true);
                // The migrations and the schema provisioning run on the source before the backup,
                // so the backup already holds the migrated schema.
                NominaMigraciones.Aplicar(db, origenCs, _log);
                using (var origen = new SqlConnection(origenCs))
                {
                    await origen.OpenAsync();
                    await _prov.EnsureAsync(origen);
                }
                res.Pasos.Add("Esquema de la base de origen verificado.");
                res.Respaldo = await RespaldarAsync(srv, db, "mover");
                res.Pasos.Add("Respaldo: " + res.Respaldo);

                var (colacion, nivel) = await srv.QueryFirstAsync<(string, int)>(SqlColacion, new { db });
                if (!ColacionValida.IsMatch(colacion ?? ""))
                    throw new InvalidOperationException("Colación inválida: " + colacion);
                // CREATE DATABASE takes no parameters, so the collation has been checked against
                // ColacionValida, and nivel comes through an int CAST.
                await srv.ExecuteAsync("CREATE DATABASE " + Bracket(destino) + " COLLATE " + colacion, commandTimeout: 300);
                creada = true;
                await srv.ExecuteAsync($"ALTER DATABASE {Bracket(destino)} SET RECOVERY SIMPLE; ALTER DATABASE {Bracket(destino)} SET PAGE_VERIFY CHECKSUM; ALTER DATABASE {Bracket(destino)} SET COMPATIBILITY_LEVEL = {nivel};");
                res.Pasos.Add($"Base {destino} creada ({colacion}, nivel {nivel})");

                var destinoCs = _conn.Servidor(destino);
                // Shortcuts are created before the migrations and provisioning run on the new
                // database. Only the count of created shortcuts is reported.
                var (atajos, _) = SincronizarAtajos(destinoCs, db, _log);
                NominaMigraciones.Aplicar(db, destinoCs, _log);
                using (var dest = new SqlConnection(destinoCs))
                {
                    await dest.OpenAsync();
                    await _prov.EnsureAsync(dest);
                }
                res.Pasos.Add($"{atajos} atajos creados");

                // Any row-count or checksum mismatch throws from here, so the company is recorded
                // against the work database only after a successful copy.
                var copiadas = await CopiarAsync(destinoCs, db, destino, res);
                res.Pasos.Add($"{copiadas.Count} tablas copiadas");
                _centro.FijarBasePortal(db, destino, usuario);
                fijada = true;
                NominaCache.Invalidar(db);
                res.Pasos.Add("Base de trabajo: " + destino);

                // With exactas set to true, a copied table keeps its plain name under the
                // old-table prefix unless that name is taken. SchemaVersions is added so that it
                // gets set aside too.
                var apartadas = await ApartarAsync(origenCs, copiadas.Append(Versiones), true);
                res.Pasos.Add($"{apartadas} tablas apartadas como {PrefijoViejas}* en la base de origen");
                res.Ok = true;
                res.Mensaje = "La nómina ya trabaja en " + destino + ".";
                _log.LogInformation("ECP_PORTAL: {Usuario} movió {Db} a {Destino}", usuario, db, destino);
                return res;
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "ECP_PORTAL: mover {Db}", db);
                // Drops the half-built database. Clearing the pools frees pooled connections to
                // it, and SINGLE_USER WITH ROLLBACK IMMEDIATE ends other sessions so that DROP can
                // proceed.
                if (creada && !fijada)
                {
                    try
                    {
                        using var srv = new SqlConnection(_conn.Servidor("master"));
                        await srv.OpenAsync();
                        SqlConnection.ClearAllPools();
                        await srv.ExecuteAsync($"ALTER DATABASE {Bracket(destino)} SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE {Bracket(destino)};", commandTimeout: 300);
                        res.Pasos.Add("La base de trabajo a medias se eliminó.");
                    }
                    catch (Exception ex2)
                    {
                        _log.LogError(ex2, "ECP_PORTAL: eliminar la base a medias {Destino}", destino);
                    }
                }
                // Only InvalidOperationException messages, the ones thrown here with readable
                // text, reach the user. Other errors are shown only as a generic line.
                res.Mensaje = fijada
                    ? "La nómina ya trabaja en la base nueva, pero no se apartaron las tablas de origen; revisa la bitácora."
                    : "No se pudo mover: " + (ex is InvalidOperationException ? ex.Message : "error inesperado, revisa la bitácora.");
                res.Ok = fijada;
                return res;
            }
        }
        finally
        {
            // Runs on every exit after the lock was taken. Release errors are ignored, since
            // closing the connection also drops a session lock.
            OperacionesNomina.Terminar(db);
            try
            {
                await candado.ExecuteAsync(SqlSoltarCandado, new { res = ProvedorExt + db });
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// Copies every table that exists in both databases, from origenDb into the database that
    /// destinoCs opens. It returns the names of those tables. Nothing changes unless every check
    /// passes, except that columns added to the destination stay added.
    /// </summary>
    private async Task<List<string>> CopiarAsync(string destinoCs, string origenDb, string destinoDb, Resultado res)
    {
        using var c = new SqlConnection(destinoCs);
        await c.OpenAsync();
        var enDestino = (await TablasAsync(c, destinoDb)).Select(t => t.Tabla)
            .Where(t => !t.Equals(Versiones, StringComparison.OrdinalIgnoreCase)).ToList();
        var enOrigen = (await TablasAsync(c, origenDb))
            .ToDictionary(t => t.Tabla, t => t.Renglones, StringComparer.OrdinalIgnoreCase);

        // Before any change, fails if a source table with rows has no destination table, unless it
        // is SchemaVersions or ignorable. For example, Emp_X with 12 rows and no destination table
        // produces "Emp_X (12)". Empty source tables without a destination are simply left behind.
        var sinDestino = enOrigen.Where(kv => !enDestino.Contains(kv.Key, StringComparer.OrdinalIgnoreCase)
                && !kv.Key.Equals(Versiones, StringComparison.OrdinalIgnoreCase)
                && kv.Value > 0
                && !TablasIgnorables.Contains(kv.Key)).ToList();
        if (sinDestino.Count > 0)
            throw new InvalidOperationException("Hay tablas con renglones que no existen en el destino: " + string.Join(", ", sinDestino.Select(h => $"{h.Key} ({h.Value})")) + ".");

        var tablas = enDestino.Where(t => enOrigen.ContainsKey(t)).ToList();
        var planes = new List<(string Tabla, List<string> Columnas, bool Identidad, List<string> Suma)>();
        // For each table, adds to the destination any source column it lacks, as a NULL column.
        // Computed and timestamp columns are skipped because they cannot be inserted. This DDL
        // runs outside the later transaction.
        foreach (var tabla in tablas)
        {
            var deOrigen = await ColumnasAsync(c, origenDb, tabla);
            var deDestino = await ColumnasAsync(c, destinoDb, tabla);
            var nd = deDestino.Where(x => !x.Calculada && !EsTimestamp(x)).Select(x => x.Nombre).ToHashSet(StringComparer.OrdinalIgnoreCase);
            foreach (var col in deOrigen.Where(x => !x.Calculada && !EsTimestamp(x) && !nd.Contains(x.Nombre)))
            {
                await c.ExecuteAsync($"ALTER TABLE dbo.{Bracket(tabla)} ADD {Bracket(col.Nombre)} {TipoSql(col)} NULL;");
                nd.Add(col.Nombre);
                res.Pasos.Add($"Columna {tabla}.{col.Nombre} agregada en el destino");
            }
            // The insert list follows source column order and keeps only the columns present in
            // the destination.
            var cols = deOrigen.Where(x => !x.Calculada && !EsTimestamp(x) && nd.Contains(x.Nombre)).Select(x => x.Nombre).ToList();
            var suma = deOrigen.Where(x => cols.Contains(x.Nombre) && !TiposSinChecksum.Contains(x.Tipo)).Select(x => x.Nombre).ToList();
            // IDENTITY_INSERT is decided by whether the destination table has an identity column.
            planes.Add((tabla, cols, deDestino.Any(x => x.Identidad), suma));
        }

        // Everything from here to Commit runs in one transaction. If anything throws, the
        // transaction is disposed without a commit, and the deletes and inserts roll back.
        using var tx = c.BeginTransaction();
        // Disables the constraints on every table first, so the deletes and inserts can run in any
        // table order without tripping foreign keys.
        foreach (var p in planes)
            await c.ExecuteAsync($"ALTER TABLE dbo.{Bracket(p.Tabla)} NOCHECK CONSTRAINT ALL;", transaction: tx);
        foreach (var p in planes)
            await c.ExecuteAsync("DELETE FROM dbo." + Bracket(p.Tabla), transaction: tx, commandTimeout: 600);
        foreach (var p in planes)
        {
            // A table is skipped when it has no copyable columns or when its catalog row count in
            // the source is 0. The DELETE above has already emptied it.
            if (p.Columnas.Count == 0 || enOrigen[p.Tabla] == 0) continue;
            var lista = string.Join(", ", p.Columnas.Select(Bracket));
            // IDENTITY_INSERT is turned back off in the same batch, because a session can have it
            // on for only one table at a time.
            var sql = (p.Identidad ? "SET IDENTITY_INSERT dbo." + Bracket(p.Tabla) + " ON; " : "")
                + $"INSERT INTO dbo.{Bracket(p.Tabla)} ({lista}) SELECT {lista} FROM {Bracket(origenDb)}.dbo.{Bracket(p.Tabla)};"
                + (p.Identidad ? " SET IDENTITY_INSERT dbo." + Bracket(p.Tabla) + " OFF;" : "");
            await c.ExecuteAsync(sql, transaction: tx, commandTimeout: 0);
        }
        // WITH CHECK re-validates the existing rows while it enables the constraints, so a copied
        // row that breaks a constraint throws and rolls back the whole copy.
        foreach (var p in planes)
            await c.ExecuteAsync($"ALTER TABLE dbo.{Bracket(p.Tabla)} WITH CHECK CHECK CONSTRAINT ALL;", transaction: tx, commandTimeout: 600);
        // Compares exact COUNT_BIG values and CHECKSUM_AGG over BINARY_CHECKSUM of the checksum
        // columns on both sides. A table with no checksum columns compares 0 to 0, so only the
        // counts count. The entry for each table is added to res.Tablas before the mismatch check,
        // so the failing table is listed too.
        foreach (var p in planes)
        {
            var (origen, destino, sumaOrigen, sumaDestino) = await c.QueryFirstAsync<(long, long, int, int)>(
                $"SELECT (SELECT COUNT_BIG(*) FROM {Bracket(origenDb)}.dbo.{Bracket(p.Tabla)}), (SELECT COUNT_BIG(*) FROM dbo.{Bracket(p.Tabla)}), {Suma(Bracket(origenDb))}, {Suma(Bracket(destinoDb))}",
                transaction: tx, commandTimeout: 600);
            var igual = origen == destino && sumaOrigen == sumaDestino;
            res.Tablas.Add(new { tabla = p.Tabla, origen, destino, igual });
            if (!igual)
                throw new InvalidOperationException($"La copia de {p.Tabla} no cuadra: origen {origen}, destino {destino} renglones.");

            // Checksum expression for one side. ISNULL turns the NULL that CHECKSUM_AGG gives for
            // an empty table into 0.
            string Suma(string b) => p.Suma.Count != 0
                ? $"ISNULL((SELECT CHECKSUM_AGG(BINARY_CHECKSUM({string.Join(", ", p.Suma.Select(Bracket))})) FROM {b}.dbo.{Bracket(p.Tabla)}), 0)"
                : "0";
        }
        tx.Commit();
        return tablas;

        static bool EsTimestamp(Columna x) => string.Equals(x.Tipo, "timestamp", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Renames each existing table once, dropping its first four characters and adding the
    /// old-table prefix, so Emp_Nomina becomes ECP_old_Nomina; SchemaVersions keeps its whole name
    /// after the prefix. When exactas is false, or the plain
    /// name is already taken, a shared timestamp is inserted after the prefix. Returns how many
    /// were renamed.
    /// </summary>
    private async Task<int> ApartarAsync(string origenCs, IEnumerable<string> tablas, bool exactas)
    {
        using var c = new SqlConnection(origenCs);
        await c.OpenAsync();
        var apartadas = 0;
        var fecha = DateTime.Now.ToString("yyyyMMddHHmmss");
        foreach (var t in tablas.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            // Names that are not an existing user table are skipped, so repeated or stale names
            // cause no error.
            if (await c.ExecuteScalarAsync<int?>(SqlExisteTabla, new { t = "dbo." + Bracket(t) }) != 1) continue;
            var resto = t.Equals(Versiones, StringComparison.OrdinalIgnoreCase) ? Versiones : t.Substring(4);
            var nuevo = PrefijoViejas + resto;
            var fechar = !exactas || await c.ExecuteScalarAsync<int?>(SqlExisteTabla, new { t = "dbo." + Bracket(nuevo) }) == 1;
            if (fechar) nuevo = PrefijoViejas + fecha + "_" + resto;
            // Trimmed to 128 characters, the longest identifier SQL Server allows.
            if (nuevo.Length > 128) nuevo = nuevo.Substring(0, 128);
            await c.ExecuteAsync("EXEC sp_rename @o, @n", new { o = "dbo." + Bracket(t), n = nuevo });
            apartadas++;
        }
        return apartadas;
    }

    /// <summary>Tablas de la base de origen que también están en su base de trabajo.</summary>
    public async Task<List<TablaInfo>> TablasViejasAsync(string db)
    {
        var portal = _centro.BasePortal(db);
        if (portal == null) return new List<TablaInfo>();
        using var srv = new SqlConnection(_conn.Servidor("master"));
        await srv.OpenAsync();
        if (!await ExisteBaseAsync(srv, db) || !await ExisteBaseAsync(srv, portal)) return new List<TablaInfo>();
        var enEnlace = (await TablasAsync(srv, portal)).Select(t => t.Tabla).ToHashSet(StringComparer.OrdinalIgnoreCase);
        return (await TablasAsync(srv, db)).Where(t => enEnlace.Contains(t.Tabla)).ToList();
    }

    public async Task<Resultado> ApartarViejasAsync(string db, string usuario)
    {
        var res = new Resultado();
        var viejas = await TablasViejasAsync(db);
        if (viejas.Count == 0)
        {
            res.Ok = true;
            res.Mensaje = "No hay tablas viejas que apartar.";
            return res;
        }
        // exactas is false, so every table set aside here gets the timestamp form of the name. A
        // later run therefore never collides with an earlier one.
        var n = await ApartarAsync(_conn.Britevex(db, true), viejas.Select(v => v.Tabla), false);
        _log.LogInformation("ECP_PORTAL: {Usuario} apartó {N} tablas viejas de {Db}", usuario, n, db);
        res.Ok = true;
        res.Mensaje = $"Se apartaron {n} tablas viejas.";
        return res;
    }

    /// <summary>
    /// Reverses MoverAsync under the same lock. The work database is backed up first, and the data
    /// is copied back with the connection pointed at the source. pendiente stays true until the
    /// company is no longer recorded against the work database, and it decides both Ok and the
    /// message when something fails.
    /// </summary>
    public async Task<Resultado> RegresarAsync(string db, string usuario)
    {
        var res = new Resultado();
        var portal = _centro.BasePortal(db);
        if (portal == null)
        {
            res.Mensaje = "Esta empresa no tiene base de trabajo.";
            return res;
        }
        var enlaceCs = _cfg.GetConnectionString("Enlace") ?? throw new InvalidOperationException("Falta la cadena de conexión de Enlace.");
        using var candado = new SqlConnection(enlaceCs);
        await candado.OpenAsync();
        if (await candado.ExecuteScalarAsync<int>(SqlTomarCandado, new { res = ProvedorExt + db }) < 0)
        {
            res.Mensaje = "Otra sesión está trabajando con esta base.";
            return res;
        }
        var pendiente = true;
        OperacionesNomina.Iniciar(db, usuario + " (regresar)");
        try
        {
            try
            {
                await Task.Delay(1000);
                using var srv = new SqlConnection(_conn.Servidor("master"));
                await srv.OpenAsync();
                var origenCs = _conn.Britevex(db, true);
                res.Respaldo = await RespaldarAsync(srv, portal, "regresar");
                res.Pasos.Add("Respaldo: " + res.Respaldo);

                // Source tables that also exist in the work database are set aside with a
                // timestamp first, so the renames below do not clash with them.
                var viejas = await TablasViejasAsync(db);
                if (viejas.Count > 0)
                    await ApartarAsync(origenCs, viejas.Select(v => v.Tabla), false);

                using (var origen = new SqlConnection(origenCs))
                {
                    await origen.OpenAsync();
                    // The brackets in the LIKE make each underscore literal instead of a
                    // single-character wildcard.
                    var apartadas = await origen.QueryAsync<string>("SELECT name FROM sys.tables WHERE name LIKE 'ECP[_]old[_]%'");
                    foreach (var vieja in apartadas)
                    {
                        // "Emp_" plus everything after the old-table prefix, so ECP_old_Nomina
                        // becomes Emp_Nomina, and ECP_old_SchemaVersions becomes SchemaVersions.
                        // Timestamped names stay set aside. Renaming is skipped when a table with
                        // that name already exists.
                        var resto = vieja.Substring(PrefijoViejas.Length);
                        if (Regex.IsMatch(resto, @"^\d{14}_")) continue;
                        var original = resto.Equals(Versiones, StringComparison.OrdinalIgnoreCase) ? Versiones : "Emp_" + resto;
                        if (await origen.ExecuteScalarAsync<int?>(SqlExisteTabla, new { t = "dbo." + Bracket(original) }) == 1) continue;
                        await origen.ExecuteAsync("EXEC sp_rename @o, @n", new { o = "dbo." + Bracket(vieja), n = original });
                    }
                }

                NominaMigraciones.Aplicar(db, origenCs, _log);
                using (var origen = new SqlConnection(origenCs))
                {
                    await origen.OpenAsync();
                    await _prov.EnsureAsync(origen);
                }
                res.Pasos.Add("Esquema de la base de origen verificado.");

                // Here the portal is the copy source and db is the destination. The returned table
                // list is not used.
                await CopiarAsync(origenCs, portal, db, res);
                res.Pasos.Add("Datos regresados a la base de origen.");
                _centro.FijarBasePortal(db, null, usuario);
                pendiente = false;
                NominaCache.Invalidar(db);

                // Pooled connections to the work database are cleared before it is put in
                // SINGLE_USER, so that the rename is not blocked.
                SqlConnection.ClearAllPools();
                var archivada = $"{portal}_{DateTime.Now:yyyyMMdd_HHmmss}";
                try
                {
                    // The database gets the portal name plus a timestamp. A failure only leaves it
                    // under its old name and does not fail the whole return.
                    await srv.ExecuteAsync($"ALTER DATABASE {Bracket(portal)} SET SINGLE_USER WITH ROLLBACK IMMEDIATE; ALTER DATABASE {Bracket(portal)} MODIFY NAME = {Bracket(archivada)}; ALTER DATABASE {Bracket(archivada)} SET MULTI_USER;", commandTimeout: 300);
                    res.Pasos.Add("Base de trabajo archivada como " + archivada);
                }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "ECP_PORTAL: archivar la base de trabajo {Portal}", portal);
                    res.Pasos.Add("No se pudo archivar la base de trabajo; se queda con su nombre.");
                }
                res.Ok = true;
                res.Mensaje = "La nómina regresó a la base de origen.";
                _log.LogInformation("ECP_PORTAL: {Usuario} regresó {Db} a la base de origen", usuario, db);
                return res;
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "ECP_PORTAL: regresar {Db}", db);
                res.Mensaje = pendiente
                    ? "No se pudo regresar: " + (ex is InvalidOperationException ? ex.Message : "error inesperado") + ". La base de trabajo sigue activa."
                    : "Los datos ya se regresaron a la base de origen; revisa la bitácora.";
                res.Ok = !pendiente;
                return res;
            }
        }
        finally
        {
            OperacionesNomina.Terminar(db);
            try
            {
                await candado.ExecuteAsync(SqlSoltarCandado, new { res = ProvedorExt + db });
            }
            catch
            {
            }
        }
    }

    /// <summary>Crea (si no existe) una base de trabajo vacía y la deja como la de la empresa.</summary>
    public async Task<string> CrearVaciaAsync(string db, string usuario)
    {
        var nombre = Nombre(db);
        using var srv = new SqlConnection(_conn.Servidor("master"));
        await srv.OpenAsync();
        if (!await ExisteBaseAsync(srv, nombre))
        {
            var (colacion, nivel) = await srv.QueryFirstAsync<(string, int)>(SqlColacion, new { db });
            if (!ColacionValida.IsMatch(colacion ?? ""))
                throw new InvalidOperationException("La base de origen no tiene una colación válida.");
            await srv.ExecuteAsync("CREATE DATABASE " + Bracket(nombre) + " COLLATE " + colacion, commandTimeout: 300);
            await srv.ExecuteAsync($"ALTER DATABASE {Bracket(nombre)} SET RECOVERY SIMPLE; ALTER DATABASE {Bracket(nombre)} SET PAGE_VERIFY CHECKSUM; ALTER DATABASE {Bracket(nombre)} SET COMPATIBILITY_LEVEL = {nivel};");
        }
        var cs = _conn.Servidor(nombre);
        SincronizarAtajos(cs, db, _log);
        NominaMigraciones.Aplicar(db, cs, _log);
        using (var c = new SqlConnection(cs))
        {
            await c.OpenAsync();
            await _prov.EnsureAsync(c);
        }
        _centro.FijarBasePortal(db, nombre, usuario);
        NominaCache.Invalidar(db);
        _log.LogInformation("ECP_PORTAL: {Usuario} creó la base de trabajo vacía de {Db}: {Nombre}", usuario, db, nombre);
        return nombre;
    }

    /// <summary>
    /// Filled by Dapper from the Tabla and Renglones aliases in TablasAsync. Renglones is the
    /// catalog row count.
    /// </summary>
    public sealed class TablaInfo
    {
        public string Tabla { get; set; } = "";
        public long Renglones { get; set; }
    }

    /// <summary>
    /// One row from ColumnasAsync. Largo is max_length in bytes, with -1 meaning max, and TipoSql
    /// turns it into a length.
    /// </summary>
    private sealed class Columna
    {
        public string Nombre { get; set; } = "";
        public string Tipo { get; set; } = "";
        public bool Identidad { get; set; }
        public bool Calculada { get; set; }
        public short Largo { get; set; }
        public byte Precision { get; set; }
        public byte Escala { get; set; }
    }

    /// <summary>
    /// Result of RevisarAsync. Puede is derived from Problemas, so adding any message blocks
    /// MoverAsync.
    /// </summary>
    public sealed class Revision
    {
        public string Db { get; set; } = "";
        public string Destino { get; set; } = "";
        public string? BasePortal { get; set; }
        public bool ExisteDestino { get; set; }
        public List<TablaInfo> Tablas { get; set; } = new();
        public long Renglones { get; set; }
        public List<string> Problemas { get; set; } = new();
        public bool Puede => Problemas.Count == 0;
    }

    /// <summary>
    /// Outcome shown to the user. Pasos collects step messages in order, Tablas holds one anonymous
    /// {tabla, origen, destino, igual} entry per compared table, and Respaldo is the backup file
    /// path.
    /// </summary>
    public sealed class Resultado
    {
        public bool Ok { get; set; }
        public string Mensaje { get; set; } = "";
        public List<string> Pasos { get; set; } = new();
        public List<object> Tablas { get; set; } = new();
        public string? Respaldo { get; set; }
    }
}
