/*
 * Builds the list of company databases reachable from the configured SQL Server instances and
 * caches it for five minutes. ListarEmpresasAsync serves the cache or calls
 * DiscoverAllServersAsync, which scans the server named in ConexionZALSAZO and then each
 * SqlServersExtra entry, reusing that connection's login for the extra servers. For each server,
 * DiscoverSingleServerAsync opens one connection to master, lists the online user databases and
 * drops known non-company names and prefixes. It then runs EsBdBritevexAsync and
 * ExtraerRfcYNombreAsync on the same connection for each remaining database. A failure on one
 * server or one database is logged and skipped, so the result holds whatever could be read.
 */
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Descubre todas las bases de datos BriteVex disponibles en los servidores SQL configurados.
/// Combina el servidor principal (ConexionZALSAZO) con servidores adicionales (SqlServersExtra).
/// Preserva las credenciales originales para cada servidor descubierto.
/// </summary>
public class EmpresaDiscoveryService : IEmpresaDiscoveryService
{
    /// <summary>
    /// Expiración del caché en minutos (para detectar nuevas empresas creadas en caliente).
    /// </summary>
    private const int TTL_MINUTES = 5;

    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    private readonly Microsoft.Extensions.Logging.ILogger<EmpresaDiscoveryService> _logger;
    /// <summary>
    /// Result of the last completed scan. The same list instance goes to every caller until it
    /// expires or is invalidated, so a caller that modifies it changes the cached copy.
    /// </summary>
    private List<EmpresaInfo>?   _cache;
    /// <summary>
    /// MinValue makes the age check fail until a scan has been stored. InvalidateCache resets this
    /// field together with _cache.
    /// </summary>
    private DateTime  _cachedAt = DateTime.MinValue;
    /// <summary>
    /// Guards only the reads and writes of _cache and _cachedAt. No lock is held while scanning.
    /// </summary>
    private readonly object _lock = new();

    /// <summary>BDs de sistema de SQL Server que nunca tienen datos BriteVex.</summary>
    private static readonly HashSet<string> SYSTEM_DBS = new(StringComparer.OrdinalIgnoreCase)
    {
        "master", "tempdb", "model", "msdb",
        // Bases globales de BriteVex que existen en la instancia pero no son empresas
        "GeneralesSQL", "GeneralesLORLEREL", "ComercialSP", "AdminPAQ",
        "BritevexSrvComun", "BritevexActivosNG",
        "ADD_Catalogos", "DB_Directory", "parttech",
    };

    public EmpresaDiscoveryService(
        Microsoft.Extensions.Configuration.IConfiguration config,
        Microsoft.Extensions.Logging.ILogger<EmpresaDiscoveryService> logger)
    {
        _config = config;
        _logger = logger;
    }

    /// <summary>Invalida el caché para forzar un nuevo escaneo en la siguiente llamada.</summary>
    public void InvalidateCache()
    {
        // Both fields are cleared under the lock, so a concurrent ListarEmpresasAsync never sees a
        // null list paired with a fresh timestamp, or the reverse.
        lock (_lock) { _cache = null; _cachedAt = DateTime.MinValue; }
        _logger.LogInformation("[EmpresaDiscovery] Cache invalidado por demanda");
    }

    public async Task<List<EmpresaInfo>> ListarEmpresasAsync(bool forceRefresh = false, CancellationToken ct = default)
    {
        // ¿Caché válido?
        if (!forceRefresh)
        {
            lock (_lock)
            {
                // Age is measured with local DateTime.Now. With TTL_MINUTES = 5, a list stored at
                // 10:00:00 is served until 10:04:59, and a call at 10:05:00 or later rescans.
                if (_cache != null && (DateTime.Now - _cachedAt).TotalMinutes < TTL_MINUTES)
                    return _cache;
            }
        }

        // The lock is released before this await. Concurrent callers that all miss the cache each
        // run their own scan, and the last one to finish is the one stored.
        var resultado = await DiscoverAllServersAsync(ct);
        // Cancellation during the scan only stops it early with a partial list. This throws
        // instead, so the partial result is never cached or returned.
        ct.ThrowIfCancellationRequested();

        lock (_lock)
        {
            _cache      = resultado;
            _cachedAt   = DateTime.Now;
        }

        // The server count is the number of distinct DataSource values among the companies found,
        // so a scanned server with no companies is not counted.
        _logger.LogInformation("[EmpresaDiscovery] Descubrimiento completado: {n} empresa(s) en {s} servidor(es)",
            resultado.Count, resultado.Select(e => e.DataSource).Distinct().Count());

        return resultado;
    }

