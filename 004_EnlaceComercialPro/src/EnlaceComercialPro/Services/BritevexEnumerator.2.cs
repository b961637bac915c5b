using System.Text.RegularExpressions;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Descubre las BDs BriteVex ("empresas") instaladas dentro de una instancia
/// MSSQL del cliente. A diferencia de <see cref="SqlServerEnumerator"/> que usa
/// el registry + servicios para listar INSTANCIAS, este se posiciona DENTRO de
/// la instancia y enumera sus BDs filtrando por la signatura de tablas BriteVex.
///
/// Signatura:
///   - 5 tablas marcadoras de BriteVex (orgBusinessEntity, orgDepot, docDocument,
///     docDocumentCFD, engEmpresa); basta con 3 para aceptar la BD.
///   - Las BDs de sistema y las auxiliares (name match `document_*`, `tmp_*`, etc.)
///     se filtran por nombre.
///
/// Lectura de RFC + RazonSocial:
///   1. Primario: orgBusinessEntity.OfficialName + orgBusinessEntityMainInfo.OfficialNumber
///      (filtrado por IsOwned=1 para tomar la entidad propia, no proveedores).
///   2. Fallback: engEmpresa.RFC + engEmpresa.RazonSocial (sólo en BDs viejas o
///      que no han poblado orgBusinessEntity).
///   3. Si NINGUNA retorna datos → devuelve la BD con UnhealthyReason
///      para que el operador vea que la BD existe pero necesita poblar metadatos
///      antes de usarla.
/// </summary>
public class BritevexEnumerator
{
    private readonly ILogger<BritevexEnumerator> _logger;

    /// <summary>Tables que TODA BD BriteVex debe tener (signatura mínima).</summary>
    private static readonly string[] _markerTables =
    {
        "orgBusinessEntity",      // entidades
        "orgDepot",               // sucursales/almacenes
        "docDocument",            // documentos (facturas)
        "docDocumentCFD",         // CFDIs timbrados
        "engEmpresa",             // info de la empresa (fallback metadata)
    };

    /// <summary>Mínimo de markers para aceptar BD como BriteVex (3 de 5).</summary>
    private const int MIN_SIGNATURE_MATCH = 3;

    /// <summary>Per-DB connect timeout — rápido para no bloquear el listado total.</summary>
    private const int PER_DB_TIMEOUT_SECONDS = 6;

    /// <summary>BDs de sistema que NUNCA son BriteVex.</summary>
    private static readonly HashSet<string> _excludeDbs = new(StringComparer.OrdinalIgnoreCase)
    {
        "master", "tempdb", "model", "msdb",
        "DB_Directory",      // BriteVex directory (catálogo de empresas BriteVex)
        "ComercialSP",
        "EnlaceComercialPro",
    };

    /// <summary>Patrones de nombre para filtrar BDs auxiliares que SÍ tienen
    /// tablas BriteVex pero no son empresas (document_*, other_*, tmp_*).</summary>
    private static readonly Regex _excludePattern = new(
        @"^(document_|other_|tmp_|test_)",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);

    public sealed record BritevexEmpresa(
        string DbName,
        string? Rfc,
        string? RazonSocial,
        string DataSource,
        bool IsHealthy,
        string? UnhealthyReason);

    public BritevexEnumerator(ILogger<BritevexEnumerator> logger)
    {
        _logger = logger;
    }

