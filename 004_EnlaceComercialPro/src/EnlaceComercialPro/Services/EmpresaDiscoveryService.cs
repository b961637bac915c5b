/*
 * Builds a list of company databases by opening one connection to master on each configured SQL
 * Server, listing its online databases, dropping system and helper names, and keeping those that
 * hold the three required tables. The DefaultConnection server is scanned first. Each
 * InstanceNames entry is then scanned with the same user and password, skipping an entry that
 * names the default server. Each kept database has its tax ID and name read, and is marked active
 * only when both database and server match DefaultConnection. ListarEmpresasAsync caches the
 * combined list for five minutes, and a failing server or database is logged and skipped.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Descubre bases de datos de Computación Administrativa (CA) en el SQL Server del
/// DefaultConnection y en los SQL Server configurados con InstanceNames. Abre UNA conexión
/// a master por servidor (bajo la credencial compartida del appsettings) y enumera
/// sys.databases. Los servidores se consultan uno tras otro; cada empresa guarda la
/// DataSource del servidor donde se encontró.
///
/// CACHE: el resultado del descubrimiento se guarda en memoria por 5 min para que varios
/// puntos en paralelo (cada fila de la tabla /cfdi/empresas llama Empresas.Validar) no
/// repitan las conexiones a master y terminen timeout-eando el proceso.
/// </summary>
public class EmpresaDiscoveryService : IEmpresaDiscoveryService
{
    /// <summary>
    /// Compared with a strict less-than against total elapsed minutes, so a list cached 4.9 minutes
    /// ago is reused and one cached exactly 5.0 minutes ago triggers a new scan.
    /// </summary>
    private const int TtlMinutes = 5;

    private readonly IConfiguration _config;
    private readonly ILogger<EmpresaDiscoveryService> _logger;
    /// <summary>
    /// _cache and _cacheAt are only read or written inside _cacheLock. A null _cache forces a scan
    /// whatever the timestamp, and DateTime.MinValue marks a cache that was never filled.
    /// </summary>
    private List<EmpresaInfo>? _cache;
    private DateTime _cacheAt = DateTime.MinValue;
    private readonly object _cacheLock = new();

    public EmpresaDiscoveryService(IConfiguration config, ILogger<EmpresaDiscoveryService> logger)
    {
        _config = config;
        _logger = logger;
    }

    /// <summary>
    /// Clears both fields under the lock so the next ListarEmpresasAsync call scans even without
    /// forceRefresh. A scan that is already running still stores its own result when it finishes.
    /// </summary>
    public void InvalidateCache()
    {
        lock (_cacheLock)
        {
            _cache = null;
            _cacheAt = DateTime.MinValue;
        }
        _logger.LogInformation("EmpresaDiscoveryService cache invalidada.");
    }

    /// <summary>
    /// The lock guards only the cache fields, not the scan itself. Two callers that both miss the
    /// cache each run DescubrirAsync, and the list stored last wins. Within the TTL every caller
    /// receives the same list instance.
    /// </summary>
    public async Task<List<EmpresaInfo>> ListarEmpresasAsync(bool forceRefresh = false, CancellationToken ct = default)
    {
        if (!forceRefresh)
        {
            lock (_cacheLock)
            {
                // Example: a list stored at 10:00 UTC is returned to a call at 10:03, while a call
                // at 10:05 or later scans again.
                if (_cache != null && (DateTime.UtcNow - _cacheAt).TotalMinutes < TtlMinutes)
                    return _cache;
            }
        }

        // Whatever DescubrirAsync returns is cached for the full TTL, including an empty or
        // partial list when servers were unreachable; a list cut short by cancellation is
        // discarded and the cancellation is thrown instead.
        var lista = await DescubrirAsync(ct);
        ct.ThrowIfCancellationRequested();
        lock (_cacheLock)
        {
            _cache = lista;
            _cacheAt = DateTime.UtcNow;
        }
        // Servers are counted as distinct DataSource values among the companies found, so a
        // reachable server with no companies adds nothing to this count.
        _logger.LogInformation("Empresas descubiertas: {Total} total ({Servidores} servidor(es))",
            lista.Count, lista.Select(e => e.DataSource).Distinct().Count());
        return lista;
    }

    /// <summary>
    /// Results are concatenated with the default server's companies first, then each InstanceNames
    /// server in configured order. An exception from one server is logged and that server
    /// contributes nothing.
    /// </summary>
    private async Task<List<EmpresaInfo>> DescubrirAsync(CancellationToken ct)
    {
        var result = new List<EmpresaInfo>();

        // Connection string default: de aquí salen la base activa, su servidor y la
        // credencial compartida para los servidores de InstanceNames. Su servidor se
        // descubre primero.
        var defaultConnStr = _config["ConnectionStrings:DefaultConnection"];
        // Without DefaultConnection both values stay null, and since database names are never
        // null, string.Equals never matches and no company is marked active.
        string? activeDataSource = null, activeDb = null;
        if (!string.IsNullOrEmpty(defaultConnStr))
        {
            activeDb = ExtractDatabase(defaultConnStr);
            activeDataSource = ExtractServer(defaultConnStr);
        }

        if (!string.IsNullOrEmpty(defaultConnStr))
        {
            try
            {
                // ReplaceDatabase throws on a malformed connection string. That exception is
                // caught below, so the default server is skipped while InstanceNames are still
                // scanned.
                var masterConnStr = ReplaceDatabase(defaultConnStr, "master");
                var dataSource = ExtractServer(defaultConnStr);
                var encontradas = await DescubrirServidorAsync(masterConnStr, dataSource, activeDb, activeDataSource, ct);
                result.AddRange(encontradas);
                _logger.LogInformation("[{DataSource}] {Count} empresa(s) descubiertas", dataSource, encontradas.Count);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo descubrir empresas en el servidor del DefaultConnection");
            }
        }
        else
        {
            _logger.LogInformation("ConnectionStrings:DefaultConnection vacío, solo se descubren servidores de InstanceNames.");
        }

        // Servidores adicionales (uno por instancia CA). Si InstanceNames está vacío
        // el array no se enlaza y no hace nada — útil mientras se provisionan VPS nuevos.
        var instanceNames = _config.GetSection("InstanceNames").Get<List<string>>();
        // A missing section binds to null and an empty one to no items; either way the loop is not
        // entered.
        if (instanceNames != null && instanceNames.Count > 0)
        {
            // Extraer user+pwd del DefaultConnection para usarlos en CADA servidor de
            // InstanceNames. Esto permite mover el SQL a otra máquina con solo cambiar
            // el Server= del str en appsettings.
            string? commonUser = null, commonPwd = null;
            // commonUser stays null or empty when DefaultConnection is empty, unparseable or has
            // no user ID, and BuildMasterConnStr then switches to integrated security.
            if (!string.IsNullOrEmpty(defaultConnStr))
            {
                try
                {
                    var b = new SqlConnectionStringBuilder(defaultConnStr);
                    commonUser = b.UserID;
                    commonPwd = b.Password;
                }
                catch { /* connstr malformada, dejamos creds vacías y se intentará Integrated */ }
            }

            foreach (var instanceName in instanceNames)
            {
                // Cancelling stops the loop between servers. A cancelled OpenAsync throws and is
                // logged by the catch below; ListarEmpresasAsync then throws instead of caching
                // the companies already found.
                if (ct.IsCancellationRequested) break;
                if (string.IsNullOrWhiteSpace(instanceName)) continue;
                // Si el servidor es el mismo que el default, su par ya se descubrió arriba.
                if (!string.IsNullOrEmpty(defaultConnStr) &&
                    string.Equals(instanceName.Trim(), ExtractServer(defaultConnStr), StringComparison.OrdinalIgnoreCase))
                    continue;
                try
                {
                    var masterConnStr = BuildMasterConnStr(instanceName.Trim(), "master", commonUser, commonPwd);
                    var encontradas = await DescubrirServidorAsync(masterConnStr, instanceName.Trim(), activeDb, activeDataSource, ct);
                    result.AddRange(encontradas);
                    _logger.LogInformation("[{Instance}] {Count} empresa(s) descubiertas", instanceName, encontradas.Count);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "No se pudo descubrir empresas en {Instance}", instanceName);
                }
            }
        }

        return result;
    }

    /// <summary>
    /// The user is used whenever it is non-empty, with a null password becoming an empty one.
    /// Otherwise integrated security is set instead.
    /// </summary>
    private static string BuildMasterConnStr(string server, string database, string? fallbackUser, string? fallbackPassword)
    {
        var b = new SqlConnectionStringBuilder
        {
            DataSource = server,
            InitialCatalog = database,
            ConnectTimeout = 8,  // 15s × N servers (con falla) > 100s IIS timeout → cae aguas abajo
            TrustServerCertificate = true,
        };
        // Si tenemos user+pwd del DefaultConnection, los usamos. Esto cubre el caso
        // en que el SQL fue movido a otra máquina/IP: el str del appsettings se actualiza
        // y todas las conexiones a InstanceNames lo siguen.
        if (string.IsNullOrEmpty(fallbackUser))
        {
            b.IntegratedSecurity = true;
        }
        else
        {
            b.UserID = fallbackUser;
            b.Password = fallbackPassword ?? "";
        }
        return b.ConnectionString;
    }

    /// <summary>
    /// One open connection is reused for every database through three-part names, so each server
    /// costs a single login. A failed OpenAsync propagates to the caller's catch, while failures on
    /// a single database are logged and that database is skipped.
    /// </summary>
    private async Task<List<EmpresaInfo>> DescubrirServidorAsync(string masterConnStr, string dataSource, string? activeDb, string? activeDataSource, CancellationToken ct)
    {
        var result = new List<EmpresaInfo>();
        using var conn = new SqlConnection(masterConnStr);
        await conn.OpenAsync(ct);

        var dbNames = new List<string>();
        // state = 0 keeps only online databases, and ORDER BY name makes each server's companies
        // come out in alphabetical order.
        using (var cmd = new SqlCommand("SELECT name FROM sys.databases WHERE state = 0 ORDER BY name", conn))
        using (var reader = await cmd.ExecuteReaderAsync(ct))
        {
            while (await reader.ReadAsync(ct))
            {
                var n = reader.GetString(0);
                // The prefix checks ignore case, as does the SystemDbs set.
                if (!SystemDbs.Contains(n) && !n.StartsWith("xCode_", StringComparison.OrdinalIgnoreCase)
                    && !n.StartsWith("Ca_Aux_", StringComparison.OrdinalIgnoreCase)
                    && !n.StartsWith("SYS_Ca_", StringComparison.OrdinalIgnoreCase))
                    dbNames.Add(n);
            }
        }

        _logger.LogInformation("[{DataSource}] {Count} bases no-sistema encontradas", dataSource, dbNames.Count);

        foreach (var db in dbNames)
        {
            if (ct.IsCancellationRequested) break;
            try
            {
                var esEmpresa = await TieneTablasCaAsync(conn, db, ct);
                if (!esEmpresa)
                {
                    continue;
                }
                var (rfc, nombre) = await ReadCatCompaniaAsync(conn, db, ct);
                // Both the database and the server must match DefaultConnection, ignoring case, so
                // a same-named database on another server is not marked active.
                var isActive = string.Equals(db, activeDb, StringComparison.OrdinalIgnoreCase)
                            && string.Equals(dataSource, activeDataSource, StringComparison.OrdinalIgnoreCase);
                // An empty Nombre falls back to the database name as the display name, and a
                // missing tax ID is stored as an empty string.
                result.Add(new EmpresaInfo(db, string.IsNullOrEmpty(nombre) ? db : nombre, rfc ?? "", isActive, dataSource));
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error inspeccionando {DB} [{DataSource}]", db, dataSource);
            }
        }

        return result;
    }

    // Una base es empresa CA solo si tiene las tres tablas requeridas. El nombre de la
    // base va entre corchetes con ']' escapado.
    private async Task<bool> TieneTablasCaAsync(SqlConnection conn, string dbName, CancellationToken ct)
    {
        // Both the COUNT result and the name filter run in the named database's own sys.tables.
        // The query times out after 5 seconds, and a null or DBNull result counts as zero.
        var sql = $"SELECT COUNT(*) FROM [{dbName.Replace("]", "]]")}].sys.tables WHERE name IN ('Ca_Compania','Ca_Cliente','Ca_Usuario')";
        using var cmd = new SqlCommand(sql, conn);
        cmd.CommandTimeout = 5;
        var result = await cmd.ExecuteScalarAsync(ct);
        var count = (result == null || result == DBNull.Value) ? 0 : Convert.ToInt32(result);
        // Only a count of exactly three qualifies.
        return count == 3;
    }

    private async Task<(string?, string?)> ReadCatCompaniaAsync(SqlConnection conn, string dbName, CancellationToken ct)
    {
        // Only one row is read. An empty table or any error returns two empty strings, so the
        // database is still listed under its own name with an empty tax ID.
        var sql = $"SELECT TOP 1 RFC, Nombre FROM [{dbName.Replace("]", "]]")}].dbo.Ca_Compania";
        try
        {
            using var cmd = new SqlCommand(sql, conn);
            cmd.CommandTimeout = 5;
            using var reader = await cmd.ExecuteReaderAsync(ct);
            if (await reader.ReadAsync(ct))
            {
                var rfc = reader.IsDBNull(0) ? "" : reader.GetString(0);
                var nombre = reader.IsDBNull(1) ? "" : reader.GetString(1);
                return (rfc, nombre);
            }
        }
        catch (Exception ex)
        {
            // The error is logged here and not rethrown, so one unreadable Ca_Compania does not
            // drop the company from the result.
            _logger.LogWarning(ex, "ReadCatCompania falló para {DB}", dbName);
        }
        return ("", "");
    }

    /// <summary>
    /// Returns null when the string cannot be parsed, and in that case no company can match it as
    /// the active database.
    /// </summary>
    private static string? ExtractDatabase(string connStr)
    {
        try
        {
            var builder = new SqlConnectionStringBuilder(connStr);
            return builder.InitialCatalog;
        }
        catch { return null; }
    }

    /// <summary>
    /// data_source / DataSource de un connection string, para que los logs y el
    /// campo DataSource de cada empresa reflejen QUÉ SQL realmente se consultó.
    /// </summary>
    private static string? ExtractServer(string connStr)
    {
        try
        {
            var builder = new SqlConnectionStringBuilder(connStr);
            return builder.DataSource;
        }
        catch { return null; }
    }

    /// <summary>
    /// Unlike the Extract helpers, this lets a parse exception propagate to the caller.
    /// </summary>
    private static string ReplaceDatabase(string connStr, string newCatalog)
    {
        var builder = new SqlConnectionStringBuilder(connStr);
        builder.InitialCatalog = newCatalog;
        return builder.ConnectionString;
    }

    // Bases de sistema de CA / SQL Server. xCode_*, Ca_Aux_* y SYS_Ca_* se filtran
    // en runtime con StartsWith (ver DescubrirServidorAsync) porque hay N patches por
    // cliente que evolucionan.
    // AdventureWorks/Northwind son demos del SQL Server que vienen en el servidor.
    private static readonly HashSet<string> SystemDbs = new(StringComparer.OrdinalIgnoreCase)
    {
        "master", "model", "msdb", "tempdb",
        "AdventureWorks", "AdventureWorksDW", "AdventureWorks2019", "AdventureWorksDW2019",
        "Northwind", "InventaPrecioCos", "Comerdata", "ClienteEstadisticos",
    };
}
