using System.Collections.Concurrent;
using System.IO;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

/// <summary>
/// BridgePoolRegistry — registro de empresas disponibles en el pool de Bridge .NET 8 (Code-T)
/// y su endpoint correspondiente.
///
/// <para>
/// Antecedente: el Pool en monoexe abria UNA conexion ADO.NET
/// hardcodeada al path build del .exe — la BD abierta era la de esa carpeta
/// (path build del Portal), NO la BD de la empresa seleccionada en sesion.
/// Resultado: aunque la sesion y la cookie <c>ECP_EmpresaId</c> indicaran otra empresa,
/// el Pool seguia devolviendo la BD fija.
/// </para>
///
/// <para>
/// Fix arquitectonico: el Bridge .NET 8 (Bridge T) ES el target operativo per-empresa.
/// El Portal Code-F llama APIs <c>Bridge_*_port</c> propias. Cada Bridge_X_port corre con
/// su propio LocalDB connection string apuntando a su BD respectiva, eliminando el
/// backdoor del fallback hardcodeado en monoexe.
/// </para>
///
/// <para>
/// Registry kept in-memory; configuracion en <c>appsettings.Persistent.json:BridgePool[]</c>.
/// Default safe port: 5001. El Bridge responde en <c>EmpresaId</c>
/// solicitado; si no esta en el registry, la resolucion falla (sin fallback al default).
/// </para>
/// </summary>
public class BridgePoolRegistry
{
    public sealed class BridgeEndpoint
    {
        public string EmpresaId { get; init; } = "";
        public string DisplayName { get; init; } = "";
        public string Rfc { get; init; } = "";
        public string DbName { get; init; } = "";
        public string DataSource { get; init; } = "";
        public int Port { get; init; }
        public string BaseUrl => $"http://127.0.0.1:{Port}";
        public bool IsHealthy { get; set; } = true;
        public DateTime LastHealthCheckUtc { get; set; } = DateTime.UtcNow;
        /// <summary>
        /// Endpoint designado como default. Soporta multiples por config (warning si >1, gana primero).
        /// Backup: si ninguno marcado, se usa lookup literal "EMPRESADEMO" hardcoded (transicion suave).
        /// </summary>
        public bool IsDefault { get; init; }
    }

    // Validadores para mitigar inyeccion: BridgePool[] viene de appsettings (no de usuario),
    // pero si un operador malintencionado o un setup script corrupto inyecta strings raros
    // (control chars, traversal, port absurdo), omitimos esa entry.
    private const int MAX_ID_LEN = 64;
    private const int MIN_PORT = 1024;
    private const int MAX_PORT = 65535;

    /// <summary>
    /// Keys are case-insensitive, so a cookie value "empresademo" matches "EMPRESADEMO".
    /// Registering an id that differs only in case overwrites the existing entry.
    /// </summary>
    private readonly ConcurrentDictionary<string, BridgeEndpoint> _endpoints = new(StringComparer.OrdinalIgnoreCase);
    private readonly ILogger<BridgePoolRegistry> _logger;
    private readonly IConfiguration _config;
    private string? _explicitDefaultId;

    /// <summary>
    /// Config entries win. Auto-detect runs only when LoadFromConfig returns false: no section, no
    /// children, no valid entry, or an exception.
    /// </summary>
    public BridgePoolRegistry(ILogger<BridgePoolRegistry> logger, IConfiguration config)
    {
        _logger = logger;
        _config = config;

        // 1) Intentar cargar desde appsettings BridgePool[] (configuracion dinamica)
        if (!LoadFromConfig())
        {
            // 2) Fallback: auto-detect single-tenant (mientras BridgePool[] no este seteado)
            LoadInitialPool();
        }
    }