    /// <summary>
    /// Lista las empresas BriteVex disponibles en la instancia. Conecta a
    /// <c>master</c> primero, enumera BDs online con name match válido, y abre
    /// una segunda conexión por BD para verificar la signatura.
    /// </summary>
    public async Task<IReadOnlyList<BritevexEmpresa>> ListAvailableEmpresasAsync(
        string instance, string user, string password)
    {
        var result = new List<BritevexEmpresa>();

        // Pooling is off, so each of the up to three connections per database is a fresh login.
        // ConnectTimeout caps each open at 6 seconds.
        var csbBase = new SqlConnectionStringBuilder
        {
            DataSource = instance,
            UserID = user,
            Password = password,
            TrustServerCertificate = true,
            Encrypt = true,
            ConnectTimeout = PER_DB_TIMEOUT_SECONDS,
            Pooling = false,
        };

        // 1. List candidate DB names from master
        List<string> dbs;
        try
        {
            // csbBase is one shared builder that gets mutated. InitialCatalog must be set right
            // before each ConnectionString read, because every later step overwrites it.
            csbBase.InitialCatalog = "master";
            using var conn = new SqlConnection(csbBase.ConnectionString);
            await conn.OpenAsync();

            using var cmd = conn.CreateCommand();
            // database_id > 4 drops the four system databases, and state = 0 keeps only ONLINE
            // ones. The NOT IN list repeats part of _excludeDbs, which is still checked
            // client-side.
            cmd.CommandText = @"
                    SELECT name FROM sys.databases
                    WHERE database_id > 4 AND state = 0
                      AND name NOT IN ('DB_Directory','ComercialSP','EnlaceComercialPro')
                    ORDER BY name";

            using var rdr = await cmd.ExecuteReaderAsync();
            dbs = new List<string>();
            while (await rdr.ReadAsync())
            {
                var name = rdr.GetString(0);
                if (_excludeDbs.Contains(name)) continue;
                // Prefix match ignores case, so "TMP_Ventas" and "Document_01" are both skipped.
                if (_excludePattern.IsMatch(name)) continue;  // skip document_* / tmp_*
                dbs.Add(name);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "[BritevexEnum] No pude listar BDs de instance={Instance}", instance);
            // A failure to reach master yields an empty list, not an exception. Callers can tell
            // "no databases" from "could not connect" only through this log.
            return result;
        }

        // 2. Per DB: signature check + metadata read
        foreach (var db in dbs)
        {
            var presentCount = 0;
            try
            {
                csbBase.InitialCatalog = db;
                using var conn = new SqlConnection(csbBase.ConnectionString);
                await conn.OpenAsync();

                using var cmd = conn.CreateCommand();
                // Built only from the constant marker names, e.g.
                // 'orgBusinessEntity','orgDepot','docDocument','docDocumentCFD','engEmpresa'.
                var inList = string.Join(",", _markerTables.Select(t => $"'{t}'"));
                cmd.CommandText = $"SELECT COUNT(*) FROM sys.tables WHERE name IN ({inList})";
                // COUNT(*) is an int in SQL Server, so the scalar unboxes directly. Only user
                // tables in this database are counted.
                presentCount = (int)await cmd.ExecuteScalarAsync();
            }
            catch (Exception ex)
            {
                // Any failure here (login denied, timeout, no permission) counts as non-BriteVex.
                // One bad database never stops the listing.
                _logger?.LogDebug(ex, "[BritevexEnum] BD {Db} signature query fail (no BriteVex)", db);
                continue;
            }

            // 3 of 5 markers are needed. A database with only docDocument and docDocumentCFD (2)
            // is dropped.
            if (presentCount < MIN_SIGNATURE_MATCH) continue;

            // 3. Read RFC + RazonSocial from orgBusinessEntity/orgBusinessEntityMainInfo
            //    (fallback a engEmpresa). Filter IsOwned=1 to pick the company's
            //    OWN entity, not a customer/supplier.
            var (rfc, razon, healthy, unhealthyReason) = await TryExtractEmpresaMetadataAsync(csbBase, db);

            result.Add(new BritevexEmpresa(
                DbName:          db,
                Rfc:             rfc,
                RazonSocial:     razon,
                DataSource:      instance,
                IsHealthy:       healthy,
                UnhealthyReason: unhealthyReason));
        }

        // Total is the number of name-filtered candidates, not every database on the instance.
        _logger?.LogInformation(
            "[BritevexEnum] Encontradas {Count}/{Total} BDs BriteVex en {Instance}: {Names}",
            result.Count, dbs.Count, instance,
            string.Join(", ", result.Select(r => r.DbName)));

        return result;
    }

