/*
 * Picks the SQL Server connection string for each web request from the tenant in the request
 * context, and returns a sentinel connection string instead of throwing whenever a check fails.
 * ConnectionString runs its gates in order: tenant present, tenant registered in the registry,
 * token tenant claim matching, and tenant in the user's allowed list. Then ResolveConnectionString
 * reads that tenant's JSON file and puts its server and catalog into the decrypted base connection
 * string. Two static dictionaries are shared by all instances: a per-tenant cache checked against
 * the file's write time, and the set of tenants whose schema install already ran.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System.Collections.Concurrent;
using System.Security.Claims;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Resuelve la cadena de conexión activa para el request actual según el tenant del request
/// y el JSON de conexión configurado para ese tenant.
/// </summary>
public class CompanyContext : ICompanyContext
{
    private readonly IConfiguration _configuration;
    private readonly IHttpContextAccessor _httpContextAccessor;
    /// <summary>
    /// Registry of known tenants: Contains gates every lookup, and GetDefault picks the only tenant
    /// allowed to use the shared fallback file.
    /// </summary>
    private readonly BridgePoolRegistry _registry;
    private readonly Microsoft.Extensions.Logging.ILogger<CompanyContext> _logger;

    /// <summary>
    /// Public so other code can recognize a rejected tenant by the Data Source of the string it
    /// received.
    /// </summary>
    public static readonly string INVALID_TENANT_SENTINEL_DATASOURCE = "__INVALID_TENANT__";

    /// <summary>
    /// Returned on every rejection; it carries no catalog or credentials and has a one-second
    /// connect timeout, so a query fails quickly instead of reaching the base database.
    /// </summary>
    private static string InvalidTenantConnectionString =>
        "Data Source=" + INVALID_TENANT_SENTINEL_DATASOURCE + ";Connect Timeout=1";

    /// <summary>
    /// Returns DateTime.MinValue when the timestamp can't be read; the cache check treats that
    /// value as a miss, so an unreadable file is always resolved again.
    /// </summary>
    private static DateTime GetLastWriteTimeSafe(string path)
    {
        try
        {
            return File.GetLastWriteTimeUtc(path);
        }
        catch { return DateTime.MinValue; }
    }

    // Track which tenants have already been init'ed to avoid repeated calls
    private static readonly ConcurrentDictionary<string, bool> _initChecked = new(StringComparer.OrdinalIgnoreCase);

    // Cache de conexiones: tenant → (rutaConfiguracion, lastWriteTime, cs)
    private static readonly ConcurrentDictionary<string, CachedBridgeConnection> _bridgeCache = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// One cache entry: the per-tenant file the string was built from, that file's UTC write time
    /// when it was cached, and the resulting connection string.
    /// </summary>
    private sealed class CachedBridgeConnection
    {
        public string RouteSourcePath { get; set; } = "";
        public DateTime LastWriteTime { get; set; }
        public string ConnectionString { get; set; } = "";
    }

    public CompanyContext(IConfiguration configuration, IHttpContextAccessor httpContextAccessor, BridgePoolRegistry registry, Microsoft.Extensions.Logging.ILogger<CompanyContext> logger)
    {
        _configuration = configuration;
        _httpContextAccessor = httpContextAccessor;
        _registry = registry;
        _logger = logger;
    }

    public string ConnectionString
    {
        get
        {
            var context = _httpContextAccessor.HttpContext;
            // Outside a request there is no tenant, so the decrypted base connection string is
            // used, or an empty string when it is not configured.
            if (context == null)
                return _configuration.GetSecureValue("ConnectionString") ?? string.Empty;

            var empresaId = context.GetEmpresaId();

            // Fail-closed in production — if empresaId is missing (blocked by TenantResolutionMiddleware
            // for DB-backed requests, but guard here as defense-in-depth), return a sentinel connection
            // string that will fail closed at query time rather than silently using the default DB.
            // In dev (when TenantDev:Enabled=true) we still allow the fallback to preserve local DX.
            if (string.IsNullOrWhiteSpace(empresaId))
            {
                // Only in tenant dev mode does a missing tenant fall back to the base database; in
                // every other case the sentinel is returned.
                if (context.IsTenantDevMode())
                    return _configuration.GetSecureValue("ConnectionString") ?? string.Empty;
                _logger?.LogError("CompanyContext.ConnectionString: empresaId ausente en contexto de request (prod). Fail-closed.");
                return InvalidTenantConnectionString;
            }

            // The registry check comes before any file access, so an unregistered id never reaches
            // ResolveConnectionString.
            if (!_registry.Contains(empresaId))
            {
                _logger?.LogWarning("EmpresaId '{EmpresaId}' no registrado en el hub. Acceso rechazado (fail-closed).", empresaId);
                return InvalidTenantConnectionString;
            }

            // Cross-check — the tenant claim of the JWT must match the tenant (subdomain) of the request.
            var user = context.User;
            // Only a claim that is present and differs counts; a missing claim or an anonymous
            // user passes this gate.
            if (IsClaimMismatchForTenant(user, empresaId))
            {
                _logger?.LogWarning(
                    "Claim univers del JWT ('{Claim}') no coincide con el tenant del request ('{Tenant}'). Rechazo fail-closed.",
                    user?.Identity?.Name, empresaId);
                return InvalidTenantConnectionString;
            }

            // If non-admin user has a list of allowed empresa IDs, verify the current tenant
            // is in that list. Admin roles bypass this check.
            if (user?.Identity?.IsAuthenticated == true
                && !user.IsInRole(RoleConstants.Admin)
                && !user.IsInRole(RoleConstants.ADMIN_JEFE)
                && !user.IsInRole(RoleConstants.ManagementRole))
            {
                // Reads the semicolon-separated list of allowed tenants; a missing claim gives an
                // empty list, so an authenticated non-admin without it is always rejected.
                // Example: claim "a01; b02" with tenant "B02" splits into "a01" and " b02", which
                // trims to "b02" and matches ignoring case.
                var allowedClaim = user.FindFirst(EnlaceSuite.Shared.AuthClaimTypes.AllowedEmpresaIds)?.Value ?? "";
                var ids = allowedClaim.Split([EnlaceConstants.SemicolonChar], StringSplitOptions.RemoveEmptyEntries);
                bool allowed = false;
                foreach (var id in ids)
                {
                    if (string.Equals(id.Trim(), empresaId, StringComparison.OrdinalIgnoreCase))
                    {
                        allowed = true; break;
                    }
                }

                if (!allowed)
                {
                    _logger?.LogWarning("Usuario '{User}' sin acceso al univers '{Id}' (lista AllowedEmpresaIds). Rechazo.",
                        user.Identity?.Name, empresaId);
                    return InvalidTenantConnectionString;
                }
            }

            // Only IO, JSON and access errors from reading the tenant file are turned into the
            // sentinel; any other exception reaches the caller.
            try
            {
                var cs = ResolveConnectionString(empresaId);
                if (string.IsNullOrWhiteSpace(cs))
                {
                    _logger?.LogWarning("[CompanyContext] Conexion Enlace no disponible para EmpresaId: {EmpresaId} en el request actual.", empresaId);
                    return InvalidTenantConnectionString;
                }

                // TryAdd is atomic, so only the first request for a tenant in this process runs
                // the schema install; concurrent requests for that tenant return the connection
                // string without waiting for the install.
                if (_initChecked.TryAdd(empresaId, true))
                {
                    try
                    {
                        _logger?.LogDebug("[CompanyContext] Ensuring Enlace schema for {EmpresaId}", empresaId);
                        var initResult = EcpSchemaInstaller.TryInstall(cs);
                        if (initResult.Ok)
                            _logger?.LogDebug("[CompanyContext] EcpSchema OK for {EmpresaId}: {Scripts} scripts applied.", empresaId, initResult.ScriptsApplied);
                        else
                        {
                            _logger?.LogWarning("[CompanyContext] EcpSchema failed for {EmpresaId}: {Error}", empresaId, initResult.ErrorMessage);
                            _initChecked.TryRemove(empresaId, out _); // retry next request
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError(ex, "[CompanyContext] Failed to ensure Enlace schema for {EmpresaId}", empresaId);
                        // An exception is handled like a failed result: the mark is removed so the
                        // install is tried again on the tenant's next request.
                        _initChecked.TryRemove(empresaId, out _);
                    }
                }

                return cs;
            }
            catch (Exception ex) when (ex is IOException || ex is System.Text.Json.JsonException || ex is UnauthorizedAccessException)
            {
                _logger?.LogError(ex, "Error al leer el mapping de la empresa {EmpresaId}", empresaId);
                return InvalidTenantConnectionString;
            }
        }
    }

    /// <summary>
    /// Tenant of the current request, or null when there is no HttpContext.
    /// </summary>
    public string? EmpresaActual => _httpContextAccessor.HttpContext?.GetEmpresaId();

    /// <summary>
    /// Cross-check the tenant claim in the JWT; it must match the tenant (subdomain) that the request belongs to.
    /// Users without a tenant claim are not considered a mismatch.
    /// </summary>
    private static bool IsClaimMismatchForTenant(
        System.Security.Claims.ClaimsPrincipal? user, string tenantId)
    {
        // Anonymous users and an empty tenant never count as a mismatch, leaving those cases to
        // the other gates.
        if (user == null || user.Identity?.IsAuthenticated != true) return false;
        if (string.IsNullOrWhiteSpace(tenantId)) return false;

        string? claimTenant = user.FindFirst(AuthClaimTypes.TenantId)?.Value;
        // The tenant claim is looked up under two claim type constants, the second only when the
        // first gives nothing or whitespace.
        if (string.IsNullOrWhiteSpace(claimTenant)) claimTenant = user.FindFirst(EnlaceSuite.Shared.AuthClaimTypes.TenantId)?.Value;
        if (string.IsNullOrWhiteSpace(claimTenant))
            return false;

        // Both sides are trimmed and compared ignoring case, so " Acme " in the token matches
        // tenant "acme".
        return !string.Equals(claimTenant.Trim(), tenantId.Trim(), StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// An empty id or the current request's own tenant goes through ConnectionString, with its dev
    /// fallback and schema install; any other tenant gets the same registry, claim and allowed-list
    /// gates but no schema install.
    /// </summary>
    public string? GetConnectionStringFor(string empresaId)
    {
        if (string.IsNullOrWhiteSpace(empresaId))
            return ConnectionString;

        var current = EmpresaActual;
        if (!string.IsNullOrWhiteSpace(current) && string.Equals(current, empresaId, StringComparison.OrdinalIgnoreCase))
            return ConnectionString;

        if (!_registry.Contains(empresaId))
        {
            _logger?.LogWarning("GetConnectionStringFor: EmpresaId '{EmpresaId}' no registrado en el hub. Fail-closed.", empresaId);
            return InvalidTenantConnectionString;
        }

        // Without an HttpContext the user is null, so the claim and allowed-list gates both pass
        // and only the registry check applies.
        var user = _httpContextAccessor.HttpContext?.User;

        // Cross-check the claim before.
        if (IsClaimMismatchForTenant(user, empresaId))
        {
            _logger?.LogWarning(
                "GetConnectionStringFor: Claim univers ('{Claim}') no coincide con '{EmpresaId}'. Rechazo fail-closed.",
                user?.Identity?.Name, empresaId);
            return InvalidTenantConnectionString;
        }

        // For non-admin users with an explicit allowed-tenant list, verify access to the target tenant.
        if (user?.Identity?.IsAuthenticated == true
            && !user.IsInRole(RoleConstants.Admin)
            && !user.IsInRole(RoleConstants.ADMIN_JEFE)
            && !user.IsInRole(RoleConstants.ManagementRole))
        {
            // Same allowed-list rule as in ConnectionString: Admin, ADMIN_JEFE and ManagementRole
            // skip it, and a missing claim rejects everyone else.
            var allowedClaim = user.FindFirst(EnlaceSuite.Shared.AuthClaimTypes.AllowedEmpresaIds)?.Value ?? "";
            var ids = allowedClaim.Split([EnlaceConstants.SemicolonChar], StringSplitOptions.RemoveEmptyEntries);
            bool allowed = false;
            foreach (var id in ids)
            {
                if (string.Equals(id.Trim(), empresaId, StringComparison.OrdinalIgnoreCase))
                {
                    allowed = true; break;
                }
            }

            if (!allowed)
            {
                _logger?.LogWarning("GetConnectionStringFor: Usuario '{User}' sin acceso a '{Id}' (lista AllowedEmpresaIds).",
                    user.Identity?.Name, empresaId);
                return InvalidTenantConnectionString;
            }
        }

        try
        {
            var cs = ResolveConnectionString(empresaId);
            if (string.IsNullOrWhiteSpace(cs))
            {
                _logger?.LogWarning("[CompanyContext] Conexion Enlace no disponible para EmpresaId: {EmpresaId} en el request actual.", empresaId);
                return InvalidTenantConnectionString;
            }
            return cs;
        }
        catch (Exception ex) when (ex is IOException || ex is System.Text.Json.JsonException || ex is UnauthorizedAccessException)
        {
            _logger?.LogError(ex, "Error al resolver conexión para EmpresaId {EmpresaId}", empresaId);
            return InvalidTenantConnectionString;
        }
    }

    /// <summary>
    /// Busca el JSON de conexión Enlace para <paramref name="empresaId"/> y arma la cadena de conexión
    /// a partir de la cadena base configurada.
    /// </summary>
    private string ResolveConnectionString(string empresaId)
    {
        // Root folder of the per-tenant files; for tenant T the file is this folder, then T, then
        // RutaConfigFile.
        var bridgePath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            EnlaceConstants.RutaConfigDirectory,
            EnlaceConstants.BridgeConfigFile);

        var safeEmpresaId = empresaId ?? "";
        // Only letters, digits, hyphen and underscore are accepted, so the id can't add path
        // separators or ".." segments to the file path; "acme-01" passes, while "../x" returns an
        // empty string and so leads to the sentinel.
        foreach (var c in safeEmpresaId)
        {
            if (!char.IsLetterOrDigit(c) && c != EnlaceConstants.HyphenChar && c != EnlaceConstants.UnderscoreChar)
                return string.Empty;
        }

        // A cache hit needs the file's current write time to equal the cached one, so rewriting
        // the tenant file makes the next request rebuild the string.
        if (_bridgeCache.TryGetValue(empresaId ?? "", out var cached))
        {
            var lastWrite = GetLastWriteTimeSafe(cached.RouteSourcePath);
            if (lastWrite != DateTime.MinValue && lastWrite == cached.LastWriteTime)
                return cached.ConnectionString;
        }

        var createdBridgePath = Path.Combine(bridgePath, safeEmpresaId, EnlaceConstants.RutaConfigFile);

        // Without a per-tenant file, fall back to the hub's configuration only
        // when the tenant is the hub's default tenant.
        if (!File.Exists(createdBridgePath))
        {
            // With no per-tenant file, only the registry's default tenant may use the shared file
            // directly under the root folder; a failing GetDefault is swallowed and treated as no
            // default, and every other tenant gets an empty string.
            BridgePoolRegistry.BridgeEndpoint? def = null;
            try { def = _registry?.GetDefault(); } catch { /* hub no disponible */ }
            if (def != null && string.Equals(empresaId, def.EmpresaId, StringComparison.OrdinalIgnoreCase))
            {
                var fallbackPath = Path.Combine(bridgePath, EnlaceConstants.RutaConfigFile);
                if (File.Exists(fallbackPath))
                {
                    _logger?.LogInformation("[CompanyContext] Tenant '{EmpresaId}': ruta por tenant ausente, uso fallback del hub ({Path}) como tenant por defecto '{DefaultEmpresaId}'.", empresaId, fallbackPath, empresaId);
                    createdBridgePath = fallbackPath;
                }
                else return string.Empty;
            }
            else return string.Empty;
        }

        // A malformed file throws JsonException, which the callers turn into the sentinel; a file
        // holding the JSON literal null gives an empty string.
        var jsonText = File.ReadAllText(createdBridgePath);
        var doc = JsonNode.Parse(jsonText);
        var json = doc?.AsObject();
        if (json == null) return string.Empty;

        // WorkDb gives the catalog and WorkSql the server; both must be non-blank or no connection
        // string is built.
        var catalog = json["WorkDb"]?.GetValue<string>() ?? "";
        var server = json["WorkSql"]?.GetValue<string>() ?? "";

        if (string.IsNullOrWhiteSpace(catalog) || string.IsNullOrWhiteSpace(server))
            return string.Empty;

        // The tenant file supplies only server and catalog; credentials and every other option
        // come from the decrypted base value, which must be set and must parse as a SqlClient
        // connection string.
        var baseConnectionString = _configuration.GetSecureValue("ConnectionString");
        if (string.IsNullOrWhiteSpace(baseConnectionString))
        {
            _logger?.LogWarning("[CompanyContext] ConnectionString base no configurada; no se puede armar la conexion para tenant {EmpresaId}", empresaId);
            return string.Empty;
        }

        SqlConnectionStringBuilder connBuilder;
        try
        {
            connBuilder = new SqlConnectionStringBuilder(baseConnectionString);
        }
        catch (ArgumentException ex)
        {
            _logger?.LogWarning(ex, "[CompanyContext] Cadena de conexion inválida encontrada para tenant {EmpresaId}", empresaId);
            return string.Empty;
        }

        // Overwrites catalog, server and timeout of the base. For example, WorkSql "sql2" and
        // WorkDb "Ventas" with base "Data Source=x;Initial Catalog=y;User ID=u" give Data Source
        // sql2, Initial Catalog Ventas and user u.
        connBuilder.InitialCatalog = catalog;
        connBuilder.DataSource = server;
        connBuilder.ConnectTimeout = EnlaceConstants.ConnectionTimeout32;
        var cs = connBuilder.ConnectionString;

        var expectedPath = Path.Combine(bridgePath, safeEmpresaId, EnlaceConstants.RutaConfigFile);
        // Only strings built from the tenant's own file are cached; the default tenant's shared
        // fallback is never cached, so it is read from disk on every resolve.
        if (string.Equals(createdBridgePath, expectedPath, StringComparison.OrdinalIgnoreCase))
        {
            _bridgeCache[empresaId ?? ""] = new CachedBridgeConnection { RouteSourcePath = createdBridgePath, LastWriteTime = GetLastWriteTimeSafe(createdBridgePath), ConnectionString = cs };
        }

        return cs;
    }
}

/// <summary>
/// Extension methods para IConfiguration que descifran conexiones automáticamente.
/// </summary>
public static class ConfigurationExtensions
{
    /// <summary>
    /// Obtiene la cadena de conexión descifrada.
    /// </summary>
    public static string? GetSecureConnectionString(this IConfiguration configuration, string name)
    {
        // Reads the ConnectionStrings section entry by name and passes it, or an empty string when
        // it is absent, to EncryptionHelper.ReadConnectionString.
        var encrypted = configuration.GetConnectionString(name);
        return SecureConfigService.Decrypt(encrypted ?? string.Empty);
    }

    /// <summary>
    /// Obtiene el valor descifrado de la clave indicada.
    /// </summary>
    public static string? GetSecureValue(this IConfiguration configuration, string key)
    {
        // Same as above for a top-level key such as ConnectionString, the base value that
        // CompanyContext builds tenant strings from.
        var value = configuration[key];
        return SecureConfigService.Decrypt(value ?? string.Empty);
    }
}
