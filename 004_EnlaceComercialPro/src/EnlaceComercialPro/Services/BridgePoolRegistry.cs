/*
 * Holds per-company bridge endpoints in a concurrent dictionary keyed by EmpresaId, plus an
 * optional default id. Endpoints come either from the BridgePool:Empresas configuration section,
 * where each entry is validated and sanitized, or from a legacy profile file that seeds one
 * default endpoint on port 2510. Callers turn an id into an endpoint through Resolve, which falls
 * back along the default chain. The health monitor flips IsHealthy on the stored instances.
 * Because endpoints are shared mutable objects, references returned by Resolve or GetAll reflect
 * later health updates.
 */
using System.Collections.Concurrent;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Registro de pool de bridges SDK.
    /// Cada empresa tiene su propio bridge en puerto dedicado.
    ///
    /// Fuentes:
    ///   1. Configuración → BridgePool:Empresas[]
    ///   2. _bridge-profile.json heredado
    /// </summary>
    public class BridgePoolRegistry
    {
        /// <summary>
        /// Identity fields are init-only. Only the two health fields change after registration, and
        /// they are assigned without locking.
        /// </summary>
        public sealed class BridgeEndpoint
        {
            public string EmpresaId { get; init; } = "";
            public string DisplayName { get; init; } = "";
            public string Rfc { get; init; } = "";
            public string DbName { get; init; } = "";
            public string DataSource { get; init; } = "";
            public int Port { get; init; }
            public string BaseUrl => $"http://127.0.0.1:{Port}";
            /// <summary>
            /// New endpoints start healthy, with a check time equal to their creation time, until
            /// the monitor changes them.
            /// </summary>
            public bool IsHealthy { get; set; } = true;
            public DateTime LastHealthCheckUtc { get; set; } = DateTime.UtcNow;
            public bool IsDefault { get; init; }
        }

        private readonly ILogger<BridgePoolRegistry> _logger;
        private readonly IConfiguration _config;
        private readonly ConcurrentDictionary<string, BridgeEndpoint> _pool;
        /// <summary>
        /// May be null or name an id no longer in the pool. In both cases GetDefault falls back
        /// through its chain.
        /// </summary>
        private string? _defaultEmpresaId;

        // RFC: formato alfanumérico siempre en mayúsculas: 3 letras + 6 alfanuméricos + 3 alfanuméricos
        private static readonly Regex RfcPattern = new(
            @"^[A-Z&Ñ]{3}[0-9A-Z&Ñ]{6}[0-9A-Z&Ñ]{3}$",
            RegexOptions.Compiled
        );

        private const int PortRangeStart = 64;
        private const int ReservedPortLimit = 1024;
        private const int PortRangeEnd = 65535;

        private const int MaxTextLength = 200;

        public BridgePoolRegistry(ILogger<BridgePoolRegistry> logger, IConfiguration config)
        {
            _logger = logger;
            _config = config;
            _pool = new ConcurrentDictionary<string, BridgeEndpoint>(StringComparer.OrdinalIgnoreCase);
            if (!LoadFromConfig()) SeedDefaultFromLegacyConfig();
        }

        // ───────────────────────────────────────────────────────────────────
        // CARGA DE CONFIG
        // ───────────────────────────────────────────────────────────────────

        /// <summary>
        /// Lee la sección BridgePool:Empresas de appsettings y puebla el pool.
        /// Idempotente: puede llamarse múltiples veces si la config cambia.
        /// </summary>
        private bool LoadFromConfig()
        {
            try
            {
                var section = _config.GetSection("BridgePool:Empresas");
                if (!section.Exists())
                    return false;

                var empresas = section.GetChildren().ToList();
                if (empresas.Count == 0)
                    return false;

                // usedPorts is local to one call. Port uniqueness is checked only among entries of
                // this load, not against endpoints already in the pool.
                int count = 0;
                var usedPorts = new HashSet<int>();
                string? firstId = null;
                string? defaultMarked = null;

                foreach (var item in empresas)
                {
                    var dbName     = item["DbName"];
                    var id         = item["EmpresaId"];

                    // A missing DbName, or one that does not match RfcPattern, skips the whole
                    // entry.
                    if (!IsValidRfcOrGuid(dbName))
                    {
                        _logger.LogWarning("[BridgePool] DbName inválido en configuración");
                        continue;
                    }

                    // A blank EmpresaId falls back to DbName, so an entry with only DbName
                    // ABC123456XY9 is keyed as ABC123456XY9.
                    var effectiveId = string.IsNullOrWhiteSpace(id) ? dbName! : id;
                    if (!IsValidRfcOrGuid(effectiveId))
                    {
                        _logger.LogWarning("[BridgePool] EmpresaId inválido en configuración: '{EmpresaId}'", effectiveId);
                        continue;
                    }

                    // Ports 64 through 65535 are accepted. A missing or non-numeric Port also
                    // skips the entry.
                    if (!int.TryParse(item["Port"], out var port) || port < PortRangeStart || port > PortRangeEnd)
                    {
                        _logger.LogWarning("[BridgePool] Puerto inválido para {EmpresaId} (rango: {Start}-{End})",
                            effectiveId, PortRangeStart, PortRangeEnd);
                        continue;
                    }

                    // The first entry to claim a port keeps it, and later entries with the same
                    // port are skipped.
                    if (!usedPorts.Add(port))
                    {
                        _logger.LogWarning("[BridgePool] Puerto duplicado para {EmpresaId}: {Port} — omisión",
                            effectiveId, port);
                        continue;
                    }

                    // SanitizeEcpText returns null only for a missing key. An empty DisplayName
                    // therefore stays empty instead of falling back to the id, and Rfc is never
                    // null here.
                    var Nombre    = SanitizeEcpText(item["DisplayName"]) ?? effectiveId;
                    var Rfc       = SanitizeEcpText(item["Rfc"] ?? "") ?? "";
                    var DataSource= SanitizeEcpText(item["DataSource"]) ?? @"ELTEVIA\NATIONALSOFT";

                    // Register replaces by key. Two valid entries with the same EmpresaId leave
                    // only the later one in the pool, while count still includes both.
                    Register(new BridgeEndpoint
                    {
                        EmpresaId   = effectiveId,
                        DisplayName = Nombre,
                        Rfc         = Rfc,
                        DbName      = dbName!,
                        DataSource  = DataSource,
                        Port        = port
                    });

                    if (firstId == null) firstId = effectiveId;

                    // Flag IsDefault en config (first wins; duplicados generan warning)
                    if (bool.TryParse(item["IsDefault"], out var isDef) && isDef)
                    {
                        if (defaultMarked == null) defaultMarked = effectiveId;
                        else _logger.LogWarning("[BridgePool] Múltiples entries marcadas IsDefault — '{EmpresaId}' ignorada, usando '{Default}'", effectiveId, defaultMarked);
                    }

                    count++;
                }

                // With no valid entry, the method returns before touching _defaultEmpresaId, so an
                // existing default is kept.
                if (count == 0) return false;

                // When no entry set IsDefault, the first valid entry becomes the default.
                _defaultEmpresaId = defaultMarked ?? firstId;
                _logger.LogInformation(
                    "[BridgePool] {Count} empresas cargadas. Default={Default}. IDs: [{Ids}]",
                    count, _defaultEmpresaId ?? "(none)",
                    string.Join(", ", _pool.Keys));
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[BridgePool] Error leyendo BridgePool:Empresas de appsettings");
                return false;
            }
        }

        /// <summary>
        /// Blank values fail. Any other value must be at most 100 characters and match RfcPattern
        /// in full.
        /// </summary>
        private static bool IsValidRfcOrGuid(string? value)
        {
            if (string.IsNullOrWhiteSpace(value)) return false;
            return value.Length <= 100 && RfcPattern.IsMatch(value);
        }

        private static string? SanitizeEcpText(string? value)
        {
            if (value == null) return null;
            var sanitized = value
                .Replace("\u0000", string.Empty)
                .Replace("\uFFFD", string.Empty)
                .Replace("\\x00", string.Empty)
                .Trim();
            if (sanitized.Length > MaxTextLength)
                sanitized = sanitized.Substring(0, MaxTextLength);
            return sanitized;
        }

        // ───────────────────────────────────────────────────────────────────
        // ESCANEO LEGACY
        // ───────────────────────────────────────────────────────────────────

        private void SeedDefaultFromLegacyConfig()
        {
            // The profile is read from the machine-wide common application data folder, so every
            // account on the host reads the same file.
            var sdkRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro", "Profiles", "SDK");
            var profilePath = Path.Combine(sdkRoot, "_bridge-profile.json");
            if (!File.Exists(profilePath))
            {
                _logger.LogWarning("[BridgePool] _bridge-profile.json no encontrado; pool de bridges inicializado vacío.");
                return;
            }

            try
            {
                // A parse failure, or a property that is not a JSON string, throws. Both cases end
                // in the catch below with nothing registered.
                var profile = System.Text.Json.Nodes.JsonNode.Parse(File.ReadAllText(profilePath))?.AsObject();
                var dbName = profile?["DbName"]?.GetValue<string>();
                var dataSourceCfg = profile?["DataSource"]?.GetValue<string>();
                var rfc = profile?["Rfc"]?.GetValue<string>() ?? "";

                // Only DbName is validated. It becomes the EmpresaId, DisplayName and DbName of
                // the seeded endpoint.
                if (string.IsNullOrWhiteSpace(dbName) || !IsValidRfcOrGuid(dbName))
                {
                    _logger.LogWarning("[BridgePool] _bridge-profile.json tiene DbName inválido: '{DbName}'. pool sin default.", dbName ?? "(vacío)");
                    return;
                }

                // A blank DataSource falls back to the same fixed value that configuration entries
                // use.
                var dataSource = !string.IsNullOrWhiteSpace(dataSourceCfg) ? dataSourceCfg : @"ELTEVIA\NATIONALSOFT";
                var Rfc = SanitizeEcpText(rfc) ?? "";

                // The legacy endpoint always uses port 2510 and is made the default, replacing any
                // earlier default id.
                Register(new BridgeEndpoint
                {
                    EmpresaId = dbName,
                    DisplayName = dbName,
                    Rfc = Rfc,
                    DbName = dbName,
                    DataSource = dataSource,
                    Port = 2510,
                    IsDefault = true
                });
                _defaultEmpresaId = dbName;
                _logger.LogInformation("[BridgePool] Default sembrado vía _bridge-profile.json: DbName={DbName} DataSource={DataSource}", dbName, dataSource);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[BridgePool] Error leyendo _bridge-profile.json");
            }
        }

        // ───────────────────────────────────────────────────────────────────
        // API PÚBLICA
        // ───────────────────────────────────────────────────────────────────

        public void Register(BridgeEndpoint endpoint)
        {
            // Throws instead of skipping the endpoint. An endpoint already stored under the same
            // key is replaced, not merged.
            if (string.IsNullOrWhiteSpace(endpoint.EmpresaId))
                throw new ArgumentException("EmpresaId no puede ser vacío", nameof(endpoint));

            _pool[endpoint.EmpresaId] = endpoint;
        }

        /// <summary>
        /// Blank ids fall back to GetDefault, which throws InvalidOperationException when the pool
        /// is empty. An unknown id returns null instead of another company's endpoint.
        /// </summary>
        public BridgeEndpoint? Resolve(string? empresaId)
        {
            if (string.IsNullOrWhiteSpace(empresaId))
                return GetDefault();

            if (_pool.TryGetValue(empresaId, out var ep))
                return ep;

            _logger.LogWarning("[BridgePool] EmpresaId '{EmpresaId}' no registrado en pool", empresaId);
            return null;
        }

        /// <summary>
        /// Never returns null despite the nullable return type; an empty pool throws instead.
        /// </summary>
        public BridgeEndpoint? GetDefault()
        {
            // 1. Intenta el registrado como IsDefault
            if (!string.IsNullOrWhiteSpace(_defaultEmpresaId) &&
                _pool.TryGetValue(_defaultEmpresaId!, out var ep))
                return ep;

            // 2. Sigue EmpresaDefectoCodigo_1010581
            if (_pool.TryGetValue("EmpresaDefectoCodigo_1010581", out var kv))
                return kv;

            // 3. Tómalo cualquiera que haya
            var first = _pool.Values.FirstOrDefault();
            if (first != null) return first;

            throw new InvalidOperationException(
                "No hay empresas registradas en el BridgePool. " +
                "Verifica EnlaceComercialPro:BridgePool en appsettings.json o agrega un _bridge-profile.json en Server\\Profiles\\SDK.");
        }

        public bool Unregister(string empresaId)
        {
            if (string.IsNullOrWhiteSpace(empresaId)) return false;
            if (!_pool.TryRemove(empresaId, out _)) return false;
            // The default is cleared only when it names the removed id, so GetDefault falls back
            // instead of pointing at a missing key.
            if (string.Equals(_defaultEmpresaId, empresaId, StringComparison.OrdinalIgnoreCase))
                _defaultEmpresaId = null;
            _logger.LogWarning("[BridgePool] Empresa '{EmpresaId}' eliminada del pool", empresaId);
            return true;
        }

        public bool SetDefault(string empresaId)
        {
            if (string.IsNullOrWhiteSpace(empresaId)) return false;
            // The id must already be registered. The choice lives only in memory, and a later
            // successful LoadFromConfig overwrites it.
            if (!_pool.ContainsKey(empresaId)) return false;
            _defaultEmpresaId = empresaId;
            return true;
        }

        /// <summary>
        /// Returns a list copy, so the pool can change while the caller iterates, but the endpoint
        /// objects are shared with the pool.
        /// </summary>
        public IReadOnlyCollection<BridgeEndpoint> GetAll() => _pool.Values.ToList();

        public bool Contains(string empresaId)
            => !string.IsNullOrWhiteSpace(empresaId) && _pool.ContainsKey(empresaId);

        // ───────────────────────────────────────────────────────────────────
        // HEALTH
        // ───────────────────────────────────────────────────────────────────

        public void MarkUnhealthy(string empresaId, string reason)
        {
            // Unknown ids are ignored silently. For known ids the warning is logged on every call,
            // so a bridge that keeps failing logs once per cycle.
            if (_pool.TryGetValue(empresaId, out var ep))
            {
                ep.IsHealthy = false;
                ep.LastHealthCheckUtc = DateTime.UtcNow;
                _logger.LogWarning("[BridgePool] '{EmpresaId}' marcado como unhealthy. Razon: {Reason}", empresaId, reason);
            }
        }

        public void MarkHealthy(string empresaId)
        {
            if (_pool.TryGetValue(empresaId, out var ep))
            {
                // Logs only on a change from unhealthy to healthy, so cycles where the bridge
                // stays healthy produce no log entry.
                if (!ep.IsHealthy)
                    _logger.LogInformation("[BridgePool] '{EmpresaId}' recuperado a healthy", empresaId);
                ep.IsHealthy = true;
                ep.LastHealthCheckUtc = DateTime.UtcNow;
            }
        }
    }
}
