/*
 * Answers two schema questions for callers holding a SqlConnection: which column names a table
 * has, and whether a table or view of a given name exists. Both lookups derive a database name
 * from the connection string and combine it with the table name into one key. They check a
 * case-insensitive concurrent dictionary before querying the SQL Server catalogue through Dapper.
 * Every outcome, including failures logged as warnings, is stored and served until one of the two
 * invalidation methods removes it.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Cache en memoria de los esquemas de tablas
/// (nombres de columnas y existencia de tablas opcionales) que
/// <c>DashboardController</c> y <c>CustomersController</c>
/// consultan en cada request.
///
/// <para>
/// Como los esquemas solo cambian cuando se corre DBUP al
/// actualizar ENLACE, cachearlos durante toda la vida del proceso
/// evita repetir las mismas consultas de catalogo en cada request
/// (los cambios de esquema requieren reinicio igual para que
/// el cache se invalide).
/// </para>
///
/// <para>
/// Arquitectura:
/// <list type="bullet">
///   <item><description>Thread-safe: ConcurrentDictionary por dentro</description></item>
///   <item><description>
///     Invalidacion: <see cref="InvalidateAll"/> limpia todo y
///     <see cref="InvalidateForDb"/> limpia solo una DB.
///   </description></item>
/// </list>
/// </para>
///
/// <para>
/// Clave del cache: la combinacion <c>{dbName}.{tableName}</c>, no
/// el connection string entero (que incluye password y seria mas
/// fragil para el lookup). El dbName se deriva del connection string.
///
/// <para><b>Concurrencia.</b> ConcurrentDictionary asegura consistencia
/// incluso con requests paralelos: si 2 requests entran al mismo tiempo
/// y ninguno tiene el cache, ambos harian la query en paralelo y
/// tendran el mismo resultado. El segundo en guardar sobreescribe con el
/// mismo valor.</para>
/// </para>
/// </summary>
public class SchemaCacheService
{
    private readonly ILogger<SchemaCacheService> _logger;

    // Key: {dbName}.{tableName}
    private readonly ConcurrentDictionary<string, HashSet<string>> _columnsCache = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Holds false results as well as true ones, so a missing table is not queried again on later
    /// calls.
    /// </summary>
    private readonly ConcurrentDictionary<string, bool> _existsCache = new(StringComparer.OrdinalIgnoreCase);

    public SchemaCacheService(ILogger<SchemaCacheService> logger)
    {
        _logger = logger;
    }

    /// <summary>
    /// Returns the connection's Initial Catalog. It returns the fixed fallback key when the string
    /// is blank, names no catalog or cannot be parsed, so all such connections share one set of
    /// cache entries.
    /// </summary>
    private static string GetDbNameFromConnection(string connectionString)
    {
        if (string.IsNullOrWhiteSpace(connectionString))
        {
            return "_dashboard_default";
        }

        try
        {
            var builder = new SqlConnectionStringBuilder(connectionString);
            return string.IsNullOrWhiteSpace(builder.InitialCatalog)
                ? "_dashboard_default"
                : builder.InitialCatalog;
        }
        catch
        {
            // Connection string malformado: key unico es mejor que crashear
            return "_dashboard_default";
        }
    }

    private static string BuildCacheKey(string dbName, string tableName)
    {
        // Cache key incluye dbName + tableName porque el mismo tableName puede
        // existir en distintas DBs de clientes con esquemas distintos.
        // Sin esto, el cache de una DB pisaria a otra.
        return $"{dbName}.{tableName}";
    }

    /// <summary>
    /// Lista de nombres de columna de la tabla, cacheada en memoria.
    ///
    /// <para>
    /// El lookup es por dbName extraido del connection string
    /// + tableName, asi que dos requests a la misma DB + misma tabla
    /// comparten el cache.
    /// </para>
    /// </summary>
    public async Task<HashSet<string>> GetColumnsAsync(SqlConnection db, string tableName)
    {
        if (db is null)
        {
            throw new ArgumentNullException(nameof(db));
        }

        // A blank name gets a new empty set without touching the cache or the database.
        if (string.IsNullOrWhiteSpace(tableName))
        {
            return new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        var dbName = GetDbNameFromConnection(db.ConnectionString);
        var cacheKey = BuildCacheKey(dbName, tableName);

        // Lectura lock-free si ya estaba cacheado
        if (_columnsCache.TryGetValue(cacheKey, out var cached))
        {
            return cached;
        }

        // Uses an ignore-case comparer so callers can test column names in any casing. It stays
        // empty if the query throws.
        var columns = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        try
        {
            // The join to sys.tables returns only table columns, so a view name yields no rows and
            // an empty set.
            var rows = await db.QueryAsync<string>(
                @"SELECT c.name
                  FROM sys.columns c
                  JOIN sys.tables t ON c.object_id = t.object_id
                  WHERE t.name = @TableName",
                new { TableName = tableName });

            foreach (var name in rows)
            {
                if (!string.IsNullOrWhiteSpace(name))
                {
                    columns.Add(name);
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex,
                "Error consultando sys.columns de {TableName}. Se cachea lista vacia.",
                tableName);
        }

        // Stored on every path, so an empty set from an error or an unknown table is cached too.
        _columnsCache[cacheKey] = columns;
        return columns;
    }

    /// <summary>
    /// Tabla o vista existe en la DB indicada por el connection string.
    /// Cacheado.
    /// </summary>
    public async Task<bool> TableExistsAsync(SqlConnection db, string tableName)
    {
        if (db is null)
        {
            throw new ArgumentNullException(nameof(db));
        }

        if (string.IsNullOrWhiteSpace(tableName))
        {
            return false;
        }

        var dbName = GetDbNameFromConnection(db.ConnectionString);
        var cacheKey = BuildCacheKey(dbName, tableName);

        if (_existsCache.TryGetValue(cacheKey, out var cached))
        {
            return cached;
        }

        try
        {
            // The UNION ALL returns a row holding 1 when either a table or a view has the name.
            // With no rows, QueryFirstOrDefaultAsync yields null for int?, so HasValue gives
            // false. For a view named ResumenVentas, the second branch supplies the row and the
            // result is true.
            var exists = await db.QueryFirstOrDefaultAsync<int?>(
                @"SELECT 1 FROM sys.tables WHERE name = @TableName
                  UNION ALL
                  SELECT 1 FROM sys.views WHERE name = @TableName",
                new { TableName = tableName });
            _existsCache[cacheKey] = exists.HasValue;
            return exists.HasValue;
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex,
                "Error consultando existencia de {TableName}. Se cachea como false.",
                tableName);
            // Caching false means a single failed query keeps reporting the table as missing until
            // InvalidateForDb or InvalidateAll runs.
            _existsCache[cacheKey] = false;
            return false;
        }
    }

    /// <summary>
    /// Invalidacion total de los caches (columnas y exists).
    /// </summary>
    public void InvalidateAll()
    {
        _columnsCache.Clear();
        _existsCache.Clear();
        _logger.LogInformation("Cache de esquema invalidado por completo");
    }

    /// <summary>
    /// Invalida solo entries pertenecientes a una DB especifica.
    /// Util cuando DBUP aplica cambios a UNA DB cliente pero deja las otras
    /// intactas — evita forzar a las demas a re-consultar el esquema.
    /// </summary>
    public void InvalidateForDb(string dbName)
    {
        if (string.IsNullOrWhiteSpace(dbName))
        {
            return;
        }

        // The trailing dot makes the database name match exactly: the prefix "Ventas." removes
        // "Ventas.Clientes" but not "Ventas2.Clientes". The argument must equal the Initial
        // Catalog, or the fallback key, that was in effect when the entry was written.
        var prefix = $"{dbName}.";
        // ToList takes a snapshot of the matching keys before any removal. TryRemove also
        // tolerates a key already removed by a concurrent call.
        foreach (var key in _columnsCache.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList())
        {
            _columnsCache.TryRemove(key, out _);
        }
        foreach (var key in _existsCache.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList())
        {
            _existsCache.TryRemove(key, out _);
        }

        _logger.LogInformation("Cache de esquema invalidado para DB={DbName}", dbName);
    }
}