    // ── Descubrimiento en todos los servidores configurados ────────────────

    private async Task<List<EmpresaInfo>> DiscoverAllServersAsync(CancellationToken ct)
    {
        var allEmpresas = new List<EmpresaInfo>();

        // This one connection string supplies both the active company's database and server, and,
        // once its catalog is switched to master, the main server to scan.
        var baseConn = _config.GetSecureConnectionString("ConexionZALSAZO");
        string? activeDb = null;
        string? activeDataSource = null;

        // Both values stay null when ConexionZALSAZO is missing or unparsable, and then no company
        // is flagged active.
        if (!string.IsNullOrEmpty(baseConn))
        {
            activeDb         = ExtraerInitialCatalog(baseConn);
            activeDataSource = ExtraerDataSource(baseConn);
        }

        // ── 1. Servidor principal desde ConexionZALSAZO ──
        if (!string.IsNullOrEmpty(baseConn))
        {
            try
            {
                // Scanning starts from master because sys.databases is read there and each
                // candidate is then entered with USE. ReemplazarInitialCatalog throws on an
                // unparsable string, and the catch below turns that into a warning.
                var masterConn = ReemplazarInitialCatalog(baseConn, "master");
                var ds = ExtraerDataSource(baseConn);
                // Only the database that matches both the configured catalog and the configured
                // server is flagged active. For example, with Data Source=SRV1 and Initial
                // Catalog=EmpresaA, EmpresaA on SRV1 is active, but a database named EmpresaA on
                // SRV2 is not.
                var empresas = await DiscoverSingleServerAsync(masterConn, ds, activeDb, activeDataSource, ct);
                allEmpresas.AddRange(empresas);
                _logger.LogInformation("[EmpresaDiscovery] Servidor principal '{ds}': {n} empresa(s)", ds, empresas.Count);
            }
            catch (Exception ex) { _logger.LogWarning(ex, "[EmpresaDiscovery] Error escaneando servidor principal — continuando con extras"); }
        }
        else
        {
            _logger.LogWarning("[EmpresaDiscovery] ConexionZALSAZO no configurada — solo se escanearán servidores extra");
        }

        // ── 2. Servidores adicionales desde SqlServersExtra ──
        var extraServers = _config.GetSection("SqlServersExtra").Get<List<string>>();
        // A missing section or an empty array skips this stage. Each entry is a server name, not a
        // full connection string.
        if (extraServers != null && extraServers.Count > 0)
        {
            // Extra servers are reached with the user and password of ConexionZALSAZO. When these
            // stay null (no base string, a parse failure, or no user in it), BuildConnectionString
            // switches to integrated security.
            string? fallbackUser     = null;
            string? fallbackPassword = null;
            if (!string.IsNullOrEmpty(baseConn))
            {
                try
                {
                    var b = new SqlConnectionStringBuilder(baseConn);
                    fallbackUser     = b.UserID;
                    fallbackPassword = b.Password;
                }
                catch { }
            }

            foreach (var extraServer in extraServers)
            {
                // Cancellation stops before the next server. Servers already scanned stay in
                // allEmpresas, but the caller throws instead of caching them.
                if (ct.IsCancellationRequested) break;
                if (string.IsNullOrWhiteSpace(extraServer)) continue;

                var baseDs = string.IsNullOrEmpty(baseConn) ? "" : ExtraerDataSource(baseConn);
                // An extra entry whose trimmed text matches the main Data Source, ignoring case,
                // is skipped so that server is not scanned twice. The match is purely textual, so
                // SRV1 and SRV1,1433 count as different servers.
                if (string.Equals(extraServer.Trim(), baseDs, StringComparison.OrdinalIgnoreCase)) continue;

                try
                {
                    // The trimmed name is used both to connect and as the DataSource stored on
                    // each company, so the active-company match also compares against the trimmed
                    // text.
                    var masterConnStr = BuildConnectionString(extraServer.Trim(), "master", fallbackUser, fallbackPassword);
                    var empresas      = await DiscoverSingleServerAsync(masterConnStr, extraServer.Trim(), activeDb, activeDataSource, ct);
                    allEmpresas.AddRange(empresas);
                    _logger.LogInformation("[EmpresaDiscovery] Servidor extra '{server}': {n} empresa(s)", extraServer, empresas.Count);
                }
                catch (Exception ex) { _logger.LogWarning(ex, "[EmpresaDiscovery] Error escaneando servidor extra '{server}' — se omite", extraServer); }
            }
        }

        return allEmpresas;
    }