    /// <summary>
    /// Lee RFC + RazonSocial de orgBusinessEntity (propio, IsOwned=1) o engEmpresa
    /// (fallback). Devuelve tuple (rfc, razon, healthy, unhealthyReason).
    /// </summary>
    private async Task<(string? Rfc, string? RazonSocial, bool IsHealthy, string? UnhealthyReason)>
        TryExtractEmpresaMetadataAsync(SqlConnectionStringBuilder csbBase, string db)
    {
        // Overwrites the caller's catalog. The loop sets it again before each database, so this
        // assignment must stay before the first connection here.
        csbBase.InitialCatalog = db;

        // Strategy A: orgBusinessEntity + orgBusinessEntityMainInfo (caso normal)
        try
        {
            using var conn = new SqlConnection(csbBase.ConnectionString);
            await conn.OpenAsync();

            using var cmd = conn.CreateCommand();
            // ISNULL turns NULL columns into '' so GetString never meets DBNull. LEFT JOIN keeps
            // the official name even when no MainInfo row exists.
            cmd.CommandText = @"
                    SELECT TOP 1
                        ISNULL(b.OfficialName, '') AS OfficialName,
                        ISNULL(m.OfficialNumber, '') AS RFC
                    FROM orgBusinessEntity b
                    LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID
                    WHERE b.IsOwned = 1 AND ISNULL(b.DeletedOn, '') = ''";

            using var rdr = await cmd.ExecuteReaderAsync();
            if (await rdr.ReadAsync())
            {
                var name = rdr.GetString(0);
                var rfc = rdr.GetString(1);
                // A row with both fields blank falls through to engEmpresa instead of returning.
                if (!string.IsNullOrWhiteSpace(name) || !string.IsNullOrWhiteSpace(rfc))
                {
                    // Blank fields become null and kept ones are trimmed, e.g. (" ", "ACME SA ")
                    // gives Rfc null and RazonSocial "ACME SA".
                    return (NullIfBlank(rfc), NullIfBlank(name), true, null);
                }
            }
        }
        catch (Exception ex)
        {
            // Errors such as a missing table fall through to the fallback. Only 3 of 5 markers are
            // required, so engEmpresa or orgBusinessEntity may be absent.
            _logger?.LogDebug(ex, "[BritevexEnum] BD {Db} orgBusinessEntity+MainInfo strategy fail", db);
        }

        // Strategy B: engEmpresa fallback
        try
        {
            using var conn = new SqlConnection(csbBase.ConnectionString);
            await conn.OpenAsync();

            using var cmd = conn.CreateCommand();
            cmd.CommandText = @"
                    SELECT TOP 1
                        ISNULL(RFC, '') AS RFC,
                        ISNULL(RazonSocial, '') AS Razon
                    FROM engEmpresa";

            using var rdr = await cmd.ExecuteReaderAsync();
            if (await rdr.ReadAsync())
            {
                var rfc = rdr.GetString(0);
                var razon = rdr.GetString(1);
                if (!string.IsNullOrWhiteSpace(razon) || !string.IsNullOrWhiteSpace(rfc))
                {
                    return (NullIfBlank(rfc), NullIfBlank(razon), true, null);
                }
            }
        }
        catch (Exception ex)
        {
            // If both strategies find no row, only blank values, or fail, the database name is
            // returned as RazonSocial with Rfc null.
            _logger?.LogDebug(ex, "[BritevexEnum] BD {Db} engEmpresa strategy fail", db);
        }

        // Both empty → BriteVex con schema OK pero falta poblar metadata.
        return (null, db, true,
            "Sin metadatos en orgBusinessEntity ni engEmpresa (BriteVex nueva sin datos)");
    }

    /// <summary>
    /// Null and whitespace-only input both map to null. Anything else is returned trimmed.
    /// </summary>
    private static string? NullIfBlank(string? v) => string.IsNullOrWhiteSpace(v) ? null : v.Trim();
}
