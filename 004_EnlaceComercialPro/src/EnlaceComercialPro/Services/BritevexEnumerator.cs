/*
 * Finds candidate company databases on a SQL Server instance and returns one BritevexEmpresa per
 * database that passes a keyword check. ListAvailableEmpresasAsync first lists database names over
 * one connection and drops names that are in the system set or match the invalid-name pattern. It
 * then opens a separate connection to each remaining database to score it. Databases scoring at
 * least 3 go to GetCompanyInfoSafe, which tries two queries in turn for the tax ID and business
 * name. A failure on one database is logged and skipped, and only a failure while listing ends the
 * scan early.
 */
using Microsoft.Data.SqlClient;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

public class BritevexEnumerator
{
    private readonly ILogger<BritevexEnumerator> _logger;
    /// <summary>
    /// Each keyword is inserted into the scoring query that ListAvailableEmpresasAsync builds for
    /// every candidate database.
    /// </summary>
    private readonly static string[] _keywordsToFind = ["cmp", "lcl", "eco", "tra", "log"];

    /// <summary>
    /// Names are compared case-insensitively, so a name that differs only in letter case is still
    /// excluded.
    /// </summary>
    private readonly static HashSet<string> _systemDatabases = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        nsj.dltz(9060),
        nsj.dltz(9061),
        nsj.dltz(8866),
        nsj.dltz(9062),
        nsj.dltz(9063),
        nsj.dltz(9064),
        nsj.dltz(9065)
    };

    /// <summary>
    /// Any name this pattern matches is dropped before a connection is ever opened to that
    /// database.
    /// </summary>
    private readonly static Regex _invalidNameRegex = new Regex(nsj.dltz(9066), RegexOptions.Compiled);

    public BritevexEnumerator(ILogger<BritevexEnumerator> logger)
    {
        _logger = logger;
    }

    private const int _timeoutSeconds = 3;

    public async Task<IReadOnlyList<BritevexEmpresa>> ListAvailableEmpresasAsync(string instance, string user, string password)
    {
        // On a listing failure this is returned while still empty, so callers get an empty list
        // rather than an exception.
        var found = new List<BritevexEmpresa>();

        // 1. Conexión base
        var csbBase = new SqlConnectionStringBuilder
        {
            DataSource = instance,
            UserID = user,
            Password = password,
            TrustServerCertificate = true,
            Encrypt = true,
            ConnectTimeout = 6,
            Pooling = false
        };

        // 2. Obtener la lista de nombres candidatos
        var allDatabaseNames = new List<string>();

        try
        {
            // The listing connection uses a catalog that is also in the system set, so that
            // catalog is never scored as a company.
            csbBase.InitialCatalog = nsj.dltz(9060);
            using var cnBase = new SqlConnection(csbBase.ConnectionString);
            await cnBase.OpenAsync();

            using var cmdList = cnBase.CreateCommand();
            cmdList.CommandText = nsj.dltz(9072);

            using var reader = await cmdList.ExecuteReaderAsync();
            while (await reader.ReadAsync())
            {
                var name = reader.GetString(0);
                if (!_systemDatabases.Contains(name) && !_invalidNameRegex.IsMatch(name))
                {
                    allDatabaseNames.Add(name);
                }
            }
        }
        catch (Exception ex)
        {
            if (_logger != null) _logger.LogWarning(ex, nsj.dltz(9073), instance);
            return found;
        }

        // 3. Verificación de cada base
        foreach (var dbName in allDatabaseNames)
        {
            try
            {
                // Abrimos una nueva conexión por cada base.
                var csbIter = new SqlConnectionStringBuilder(csbBase.ConnectionString) { InitialCatalog = dbName };

                int score = 0;

                using (var cnIter = new SqlConnection(csbIter.ConnectionString))
                {
                    await cnIter.OpenAsync();
                    using (var cmdTest = cnIter.CreateCommand())
                    {
                        // Verificación liviana
                        var queryParts = _keywordsToFind.Select(t => nsj.dltz(8495) + t + nsj.dltz(8495));
                        // Each keyword is wrapped in the same delimiter, and the pieces are joined
                        // and framed by a prefix and suffix into one query returning a single
                        // scalar.
                        cmdTest.CommandText = nsj.dltz(9074) + string.Join(nsj.dltz(5333), queryParts) + nsj.dltz(8764);

                        // The scalar is cast straight to int, so a result of any other type throws
                        // and the database is skipped by the catch below.
                        score = (int)await cmdTest.ExecuteScalarAsync();
                    }
                }

                // With five keywords, a score of 3 passes and a score of 2 fails.
                if (score >= 3) // Si pasó la prueba, obtenemos los datos
                {
                    // This passes csbBase rather than csbIter, because GetCompanyInfoSafe sets the
                    // catalog itself.
                    var (rfc, razon, isHealthy, reason) = await GetCompanyInfoSafe(csbBase, dbName);
                    found.Add(new BritevexEmpresa(DbName: dbName, Rfc: rfc, RazonSocial: razon, DataSource: instance, IsHealthy: isHealthy, UnhealthyReason: reason));
                }
            }
            catch (Exception ex)
            {
                // After logging, the loop continues with the next name.
                if (_logger != null) _logger.LogWarning(ex, nsj.dltz(9075), dbName);
            }
        }

        // Logs the found count against the candidate count, with the found names joined by a
        // separator.
        if (_logger != null) _logger.LogInformation(nsj.dltz(9076), found.Count, allDatabaseNames.Count, instance, string.Join(nsj.dltz(3701), found.Select(r => r.DbName)));
        return found;
    }

    // Helper sencillo para intentar sacar el RFC
    private async Task<(string Rfc, string Razon, bool healthy, string unhealthyReason)> GetCompanyInfoSafe(SqlConnectionStringBuilder csbBase, string db)
    {
        // Each attempt opens its own connection from this builder, so a failure in the first query
        // does not affect the second.
        var csb = new SqlConnectionStringBuilder(csbBase.ConnectionString) { InitialCatalog = db };

        try
        {
            using var cn = new SqlConnection(csb.ConnectionString);
            await cn.OpenAsync();

            using var cmd = cn.CreateCommand();
            cmd.CommandText = nsj.dltz(9077);

            using var r = await cmd.ExecuteReaderAsync();
            if (await r.ReadAsync())
            {
                string c1 = r.GetString(0);
                string c2 = r.GetString(1);

                // Column 1 becomes the Rfc and column 0 the name. One non-blank column is enough
                // to accept the row.
                if (!string.IsNullOrWhiteSpace(c1) || !string.IsNullOrWhiteSpace(c2))
                    return (Limpiar(c2), Limpiar(c1), true, null);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, nsj.dltz(9078), db);
        }

        try
        {
            using var cn = new SqlConnection(csb.ConnectionString);
            await cn.OpenAsync();

            using var cmd = cn.CreateCommand();
            cmd.CommandText = nsj.dltz(9079);

            using var r = await cmd.ExecuteReaderAsync();
            if (await r.ReadAsync())
            {
                string c1 = r.GetString(0);
                string c2 = r.GetString(1);

                // Here the column order is reversed: column 0 becomes the Rfc and column 1 the
                // name.
                if (!string.IsNullOrWhiteSpace(c2) || !string.IsNullOrWhiteSpace(c1))
                    return (Limpiar(c1), Limpiar(c2), true, null);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, nsj.dltz(9080), db);
        }

        // Reached when both attempts throw or return blank or no rows. The Rfc is then null and
        // the database name is used as the business name.
        return (null, db, true, nsj.dltz(9081));
    }

    /// <summary>
    /// Blank or whitespace-only values become null, and other values are trimmed, e.g. " ABC "
    /// becomes "ABC".
    /// </summary>
    static string Limpiar(string v) => string.IsNullOrWhiteSpace(v) ? null : v.Trim();

    public sealed record BritevexEmpresa(
      string DbName,       // Nombre físico en SQL
      string Rfc,          // RFC de la empresa (si se encontró en la tabla)
      string RazonSocial,  // Nombre comercial / Razón social
      string DataSource,   // Instancia (server\SQLEXPRESS)
      bool IsHealthy,      // Indica si la base de datos es válida
      string UnhealthyReason // Razón de que no sea válida
    );
}