    // ── Escaneo de un servidor individual ──────────────────────────────────

    /// <summary>
    /// Consulta sys.databases en el servidor indicado y evalúa cada BD candidata.
    /// </summary>
    private async Task<List<EmpresaInfo>> DiscoverSingleServerAsync(
        string masterConnStr,
        string dataSource,
        string? activeDb,
        string? activeDataSource,
        CancellationToken ct)
    {
        var lista = new List<EmpresaInfo>();

        // One connection serves the sys.databases listing and every per-database probe. The probes
        // switch its database with USE, so they must run one after another and only after the
        // reader below is disposed.
        using var conn = new SqlConnection(masterConnStr);
        await conn.OpenAsync(ct);

        var candidates = new List<string>();
        // database_id > 4 already excludes master, tempdb, model and msdb. Databases whose state
        // is not ONLINE are not listed at all.
        using (var cmd = new SqlCommand("SELECT name FROM sys.databases WHERE database_id > 4 AND state_desc = 'ONLINE' ORDER BY name", conn))
        using (var reader = await cmd.ExecuteReaderAsync(ct))
        {
            while (await reader.ReadAsync(ct))
            {
                var db = reader.GetString(0);
                // Excluded are the SYSTEM_DBS names, compared without case, and any name starting
                // with document_, other_ or ct. For example, both ctEmpresa1 and CTX are dropped.
                if (!SYSTEM_DBS.Contains(db)
                    && !db.StartsWith("document_", StringComparison.OrdinalIgnoreCase)
                    && !db.StartsWith("other_",    StringComparison.OrdinalIgnoreCase)
                    && !db.StartsWith("ct",        StringComparison.OrdinalIgnoreCase))
                    candidates.Add(db);
            }
        }

        _logger.LogDebug("[EmpresaDiscovery] {ds}: {n} candidatas tras filtro sistémico", dataSource, candidates.Count);

        foreach (var dbName in candidates)
        {
            // On cancellation the companies found so far are returned, and ListarEmpresasAsync
            // discards that partial list and throws instead of caching it.
            if (ct.IsCancellationRequested) break;
            try
            {
                // Only databases holding all three marker objects go on to name extraction. An
                // error in the schema probe lands in the catch below and skips just this database.
                var esBritevex = await EsBdBritevexAsync(conn, dbName, ct);
                if (!esBritevex) continue;

                // Query errors inside this call are caught there and come back as an empty pair,
                // so this line does not drop the database.
                var (rfc, nombre) = await ExtraerRfcYNombreAsync(conn, dbName, ct);
                // Both the database name and the server must match, ignoring case, because the
                // same catalog name can exist on several scanned servers.
                bool esActiva = string.Equals(dbName, activeDb, StringComparison.OrdinalIgnoreCase) &&
                                string.Equals(dataSource, activeDataSource, StringComparison.OrdinalIgnoreCase);

                // An empty name falls back to the database name and an empty RFC stays empty. A
                // database with no readable owner row is therefore still listed, with
                // NombreEmpresa equal to NombreBd.
                lista.Add(new EmpresaInfo(
                    NombreBd:         dbName,
                    NombreEmpresa:    !string.IsNullOrEmpty(nombre) ? nombre : dbName,
                    Rfc:              rfc ?? "",
                    EsEmpresaActiva:  esActiva,
                    DataSource:       dataSource));
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[EmpresaDiscovery] Error inspeccionando '{db}' en {ds} — se omite", dbName, dataSource);
            }
        }

        return lista;
    }

    // ── Helpers ─────────────────────────────────────────────────────────────

    /// <summary>Construye una connection string limpia a partir de un servidor y usuario base.</summary>
    private static string BuildConnectionString(string server, string database, string? fallbackUser, string? fallbackPassword)
    {
        // ConnectTimeout is in seconds, so an unreachable extra server fails after about 8 seconds
        // and is then logged and skipped by the caller.
        var builder = new SqlConnectionStringBuilder
        {
            DataSource           = server,
            InitialCatalog       = database,
            ConnectTimeout       = 8,
            TrustServerCertificate = true,
        };
        // A null or empty user selects Windows integrated security. Otherwise SQL authentication
        // is used, and a null password is sent as empty.
        if (string.IsNullOrEmpty(fallbackUser))
            builder.IntegratedSecurity = true;
        else
        {
            builder.UserID   = fallbackUser;
            builder.Password = fallbackPassword ?? "";
        }
        return builder.ConnectionString;
    }

