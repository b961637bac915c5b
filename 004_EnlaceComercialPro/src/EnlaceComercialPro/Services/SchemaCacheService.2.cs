/*
 * Caches SQL Server schema lookups, per database and table name, for column names and for table
 * existence. Each lookup reads the database name from the connection string and builds a key from
 * it and the table name. It queries INFORMATION_SCHEMA only when that key is not yet cached, and
 * stores the result, including a failed one. Entries stay until InvalidateAll or InvalidateForDb
 * removes them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// SchemaCacheService — caché de columnas por (DbName, tableName).
    /// GetColumnsAsync cachea los resultados de INFORMATION_SCHEMA.COLUMNS
    /// y TableExistsAsync cachea INFORMATION_SCHEMA.TABLES.
    /// </summary>
    public class SchemaCacheService
    {
        private readonly Microsoft.Extensions.Logging.ILogger<SchemaCacheService> _logger;
        /// <summary>
        /// Both dictionaries compare keys case-insensitively, so "Sales::Orders" and
        /// "sales::ORDERS" share one entry.
        /// </summary>
        private readonly ConcurrentDictionary<string, HashSet<string>> _colsCache
            = new ConcurrentDictionary<string, HashSet<string>>(StringComparer.OrdinalIgnoreCase);
        private readonly ConcurrentDictionary<string, bool> _tableExistsCache
            = new ConcurrentDictionary<string, bool>(StringComparer.OrdinalIgnoreCase);

        public SchemaCacheService(Microsoft.Extensions.Logging.ILogger<SchemaCacheService> logger)
        {
            _logger = logger;
        }

        /// <summary>
        /// Returns "&lt;unknown&gt;" for a null or empty string, an unparsable one, or one without
        /// Initial Catalog, so all such connections share one cache bucket.
        /// </summary>
        private static string ExtractDbName(string? connectionString)
        {
            if (string.IsNullOrEmpty(connectionString)) return "<unknown>";
            try
            {
                var csb = new SqlConnectionStringBuilder(connectionString);
                return string.IsNullOrEmpty(csb.InitialCatalog) ? "<unknown>" : csb.InitialCatalog;
            }
            catch { return "<unknown>"; }
        }

        /// <summary>
        /// For example, database "Sales" and table "Orders" give "Sales::Orders". InvalidateForDb
        /// relies on this "::" separator.
        /// </summary>
        private static string Key(string dbName, string tableName)
            => $"{dbName}::{tableName}";

        /// <summary>Devuelve el conjunto de nombres de columna de la tabla. Cachea por DB.</summary>
        public async Task<HashSet<string>> GetColumnsAsync(SqlConnection db, string tableName)
        {
            if (db == null) throw new ArgumentNullException(nameof(db));
            // An empty table name returns a new empty set and is never cached.
            if (string.IsNullOrEmpty(tableName)) return new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            var dbName = ExtractDbName(db.ConnectionString);
            var key = Key(dbName, tableName);
            // On a hit, the cached set instance itself is returned, so every caller shares it. Two
            // concurrent misses both query, and the last write wins.
            if (_colsCache.TryGetValue(key, out var cached)) return cached;

            var cols = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                // Rows are matched on table name alone, so same-named tables in several schemas
                // add to one set.
                var rows = await db.QueryAsync<string>(
                    "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @t",
                    new { t = tableName });
                foreach (var c in rows) if (!string.IsNullOrEmpty(c)) cols.Add(c);
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "[SCHEMA-CACHE] Error leyendo columnas de {Table}", tableName);
            }

            // An empty set from a failed query or a missing table is cached too, and stays until
            // invalidated.
            _colsCache[key] = cols;
            return cols;
        }

        /// <summary>Devuelve si la tabla existe en la BD actual. Cachea por DB.</summary>
        public async Task<bool> TableExistsAsync(SqlConnection db, string tableName)
        {
            if (db == null) throw new ArgumentNullException(nameof(db));
            if (string.IsNullOrEmpty(tableName)) return false;

            var dbName = ExtractDbName(db.ConnectionString);
            var key = Key(dbName, tableName);
            if (_tableExistsCache.TryGetValue(key, out var cached)) return cached;

            bool exists = false;
            try
            {
                var found = await db.QueryFirstOrDefaultAsync<int?>(
                    "SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @t",
                    new { t = tableName });
                // QueryFirstOrDefaultAsync yields null when no row matches, so HasValue is false
                // for a missing table.
                exists = found.HasValue;
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "[SCHEMA-CACHE] Error verificando tabla {Table}", tableName);
            }

            // A false caused by a query error is cached just like a real absence.
            _tableExistsCache[key] = exists;
            return exists;
        }

        /// <summary>Limpia toda la caché.</summary>
        public void InvalidateAll()
        {
            _colsCache.Clear();
            _tableExistsCache.Clear();
            _logger.LogInformation("[SCHEMA-CACHE] Cache invalidado por completo.");
        }

        /// <summary>Limpia las entradas de una BD específica.</summary>
        public void InvalidateForDb(string dbName)
        {
            if (string.IsNullOrEmpty(dbName)) return;
            // The name must match the Initial Catalog text used in the keys, or "<unknown>". For
            // "Sales" the prefix "Sales::" removes "Sales::Orders" but not "SalesArchive::Orders".
            var prefix = dbName + "::";
            // ToList takes a snapshot of the matching keys before any removal.
            foreach (var k in _colsCache.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList())
                _colsCache.TryRemove(k, out _);
            foreach (var k in _tableExistsCache.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList())
                _tableExistsCache.TryRemove(k, out _);
            _logger.LogInformation("[SCHEMA-CACHE] Cache invalidado para DB={Db}", dbName);
        }
    }
}
