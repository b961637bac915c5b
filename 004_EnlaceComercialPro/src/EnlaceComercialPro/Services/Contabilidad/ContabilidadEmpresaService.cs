/*
 * Builds, per SQL instance, a cached list of accounting companies from BC_EmpresasLigadas, with
 * each database's RFC read from its c_Compania table. It also works out which catalog database
 * matches the database the app connection points at. DisponiblesAsync calls CatalogoAsync first
 * and passes the result to SnapshotDeBdAsync, because the linked-company lookup only accepts
 * databases already in the catalog. It then filters by the user's access and flags the linked
 * entry, and ActualAsync picks from that filtered list using the request cookie. Both caches are
 * static, so every request shares them, and entries expire after one hour.
 */
using System.Collections.Concurrent;
using System.Security.Claims;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Contabilidad;

/// <summary>
/// Resolución + CATÁLOGO de las <b>empresas contables</b>. <b>Multi-empresa</b>: el módulo de Contabilidad permite
/// CAMBIAR de empresa (selector "Empresa" en la barra). El catálogo se DESCUBRE de BC_EmpresasLigadas (Ligada=1), con el
/// RFC leído de cada BD.
///
/// Empresa ligada de la BD actual: 1) mapeo de snapshot por RFC, si apunta a una empresa del catálogo; 2) inferida por
/// COINCIDENCIA del RFC de la BD actual con el de una empresa del catálogo. La empresa <b>activa</b> es la de la cookie
/// <c>empresa_contabilidad</c> (set por el selector); si no existe → la LIGADA.
///
/// <b>Scope de empresas:</b> el catálogo que alimenta el selector se acota a las empresas a las que el <b>usuario
/// logueado</b> tiene acceso (admin = todas); la ligada siempre entra.</summary>
public sealed class ContabilidadEmpresaService(IHttpContextAccessor http, IConnectionStringAccessor cs,
                                              ILogger<ContabilidadEmpresaService> log) : IContabilidadEmpresaService
{
    /// <summary>
    /// Keyed by InstanceConn, so all databases reached with the same server and login share one
    /// catalog entry. Stale entries are overwritten on refresh, not removed.
    /// </summary>
    private static readonly ConcurrentDictionary<string, (DateTime at, List<EmpresaContable> cat)> catCache = new();
    /// <summary>
    /// Keyed by the current database name. An empty snap records that no linked company was found,
    /// so the lookup is not repeated until ttl passes.
    /// </summary>
    private static readonly ConcurrentDictionary<string, (DateTime at, string snap)> mapCache = new();   // snap "" = miss
    private static readonly TimeSpan ttl = TimeSpan.FromHours(1);

    /// <summary>
    /// Conexión a la INSTANCIA SQL (server+user desde la conexión de la app; la BD se elige adentro). Se QUITAN los
    /// atributos de cifrado del gate (Key/IV), que no son keywords de Microsoft.Data.SqlClient;
    /// <c>Encrypt</c> y <c>TrustServerCertificate</c> quedan como los trae la conexión.</summary>
    public string InstanceConn
    {
        // Rebuilt on every read. CatalogoAsync uses the result as its cache key, so app
        // connections that differ only in the removed attributes share one entry.
        get
        {
            var b = new SqlConnectionStringBuilder(cs.GetConexionIBC());
            b.Remove("Key"); b.Remove("IV");     // atributos del GATE (no keywords de sqlclient)
            return b.ConnectionString;
        }
    }

    private async Task<string?> SnapshotDeBdAsync(IReadOnlyList<EmpresaContable> cat)
    {
        var cadena = cs.GetConexionIBC();
        string bdActual;
        // If the builder rejects the connection string, the method returns null and caches
        // nothing.
        try { bdActual = new SqlConnectionStringBuilder(cadena).InitialCatalog; } catch { return null; }
        // Example: a hit 30 minutes old with snap "" returns null at once, while at 61 minutes the
        // lookup runs again.
        if (mapCache.TryGetValue(bdActual, out var c) && DateTime.UtcNow - c.at < ttl) return c.snap.Length > 0 ? c.snap : null;

        var snap = "";
        try
        {
            await using var conn = new SqlConnection(cadena); await conn.OpenAsync();
            // When the snapshot table is absent, both steps are skipped and snap stays empty.
            if (await conn.ExecuteScalarAsync<int?>("IF OBJECT_ID('dbo.BC_EmpresasLigadasSnapshot') IS NOT NULL SELECT 1 ELSE SELECT 0") == 1)
            {
                var rfc = await EnlaceComercialPro.Services.AplicativoSnapshots.RfcEmpresaAsync(conn);
                // An empty RFC skips both steps. Step 2 compares RFCs ordinally and
                // case-sensitively against catalog RFCs, which are stored trimmed and upper-cased,
                // and the first match wins.
                if (rfc.Length > 0)
                {
                    // 1) mapeo de snapshot por RFC (solo si apunta a una empresa del catálogo)
                    if (await conn.ExecuteScalarAsync<int?>("IF OBJECT_ID('dbo.MapeoBcSnapshot') IS NOT NULL SELECT 1 ELSE SELECT 0") == 1)
                    {
                        var mapped = await EnlaceComercialPro.Services.AplicativoSnapshots.SnapshotPorRfcAsync(conn, rfc);
                        // The mapped name counts only if it matches a catalog Db, ignoring case. A
                        // null result trims to null and matches nothing.
                        if (cat.Any(x => string.Equals(x.Db, mapped?.Trim(), StringComparison.OrdinalIgnoreCase))) snap = mapped!.Trim();
                    }
                    // 2) inferida por RFC
                    if (snap.Length == 0)
                        snap = cat.FirstOrDefault(x => string.Equals(x.Rfc, rfc))?.Db ?? "";
                }
            }
        }
        catch (Exception ex) { log.LogDebug(ex, "MapeoBcSnapshot/RFC {Db}", bdActual); }
        // Also written after an exception, so an error is remembered as a miss for the rest of the
        // hour.
        mapCache[bdActual] = (DateTime.UtcNow, snap);
        return snap.Length > 0 ? snap : null;
    }

    /// <summary>CATÁLOGO de empresas ligadas con contabilidad (Ligada=1), con el RFC de cada BD. Cache 1h.</summary>
    public async Task<IReadOnlyList<EmpresaContable>> CatalogoAsync()
    {
        var key = InstanceConn;
        if (catCache.TryGetValue(key, out var c) && DateTime.UtcNow - c.at < ttl) return c.cat;

        var cat = new List<EmpresaContable>();
        try
        {
            await using var conn = new SqlConnection(key); await conn.OpenAsync();
            // A missing table leaves an empty catalog, which is cached like any other result.
            if (await conn.ExecuteScalarAsync<int?>(@"IF OBJECT_ID('dbo.BC_EmpresasLigadas') IS NOT NULL SELECT 1 ELSE SELECT 0") == 1)
            {
                var lig = await conn.QueryAsync<(string Cb, string BaseDeDatos)>(
                    @"SELECT ISNULL(CbBaseDeDatos,'') Cb, BaseDeDatos FROM BC_EmpresasLigadas WHERE ISNULL(Ligada,0)=1");
                foreach (var (cb, bd) in lig)
                {
                    // Only letters, digits, underscore and hyphen pass, because the name is
                    // concatenated into the next query. Any other name is dropped from the
                    // catalog.
                    if (!EsNombreBdSeguro(bd)) continue;
                    var rfc = "";
                    // A database whose c_Compania cannot be read still enters the catalog with an
                    // empty RFC, so RFC inference never chooses it.
                    try
                    {
                        // The name is bracketed with ']' doubled, and the query reads another
                        // database over the same instance connection.
                        var r = await conn.ExecuteScalarAsync<string>(
                            "SELECT TOP 1 Rfc FROM [" + bd.Replace("]", "]]") + "].dbo.c_Compania");
                        rfc = r?.Trim().ToUpperInvariant() ?? "";
                    }
                    catch { }
                    // The display name falls back to the database name when CbBaseDeDatos is
                    // blank. Ligada starts false and is set per request in DisponiblesAsync.
                    cat.Add(new EmpresaContable(bd, string.IsNullOrWhiteSpace(cb) ? bd : cb, rfc, false));
                }
            }
        }
        catch (Exception e) { log.LogError(e, "No pude leer BC_EmpresasLigadas del motor de contabilidad"); }

        catCache[key] = (DateTime.UtcNow, cat);
        return cat;
    }

    /// <summary>Empresas a las que el usuario logueado tiene acceso (admin = todas); la ligada siempre entra y queda
    /// marcada como <c>Ligada</c>. Sin usuario autenticado → lista vacía.</summary>
    public async Task<IReadOnlyList<EmpresaContable>> DisponiblesAsync()
    {
        var u = http.HttpContext?.User;
        if (u?.Identity?.IsAuthenticated != true) return Array.Empty<EmpresaContable>();

        var cat = await CatalogoAsync();
        var ligada = await SnapshotDeBdAsync(cat);
        var centro = CentroEmpresas.Instancia;
        var admin = ContabAcceso.EsAdmin(u);
        // An entry is kept if it is the linked database, or if CentroEmpresas reports "Activa" for
        // "Conta" and the user is admin or has access. A null Instancia fails the status check,
        // leaving only the linked entry. Example: catalog A, B, C, linked B, and a user allowed
        // only C with both active gives B (Ligada true) and C.
        return cat
            .Where(e => string.Equals(e.Db, ligada, StringComparison.OrdinalIgnoreCase)
                        || (string.Equals(centro?.Estado("Conta", e.Db), "Activa")
                            && (admin || ContabAcceso.Asignada(u, e.Db))))
            .Select(e => e with { Ligada = string.Equals(e.Db, ligada, StringComparison.OrdinalIgnoreCase) })
            .ToList();
    }

    /// <summary>EMPRESA ACTIVA (de la cookie, con fallback a la ligada).</summary>
    public async Task<EmpresaContable> ActualAsync()
    {
        var cat = await DisponiblesAsync();
        // Empty when the user is unauthenticated or when no entry qualifies.
        if (cat.Count == 0) return null;
        var ck = http.HttpContext?.Request.Cookies["empresa_contabilidad"];
        // Order: cookie match ignoring case, then the linked entry, then the first entry. A cookie
        // naming a company outside the filtered list is ignored.
        return cat.FirstOrDefault(e => string.Equals(e.Db, ck, StringComparison.OrdinalIgnoreCase)) ?? cat.FirstOrDefault(e => e.Ligada) ?? cat[0];
    }

    private static bool EsNombreBdSeguro(string bd) =>
        !string.IsNullOrWhiteSpace(bd) && Regex.IsMatch(bd, @"^[A-Za-z0-9_\-]+$");
}