    /// <summary>
    /// Determina si una BD tiene el esquema BriteVex agregando puntuación:
    /// - Tiene tabla 'docDocument'   (+1)
    /// - Tiene tabla 'orgBusinessEntity' (+1)
    /// - Tiene vista 'vwCFDFinancialOperation' (+1)
    /// Se requieren los 3 para confirmarla.
    /// </summary>
    private async Task<bool> EsBdBritevexAsync(SqlConnection conn, string dbName, CancellationToken ct)
    {
        // The name is bracketed with each ] doubled, so a database named a]b becomes [a]]b]. The
        // USE changes the database of the shared connection and stays in effect for later commands
        // on it.
        var sql = $@"USE [{dbName.Replace("]", "]]")}];
                SELECT
                  CAST(CASE WHEN EXISTS(SELECT 1 FROM sys.tables WHERE name='docDocument') THEN 1 ELSE 0 END AS INT)
                + CAST(CASE WHEN EXISTS(SELECT 1 FROM sys.tables WHERE name='orgBusinessEntity') THEN 1 ELSE 0 END AS INT)
                + CAST(CASE WHEN EXISTS(SELECT 1 FROM sys.views  WHERE name='vwCFDFinancialOperation') THEN 1 ELSE 0 END AS INT)
                AS Score";
        using var cmd = new SqlCommand(sql, conn);
        // CommandTimeout is in seconds. A timeout throws, and the caller then skips this database.
        cmd.CommandTimeout = 5;
        var score = await cmd.ExecuteScalarAsync(ct);
        // The score runs from 0 to 3 and only 3 passes. For example, a database with docDocument
        // and orgBusinessEntity but no vwCFDFinancialOperation view scores 2 and is rejected. A
        // null or DBNull result counts as 0.
        return (score == null || score == DBNull.Value ? 0 : Convert.ToInt32(score)) == 3;
    }

    private async Task<(string? rfc, string? nombre)> ExtraerRfcYNombreAsync(SqlConnection conn, string dbName, CancellationToken ct)
    {
        // Reads the first owned business entity (IsOwned = 1) and its official number. The LEFT
        // JOIN keeps the entity even without a main-info row, and ISNULL turns missing values into
        // empty strings. TOP 1 has no ORDER BY, so with several owned entities the row SQL Server
        // returns first is used.
        var sql = $@"USE [{dbName.Replace("]", "]]")}];
                SELECT TOP 1
                    ISNULL(mi.OfficialNumber, '') AS Rfc,
                    ISNULL(be.OfficialName, '') AS NombreEmpresa
                FROM orgBusinessEntity be WITH(NOLOCK)
                LEFT JOIN orgBusinessEntityMainInfo mi WITH(NOLOCK) ON be.BusinessEntityID = mi.BusinessEntityID
                WHERE be.IsOwned = 1";

        try
        {
            using var cmd = new SqlCommand(sql, conn);
            cmd.CommandTimeout = 5;
            using var reader = await cmd.ExecuteReaderAsync(ct);
            // When there is no owned entity there is no row, and execution falls through to the
            // empty pair below.
            if (await reader.ReadAsync(ct))
            {
                string rfc    = reader.IsDBNull(0) ? "" : reader.GetString(0);
                string nombre = reader.IsDBNull(1) ? "" : reader.GetString(1);
                return (rfc, nombre);
            }
        }
        catch (Exception ex)
        {
            // Failures are logged only at Debug level and yield the empty pair, so a database that
            // passed the schema check is still listed under its database name.
            _logger.LogDebug(ex, "[EmpresaDiscovery] No se pudo extraer RFC/Nombre de '{db}'", dbName);
        }
        return ("", "");
    }

    private static string? ExtraerInitialCatalog(string connStr)
    {
        // Returns null instead of throwing when the string cannot be parsed. A string without
        // Initial Catalog yields an empty string, not null.
        try { var b = new SqlConnectionStringBuilder(connStr); return b.InitialCatalog; }
        catch { return null; }
    }

    private static string? ExtraerDataSource(string connStr)
    {
        try { var b = new SqlConnectionStringBuilder(connStr); return b.DataSource; }
        catch { return null; }
    }

    private static string ReemplazarInitialCatalog(string connStr, string nuevoCatalog)
    {
        // Unlike the two readers above, a parse failure here throws to the caller.
        var b = new SqlConnectionStringBuilder(connStr) { InitialCatalog = nuevoCatalog };
        return b.ConnectionString;
    }
}