    /// <summary>
    /// Cargar registry desde <c>appsettings.Persistent.json:BridgePool[] array</c>:
    /// <c>[{"EmpresaId":"EMPRESADEMO","DbName":"EMPRESADEMO","Port":5001,"IsDefault":true}, ...]</c>
    /// </summary>
    private bool LoadFromConfig()
    {
        try
        {
            var section = _config.GetSection("BridgePool");
            if (!section.Exists()) return false;
            var children = section.GetChildren().ToList();
            if (children.Count == 0) return false;

            int loaded = 0;
            // Validaciones para mitigar el caso donde un Persistent.json mal-formateado o
            // un setup script corrupto inyecta datos malos en BridgePool[]. Si una entry
            // es invalida, omitimos esa entry pero seguimos con el resto (degradacion suave).
            var seenPorts = new System.Collections.Generic.HashSet<int>();
            string? firstEmpresaId = null;
            string? explicitDefaultId = null;

            foreach (var child in children)
            {
                var rawDb = child["DbName"];
                var rawEmpresaId = child["EmpresaId"];

                // DbName is checked first because it also serves as the fallback EmpresaId.
                if (!IsSafeId(rawDb))
                {
                    _logger.LogWarning("[BridgePool] entry con DbName invalido (vacio o caracteres no permitidos), skip");
                    continue;
                }

                // A blank EmpresaId takes the DbName. For example, {"DbName":"EMP2","Port":5002}
                // registers as "EMP2".
                var effId = string.IsNullOrWhiteSpace(rawEmpresaId) ? rawDb : rawEmpresaId;
                if (!IsSafeId(effId))
                {
                    _logger.LogWarning("[BridgePool] entry '{Id}' EmpresaId invalido (regex/length), skip", effId);
                    continue;
                }

                // A missing, non-numeric or out-of-range port (outside 1024–65535) skips the
                // entry.
                if (!int.TryParse(child["Port"], out var port) || port < MIN_PORT || port > MAX_PORT)
                {
                    _logger.LogWarning("[BridgePool] entry '{Id}' tiene Port invalido (esperado {Min}-{Max}), skip", effId, MIN_PORT, MAX_PORT);
                    continue;
                }

                // The first entry to claim a port keeps it and later ones are skipped. A repeated
                // EmpresaId on a different port instead overwrites the earlier entry, yet is still
                // counted in loaded.
                if (!seenPorts.Add(port))
                {
                    _logger.LogWarning("[BridgePool] entry '{Id}' Port {Port} ya usado por otra empresa, skip", effId, port);
                    continue;
                }

                // SanitizeFreeText returns "" rather than null for a blank value, so these
                // fallbacks apply only when the key is absent.
                var displayName = SanitizeFreeText(child["DisplayName"]) ?? effId;
                var rfc = SanitizeFreeText(child["Rfc"]) ?? "";
                var dataSource = SanitizeFreeText(child["DataSource"]) ?? "192.168.1.100";

                Register(new BridgeEndpoint
                {
                    EmpresaId = effId,
                    DisplayName = displayName,
                    Rfc = rfc,
                    DbName = rawDb,
                    DataSource = dataSource,
                    Port = port,
                });

                if (firstEmpresaId == null) firstEmpresaId = effId;

                // Only the first entry with IsDefault=true becomes the default. Values that don't
                // parse as a boolean count as false.
                if (bool.TryParse(child["IsDefault"], out var isDefault) && isDefault)
                {
                    if (explicitDefaultId == null) explicitDefaultId = effId;
                    else _logger.LogWarning("[BridgePool] entry '{Id}' tambien tiene IsDefault=true; ignorado, default sigue siendo '{Existing}'", effId, explicitDefaultId);
                }
                loaded++;
            }

            // If every entry was skipped, this returns false and the single-tenant auto-detect
            // runs.
            if (loaded == 0) return false;

            _explicitDefaultId = explicitDefaultId;
            _logger.LogInformation(
                "[BridgePool] Loaded {Count} empresas from appsettings.Persistent.json:BridgePool[] (default={Default}): {Ids}",
                loaded,
                _explicitDefaultId ?? "(none-explicit)",
                string.Join(", ", _endpoints.Keys));
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[BridgePool] LoadFromConfig fallo, cayendo a hardcode fallback");
            return false;
        }
    }

    /// <summary>
    /// True si el identificador cumple <c>[A-Za-z0-9._-]+</c> y mide entre 1 y <see cref="MAX_ID_LEN"/> chars.
    /// Mitiga inyeccion via headers (X-Portal-DbName), URLs de clone DBs paralelos y logs forjados.
    /// </summary>
    private static bool IsSafeId(string? value)
    {
        // Empty or whitespace values fail. The length is capped at MAX_ID_LEN (64) before the
        // regex runs.
        if (string.IsNullOrWhiteSpace(value)) return false;
        if (value.Length > MAX_ID_LEN) return false;
        return _idRegex.IsMatch(value);
    }

