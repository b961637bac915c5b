/*
 * Finds the name of the company's own accounting database from the platform connection string, and
 * returns empty when none is found so the global database is used. DerivarAsync reads the company
 * RFC and checks the database configured for it. Otherwise it scans the server's online, writable
 * user databases for one whose cfacTbClientes CodigoEmpresa matches the RFC. Successful lookups
 * are cached per RFC in a dictionary shared by the whole process, and every error is logged and
 * turned into an empty result.
 */
using System.Collections.Concurrent;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Contabilidad;

/// <summary>Ruteo del multi-tenant de contabilidad: cada empresa (RFC) tiene su propia BD.
/// Si no se encuentra la BD de la empresa se devuelve cadena vacía y se usa la BD global.</summary>
public static class ContabilidadDbTenant
{
    /// <summary>
    /// Only non-empty results are stored, so an RFC with no database found is searched again on the
    /// next call.
    /// </summary>
    private static readonly ConcurrentDictionary<string, string> Cache = new();

    /// <summary>
    /// Accepts 1 to 64 letters, digits, underscores or hyphens, starting with a letter or digit.
    /// Names are checked this way before they are written into the bracketed query.
    /// </summary>
    public static bool NombreOk(string? n) => n is not null && Regex.IsMatch(n, @"^[A-Z0-9][A-Z0-9_-]{0,63}$", RegexOptions.IgnoreCase);

    /// <summary>Primero prueba la BD configurada para la empresa; si no existe, busca en sys.databases
    /// la BD cuya CodigoEmpresa coincide con el RFC. El resultado queda en caché por la vida del proceso
    /// (una BD no cambia de dueño).</summary>
    public static async Task<string> DerivarAsync(string connectionString, ILogger logger)
    {
        try
        {
            await using var db = new SqlConnection(connectionString);
            var rfc = (await db.QueryFirstOrDefaultAsync<string>(
                "SELECT TOP 1 Rfc FROM dbo.EmpresasPlataforma WHERE Id = @guid", new { guid = Guid.Empty })) ?? "";
            rfc = rfc.Trim();
            if (rfc.Length == 0) return "";

            // The cache is consulted only after the RFC query, so every call still makes one round
            // trip to the platform database.
            if (Cache.TryGetValue(rfc, out var cached)) return cached;

            var b = new SqlConnectionStringBuilder(connectionString);
            // With the database keys removed, the second connection queries sys.databases and
            // reaches the other databases through three-part names.
            b.Remove("Database"); b.Remove("Initial Catalog");

            await using var raiz = new SqlConnection(b.ConnectionString);
            string encontrada = "";
            var cfgDb = (await db.QueryFirstOrDefaultAsync<string>(
                "SELECT TOP 1 NomDB FROM dbo.EmpresasPlataforma WHERE Rfc = @rfc", new { rfc })) ?? "";
            if (NombreOk(cfgDb))
            {
                // The configured name is used only if it exists, is online and writable, and is
                // not a system database (id above 4).
                var existe = await raiz.QueryFirstOrDefaultAsync<int>(
                    "SELECT COUNT(1) FROM sys.databases WHERE database_id > 4 AND is_read_only = 0 AND state_desc = 'ONLINE' AND name = @n",
                    new { n = cfgDb });
                if (existe > 0) encontrada = cfgDb;
            }

            if (!NombreOk(encontrada))
            {
                try
                {
                    var candidatos = (await raiz.QueryAsync<string>(
                        "SELECT name FROM sys.databases WHERE database_id > 4 AND is_read_only = 0 AND state_desc = 'ONLINE'")).ToList();
                    foreach (var dbName in candidatos)
                    {
                        if (!NombreOk(dbName)) continue;
                        try
                        {
                            // Only the first row's CodigoEmpresa is compared, ignoring case and
                            // surrounding spaces, and the first match found ends the scan.
                            var rfcBd = await raiz.QueryFirstOrDefaultAsync<string>($"SELECT TOP 1 CodigoEmpresa FROM [{dbName}].dbo.cfacTbClientes");
                            if (string.IsNullOrWhiteSpace(rfcBd) == false && string.Equals(rfcBd.Trim(), rfc, StringComparison.OrdinalIgnoreCase))
                            { encontrada = dbName; break; }
                        }
                        catch
                        {
                            // BD sin la tabla (no es contabilidad / backup viejo): se descarta.
                        }
                    }
                }
                catch (Exception ex)
                {
                    logger.LogWarning(ex, "No se pudieron revisar las BD candidatas para el RFC {Rfc}.", rfc);
                }
            }

            if (!string.IsNullOrWhiteSpace(encontrada)) Cache[rfc] = encontrada;
            return encontrada;
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "No se pudo derivar la BD de la empresa; se usará la BD global.");
            return "";
        }
    }
}