    /// <summary>
    /// Sanitiza texto libre (DisplayName, DataSource, Rfc): remueve control chars CR/LF/null
    /// y trimea. Esto previene log-forging cuando estos campos se loguean y previene
    /// inyeccion via headers X-Tenant-Id si en algun escenario el valor llega a headers.
    /// </summary>
    private static string? SanitizeFreeText(string? value)
    {
        if (value == null) return null;
        // Only CR, LF and NUL are removed, and the result is cut after trimming. A 250-char value
        // keeps its first 200 chars.
        var sanitized = value.Replace("\r", "").Replace("\n", "").Replace("\0", "").Trim();
        if (sanitized.Length > 200) sanitized = sanitized[..200];
        return sanitized;
    }

    private static readonly Regex _idRegex = new(@"^[A-Za-z0-9._\-]+$", RegexOptions.Compiled);

    // ---- Carga inicial ----

    private void LoadInitialPool()
    {
        // AUTO-DETECT SINGLE-TENANT — leer state\currentCompany.json para detectar
        // la empresa actual. Cualquier instalacion single-tenant ya cuenta con este
        // archivo seteado por el desktop app, asi que el setup es: cero config.
        var currentCompanyPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "EnlaceComercialPro_Data", "state", "currentCompany.json");

        if (File.Exists(currentCompanyPath))
        {
            try
            {
                var json = File.ReadAllText(currentCompanyPath);
                // Malformed JSON, a non-object root or a non-string field throws here. The catch
                // below then leaves the registry empty.
                var doc = System.Text.Json.Nodes.JsonNode.Parse(json)?.AsObject();
                var dbName = doc?["DbName"]?.GetValue<string>();
                var dataSource = doc?["DataSource"]?.GetValue<string>();
                var rfc = doc?["Rfc"]?.GetValue<string>() ?? "";

                // The environment variable overrides the file's DataSource; with neither set,
                // "localhost" is used. The port is always 5001.
                if (!string.IsNullOrWhiteSpace(dbName) && IsSafeId(dbName))
                {
                    var ds = Environment.GetEnvironmentVariable("ECP_DEFAULT_DATASOURCE");
                    if (string.IsNullOrWhiteSpace(ds))
                        ds = string.IsNullOrWhiteSpace(dataSource) ? "localhost" : dataSource;
                    Register(new BridgeEndpoint
                    {
                        EmpresaId = dbName,   // EmpresaId == DbName — el caller filtra por cookie tenant
                        DisplayName = dbName,
                        Rfc = SanitizeFreeText(rfc) ?? "",
                        DbName = dbName,
                        DataSource = ds,
                        Port = 5001,
                        IsDefault = true,
                    });
                    // Setting the explicit default makes GetDefault return this entry first.
                    _explicitDefaultId = dbName;
                    _logger.LogInformation(
                        "[BridgePool][AUTO-DETECT] Single-tenant resuelto desde state\\currentCompany.json: " +
                        "EmpresaId='{Db}' DataSource='{Ds}' Port=5001 IsDefault=true. " +
                        "Para multi-empresa agregar entries adicionales en " +
                        "Persistent.json:BridgePool[] + correr Setup-BridgePool.ps1.",
                        dbName, ds);
                    return;
                }
                else
                {
                    _logger.LogWarning(
                        "[BridgePool] state\\currentCompany.json existe pero DbName invalido/vacio ('{Db}'). " +
                        "Registry queda vacio - Bridge calls devolveran 503 hasta que se configure BridgePool[].",
                        dbName ?? "(null)");
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex,
                    "[BridgePool] AUTO-DETECT single-tenant fallo leyendo state\\currentCompany.json. " +
                    "Registry queda vacio - Bridge calls devolveran 503 hasta que se configure BridgePool[].");
            }
        }
        else
        {
            _logger.LogWarning(
                "[BridgePool] No hay BridgePool[] en Persistent.json NI state\\currentCompany.json. " +
                "Setup wizard inicial probablemente no se ha completado. Registry queda vacio - Bridge calls " +
                "devolveran 503 hasta que se configure.");
        }
    }

    /// <summary>
    /// Registrar/actualizar un endpoint en el registry. Lanza <see cref="ArgumentException"/>
    /// si el EmpresaId esta vacio.
    /// </summary>
    public void Register(BridgeEndpoint endpoint)
    {
        // Register is an upsert: an existing EmpresaId is replaced, not rejected.
        if (string.IsNullOrWhiteSpace(endpoint.EmpresaId))
            throw new ArgumentException("EmpresaId required", nameof(endpoint));
        _endpoints[endpoint.EmpresaId] = endpoint;
    }

    /// <summary>
    /// Resolver endpoint por EmpresaId. Si no esta registrado, lanza <see cref="InvalidOperationException"/>;
    /// solo un EmpresaId vacio usa el endpoint default.
    /// </summary>
    public BridgeEndpoint Resolve(string? empresaId)
    {
        // A null or blank tenant is not an error and maps to the default endpoint.
        if (string.IsNullOrWhiteSpace(empresaId))
            return GetDefault();

        if (_endpoints.TryGetValue(empresaId, out var endpoint))
            return endpoint;

        _logger.LogWarning("[BridgePool] empresaId '{EmpresaId}' no encontrada en el registry", empresaId);
        // An unregistered id fails rather than going to the default endpoint, so a request is
        // never served from another company's database.
        throw new InvalidOperationException("[BridgePool] EmpresaId no registrada en el registry.");
    }

    /// <summary>
    /// Devolver el endpoint default. Usa el configurado en appsettings o "EMPRESADEMO" por defecto,
    /// cae al primer endpoint registrado como último recurso.
    /// </summary>
    public BridgeEndpoint GetDefault()
    {
        // 1) Si hay un endpoint marcado IsDefault=true explicitamente en config — gana siempre.
        if (!string.IsNullOrWhiteSpace(_explicitDefaultId) && _endpoints.TryGetValue(_explicitDefaultId, out var byExplicit))
            return byExplicit;

        // 2) Lookup literal hardcoded — backward-compat con el legacy.
        if (_endpoints.TryGetValue("EMPRESADEMO", out var byLiteralDefault))
            return byLiteralDefault;

        // 3) Primer endpoint registrado — ultimo recurso.
        var first = _endpoints.Values.FirstOrDefault();
        // With several entries and no default, the first value comes from the dictionary's
        // enumeration order, not the order in config.
        if (first != null) return first;

        // Together with the unregistered-id throw in Resolve, this is a throw path in resolution.
        // BridgeHttpClientFactory catches it and hands out the 503 client.
        throw new InvalidOperationException("[BridgePool] Registry vacio y sin default configurable. Revisar appsettings.Persistent.json:BridgePool[] o fallback hardcoded.");
    }

    /// <summary>Lista de endpoints registrados (read-only snapshot).</summary>
    public IReadOnlyCollection<BridgeEndpoint> GetAll() => _endpoints.Values.ToList();

    /// <summary>Lookup simple por EmpresaId (sin fallback).</summary>
    public bool Contains(string? empresaId)
        => !string.IsNullOrWhiteSpace(empresaId) && _endpoints.ContainsKey(empresaId);

    /// <summary>Marcar endpoint como no-saludable (Bridge offline). Useful para health checks.</summary>
    public void MarkUnhealthy(string empresaId, string reason)
    {
        // An unknown id is ignored without logging. Resolve does not read IsHealthy, so a flagged
        // endpoint is still returned.
        if (_endpoints.TryGetValue(empresaId, out var ep))
        {
            ep.IsHealthy = false;
            ep.LastHealthCheckUtc = DateTime.UtcNow;
            _logger.LogWarning("[BridgePool] {Id} marked UNHEALTHY: {Reason}", empresaId, reason);
        }
    }

    public void MarkHealthy(string empresaId)
    {
        if (_endpoints.TryGetValue(empresaId, out var ep))
        {
            // Recovery is logged only on a transition from unhealthy, so repeated healthy checks
            // stay quiet.
            var wasUnhealthy = !ep.IsHealthy;
            ep.IsHealthy = true;
            ep.LastHealthCheckUtc = DateTime.UtcNow;
            if (wasUnhealthy)
                _logger.LogInformation("[BridgePool] {Id} recovered to HEALTHY", empresaId);
        }
    }
}
