using System.Reflection;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Data.Common;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// Wizard Admin para auto-detectar SQL instances + enumerar empresas
/// BriteVex + agregar/quitar empresas del Bridge Pool sin tocar consola.
///
/// El portal crea, arranca y borra los servicios Windows del Bridge directamente; requiere
/// privilegios elevados (LocalSystem), verificados antes de cada operación.
/// </summary>
[ApiController]
[Route("api/admin/bridge-pool")]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[Obfuscation(Feature = "rename", ApplyToMembers = false)]
public class BridgePoolAdminController : ControllerBase
{
    private readonly ILogger<BridgePoolAdminController> _logger;
    private readonly SqlDiscoveryService _sqlDiscovery;
    private readonly BritevexEnumerator _britevexEnum;
    private readonly BridgeServiceManager _serviceMgr;
    private readonly StateFileSeeder _stateSeeder;
    private readonly BridgePoolStore _poolStore;
    private readonly IConfiguration _config;

    /// <summary>SqlServer identifier max length — defensive para type confusion / oversized.</summary>
    private const int MAX_IDENT_LEN = 96;

    public BridgePoolAdminController(
        ILogger<BridgePoolAdminController> logger,
        SqlDiscoveryService sqlDiscovery,
        BritevexEnumerator britevexEnum,
        BridgeServiceManager serviceMgr,
        StateFileSeeder stateSeeder,
        BridgePoolStore poolStore,
        IConfiguration config)
    {
        _logger = logger;
        _sqlDiscovery = sqlDiscovery;
        _britevexEnum = britevexEnum;
        _serviceMgr = serviceMgr;
        _stateSeeder = stateSeeder;
        _poolStore = poolStore;
        _config = config;
    }

    /// <summary>
    /// GET /api/admin/bridge-pool/sql-instances → lista instancias SQL Server detectadas en el host.
    /// Sin parámetros.
    /// </summary>
    [HttpGet("sql-instances")]
    public async Task<IActionResult> GetSqlInstances()
    {
        var instances = await _sqlDiscovery.DetectInstancesAsync(false);
        return Ok(new { ok = true, instances });
    }

    /// <summary>
    /// POST /api/admin/bridge-pool/sql-test
    /// Body: { instance, user, password }
    /// Prueba conexión SQL — útil antes de listar empresas para saber si las credenciales
    /// son correctas.
    /// </summary>
    [HttpPost("sql-test")]
    public async Task<IActionResult> TestSql([FromBody] SqlTestRequest req)
    {
        // All of these endpoints return HTTP 200 and report failure through ok = false. Clients
        // must read ok rather than the status code.
        if (req == null || string.IsNullOrWhiteSpace(req.Instance) || string.IsNullOrWhiteSpace(req.User) || string.IsNullOrWhiteSpace(req.Password))
        {
            return Ok(new { ok = false, error = "instance/user/password requeridos" });
        }
        var result = await _sqlDiscovery.TestConnectionAsync(req.Instance, req.User, req.Password);
        return Ok(new { ok = result.Ok, errorNumber = result.SqlErrorNumber, message = result.ErrorMessage, elapsedMs = result.ElapsedMs });
    }

    /// <summary>
    /// POST /api/admin/bridge-pool/britevex-empresas
    /// Body: { instance, user, password }
    /// Enumera BDs BriteVex accesibles.
    /// Cruza con pool current para warnear si ya está registrada.
    /// </summary>
    [HttpPost("britevex-empresas")]
    public async Task<IActionResult> GetBritevexEmpresas([FromBody] SqlTestRequest req)
    {
        if (req == null || string.IsNullOrWhiteSpace(req.Instance) || string.IsNullOrWhiteSpace(req.User) || string.IsNullOrWhiteSpace(req.Password))
        {
            return Ok(new { ok = false, error = "instance/user/password requeridos" });
        }
        var empresas = await _britevexEnum.ListAvailableEmpresasAsync(req.Instance, req.User, req.Password);

        // Cruzar con pool actual
        var pool = await _poolStore.ListAsync();
        // The set compares names case-insensitively, so isAlreadyInPool is true regardless of how
        // the names are cased.
        var poolDbNames = pool.Select(p => p.DbName).ToHashSet(System.StringComparer.OrdinalIgnoreCase);

        var enriched = empresas.Select(e => new
        {
            dbName = e.DbName,
            rfc = e.Rfc,
            razonSocial = e.RazonSocial,
            dataSource = e.DataSource,
            isHealthy = e.IsHealthy,
            unhealthyReason = e.UnhealthyReason,
            isAlreadyInPool = poolDbNames.Contains(e.DbName)
        }).ToList();

        return Ok(new { ok = true, empresas = enriched });
    }

    /// <summary>
    /// GET /api/admin/bridge-pool/pool → pool actual desde Persistent.json.
    /// </summary>
    [HttpGet("pool")]
    public async Task<IActionResult> GetPool()
    {
        var pool = await _poolStore.ListAsync();
        return Ok(new { ok = true, empresas = pool, count = pool.Count });
    }

    /// <summary>Allowlist regex SqlServer identifier.</summary>
    private static readonly System.Text.RegularExpressions.Regex _dbNameRegex =
        new(@"^[A-Za-z0-9._\-]+$", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.CultureInvariant);

    /// <summary>
    /// Accepts only non-blank names of up to MAX_IDENT_LEN characters drawn from letters, digits,
    /// '.', '_' and '-'. The Trim('.') test rejects names made only of dots, such as "." or "..",
    /// which the regex alone would let through. This is what keeps DbName usable in service names
    /// and state paths.
    /// </summary>
    private static bool IsValidIdent(string s) =>
        !string.IsNullOrWhiteSpace(s) && s.Length <= MAX_IDENT_LEN && _dbNameRegex.IsMatch(s) && !string.IsNullOrEmpty(s.Trim('.'));

    /// <summary>Correlation ID para logs forenses sin leakear detalles en response HTTP.</summary>
    private string NewCorrelationId() => System.Guid.NewGuid().ToString("N")[..12];

    /// <summary>
    /// POST /api/admin/bridge-pool/reprovision-schema.
    /// Re-aplica el schema ECP_* contra una empresa YA en el pool (Persistent.json) sin tocar Windows services,
    /// Persistent.json seed, ni port assignment. Use case: recovery de empresa donde el schema falló y
    /// no se quiere borrar/re-crear el Bridge service.
    ///
    /// Body: { dbName: "MI_EMPRESA" }
    ///
    /// Pre-req: dbName DEBE estar en el pool.
    /// </summary>
    [NonAction]
    [HttpPost("reprovision-schema")]
    public async Task<IActionResult> ReprovisionSchema([FromBody] ReprovisionRequest req)
    {
        var cid = NewCorrelationId(); // error ID forense sin leak server paths/SQL error
        if (req == null || !IsValidIdent(req.DbName))
        {
            // The message repeats MAX_IDENT_LEN's value of 96 as literal text, as do the messages
            // in AddEmpresa and RemoveEmpresa.
            return Ok(new { ok = false, error = "DbName invalido o vacio (alfanum, ., _, -, max 96)", correlationId = cid });
        }

        var pool = await _poolStore.ListAsync();
        var entry = pool.FirstOrDefault(p => string.Equals(p.DbName, req.DbName, System.StringComparison.OrdinalIgnoreCase));
        if (entry == null)
        {
            return Ok(new { ok = false, error = $"DbName '{req.DbName}' no esta registrada en el Bridge Pool. Agregala primero con add-empresa.", correlationId = cid });
        }

        // 2 paths de creds:
        //  a) Wizard mode: req.SqlUser/SqlPassword (sa) → connStr build aquí.
        //  b) Default mode: ConexionIBC del Portal (ecp_app típico).
        Microsoft.Data.SqlClient.SqlConnectionStringBuilder connB;
        string credsUsed;

        // Wizard credentials are used only when both user and password are non-blank. If only one
        // is sent, the request silently falls back to ConexionIBC.
        if (!string.IsNullOrWhiteSpace(req.SqlUser) && !string.IsNullOrWhiteSpace(req.SqlPassword))
        {
            // Path wizard: caller provides sa creds explícitas, NO persisten.
            if (req.SqlUser.Length > 128 || req.SqlUser.IndexOfAny(new[] { '"', '\'', ';', '\n', '\r' }) >= 0 ||
                req.SqlPassword.Length > 256 || req.SqlPassword.IndexOfAny(new[] { '\n', '\r' }) >= 0)
            {
                return Ok(new { ok = false, error = "SqlUser/SqlPassword invalidos", correlationId = cid });
            }
            connB = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder
            {
                DataSource = entry.DataSource,
                InitialCatalog = entry.DbName,
                UserID = req.SqlUser,
                Password = req.SqlPassword,
                TrustServerCertificate = true,
                Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Mandatory,
                ConnectTimeout = 15
            };
            credsUsed = $"wizard ({req.SqlUser})";
        }
        else
        {
            // Path default: ConexionIBC del Portal (ecp_app persistente).
            // Verificar que el valor no sea vacío antes de instalar
            // el schema: GetSecureConnectionString puede devolver string.Empty sin throw.
            var baseConn = Services.ConfigurationExtensions.GetSecureConnectionString(_config, "ConexionIBC");
            if (string.IsNullOrWhiteSpace(baseConn))
            {
                _logger.LogError("[BridgePoolAdmin][{Cid}] ConexionIBC vacio + sin creds en body", cid);
                return Ok(new { ok = false, error = "ConexionIBC no configurada en Persistent.json y no enviaste SqlUser/SqlPassword en el body", correlationId = cid });
            }
            try
            {
                // The builder constructor throws on a malformed ConexionIBC. Server and catalog
                // are then replaced by the pool entry's values, so whatever ConexionIBC names
                // there is ignored and only its credentials and options are kept.
                connB = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(baseConn)
                {
                    InitialCatalog = entry.DbName,
                    DataSource = entry.DataSource
                };
            }
            catch (System.Exception bcEx)
            {
                _logger.LogError(bcEx, "[BridgePoolAdmin][{Cid}] Conn string build fail", cid);
                return Ok(new { ok = false, error = "Conn string base invalida (ver logs)", correlationId = cid });
            }
            credsUsed = "ecp_app (Portal ConexionIBC)";
        }

        // Pre-check: verificar que la BD existe en el servidor, vía conexión a master
        // (NO con el catálogo target).
        try
        {
            // The existence check connects to master rather than the target catalog, because a
            // login whose Initial Catalog does not exist fails before any query can run. Only the
            // catalog changes; server and credentials are the same as in connB.
            var masterB = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(connB.ConnectionString) { InitialCatalog = "master" };
            await using var pre = new Microsoft.Data.SqlClient.SqlConnection(masterB.ConnectionString);
            await pre.OpenAsync();
            await using var q = pre.CreateCommand();
            q.CommandText = "SELECT COUNT(*) FROM sys.databases WHERE name = @n";
            q.Parameters.AddWithValue("@n", entry.DbName);
            // COUNT(*) returns an int boxed as object, so Convert.ToInt32 unboxes it.
            var exists = Convert.ToInt32(await q.ExecuteScalarAsync()) > 0;
            if (!exists)
            {
                return Ok(new { ok = false, error = $"BD '{entry.DbName}' no existe en el servidor SQL. Crea la BD primero (BriteVex)", correlationId = cid });
            }
        }
        catch (System.Exception preEx)
        {
            _logger.LogError(preEx, "[BridgePoolAdmin][{Cid}] Pre-check BD exists fail", cid);
            return Ok(new { ok = false, error = "No se pudo verificar existencia de la BD (ver logs server)", correlationId = cid });
        }

        // Usa EcpSchemaInstaller.TryInstall.
        var installResult = EcpSchemaInstaller.TryInstall(connB.ConnectionString);
        if (installResult.Ok)
        {
            _logger.LogInformation("[BridgePoolAdmin][{Cid}] Reprovision '{Db}' OK ({N} scripts, creds={Creds})",
                cid, entry.DbName, installResult.ScriptsApplied, credsUsed);
            return Ok(new
            {
                ok = true,
                dbName = entry.DbName,
                scriptsApplied = installResult.ScriptsApplied,
                // Usuario-visible info: qué creds se usaron (útil para diagnóstico)
                credsUsed,
                correlationId = cid
            });
        }
        else
        {
            // The full exception goes only to the server log. The client sees credsUsed and the
            // correlation id.
            _logger.LogError(installResult.Exception, "[BridgePoolAdmin][{Cid}] Reprovision '{Db}' FAIL con {Creds}: {Err}",
                cid, entry.DbName, credsUsed, installResult.ErrorMessage);
            return Ok(new
            {
                ok = false,
                dbName = entry.DbName,
                // Error abstracto al cliente — detalles forenses en logs server con correlationId
                error = $"DbUp fallo provisionando schema con creds={credsUsed} (ver logs server). Si usaste ecp_app y la BD es nueva, intenta de nuevo con SqlUser=sa+SqlPassword en el body.",
                correlationId = cid
            });
        }
    }

    public class ReprovisionRequest
    {
        public string DbName { get; set; }
        // OPCIONAL: si caller provee creds (wizard mode), se usan y NO se persisten.
        public string? SqlUser { get; set; }
        public string? SqlPassword { get; set; }
    }

    /// <summary>
    /// GET /api/admin/bridge-pool/port-suggestion → siguiente puerto libre [5002-5099].
    /// </summary>
    [HttpGet("port-suggestion")]
    public async Task<IActionResult> GetPortSuggestion()
    {
        var pool = await _poolStore.ListAsync();
        try
        {
            // SuggestNextPort picks a port in [5002, 5099] that is not already used by a pool
            // entry. A full range surfaces as InvalidOperationException and is returned here as ok
            // = false.
            int suggested = _serviceMgr.SuggestNextPort(5002, 5099, pool.Select(p => p.Port));
            return Ok(new { ok = true, suggestedPort = suggested });
        }
        catch (System.InvalidOperationException ex)
        {
            return Ok(new { ok = false, error = ex.Message });
        }
    }

    /// <summary>
    /// POST /api/admin/bridge-pool/add-empresa
    /// Body: { dbName, empresaId, displayName, rfc, dataSource, port?, sqlUser?, sqlPassword? }
    ///
    /// Crea el Windows Service ECP_Bridge_&lt;DbName&gt; + agrega la empresa a Persistent.json.
    /// El portal corre como SYSTEM → puede crear/arrancar/borrar servicios directamente.
    ///
    /// Flujo:
    ///  1. Validar inputs + port disponible
    ///  2. Verificar IsAdmin (defensivo — si por algún motivo no SYSTEM, error claro)
    ///  3. Seed del state file
    ///  4. CreateAsync(service)
    ///  5. AddAsync al pool
    ///  6. Si pool falla → DeleteAsync del service (rollback)
    ///  7. Provisionar schema ECP_* y arrancar el service
    /// </summary>
    [NonAction]
    [HttpPost("add-empresa")]
    public async Task<IActionResult> AddEmpresa([FromBody] AddEmpresaRequest req)
    {
        var auditSteps = new System.Collections.Generic.List<string>();

        try
        {
            // 1. Validaciones de entrada
            if (req == null || string.IsNullOrWhiteSpace(req.DbName) || string.IsNullOrWhiteSpace(req.DataSource))
            {
                return Ok(new { ok = false, error = "DbName y DataSource requeridos" });
            }

            // Validar DbName/EmpresaId/DataSource con allowlist regex + length cap.
            //   - DbName con solo puntos ('.', '..') es rechazado
            //   - DataSource: rechazamos quotes/semicolon/newline
            if (!IsValidIdent(req.DbName))
            {
                return Ok(new { ok = false, error = "DbName invalido (alfanum, ., _, -, max 96)" });
            }
            if (!string.IsNullOrWhiteSpace(req.EmpresaId) && !IsValidIdent(req.EmpresaId))
            {
                return Ok(new { ok = false, error = "EmpresaId invalido (alfanum, ., _, -, max 96)" });
            }
            if (req.DataSource.Length > 128 || req.DataSource.IndexOfAny(new[] { '"', '\'', ';', '\n', '\r' }) >= 0)
            {
                return Ok(new { ok = false, error = "DataSource invalido (max 128, sin quotes/semicolon/newline)" });
            }
            if (req.DisplayName != null && req.DisplayName.Length > MAX_IDENT_LEN)
            {
                return Ok(new { ok = false, error = $"DisplayName demasiado largo (max {MAX_IDENT_LEN})" });
            }

            // Blank EmpresaId and DisplayName fall back to DbName, and a missing Rfc becomes "".
            // Every pool entry therefore has non-null values for these fields.
            string empresaId = string.IsNullOrWhiteSpace(req.EmpresaId) ? req.DbName : req.EmpresaId;
            string displayName = string.IsNullOrWhiteSpace(req.DisplayName) ? req.DbName : req.DisplayName;
            string rfc = req.Rfc ?? "";

            // 2. Resolver puerto
            var pool = await _poolStore.ListAsync();
            // An explicit req.Port takes precedence over the suggestion. Without a port, a full
            // range throws from here into the outer catch of AddEmpresa.
            int port = req.Port ?? _serviceMgr.SuggestNextPort(5002, 5099, pool.Select(p => p.Port));
            auditSteps.Add($"Port resolved: {port}");

            // 3. Verificar tengo privilegios elevados (debería siempre, pero defensivo)
            if (!_serviceMgr.IsRunningElevated())
            {
                return Ok(new { ok = false, error = "Portal no corre con privilegios suficientes (necesita LocalSystem)", auditSteps });
            }

            // 4. Verificar conflictos
            if (pool.Any(p => string.Equals(p.DbName, req.DbName, System.StringComparison.OrdinalIgnoreCase)))
            {
                return Ok(new { ok = false, error = $"DbName '{req.DbName}' ya esta en el pool", auditSteps });
            }

            // The service name is derived from DbName, e.g. "EMP01" gives "ECP_Bridge_EMP01".
            // RemoveEmpresa rebuilds the same name from the pool entry, so this format must stay
            // in step with it.
            string serviceName = $"ECP_Bridge_{req.DbName}";
            if (!_serviceMgr.IsServiceNameAvailable(serviceName))
            {
                return Ok(new { ok = false, error = $"Service '{serviceName}' ya existe en Windows. Use DeleteAsync primero o renombrar empresa.", auditSteps });
            }

            if (!_serviceMgr.IsPortAvailable(port))
            {
                return Ok(new { ok = false, error = $"Port {port} ocupado en el SO", auditSteps });
            }

            // 5. Verificar Bridge bin existe
            string bridgeBin = @"C:\Program Files\EnlaceComercialPro\SDKBridge\SDKEnlaceComercialPro.exe";
            if (!System.IO.File.Exists(bridgeBin))
            {
                return Ok(new { ok = false, error = $"Binary Bridge no encontrado en {bridgeBin}", auditSteps });
            }

            // 5.5. PRIMERO seed el state file para que el Bridge (al iniciar) lo
            // encuentre, evitando la race contra el sc start interno de CreateAsync.
            var seedResult = await _stateSeeder.SeedAsync(new StateFileSeeder.SeedOptions(
                req.DbName,
                req.DataSource,
                rfc,
                displayName,
                User?.Identity?.Name ?? "asistente-bridge-pool"));
            if (!seedResult.Ok)
            {
                return Ok(new { ok = false, error = $"State seed fallo: {seedResult.Error}", auditSteps });
            }
            auditSteps.Add($"State seeded: {seedResult.Path}");

            // 6. Crear service → Bridge boot lee state seeded correctamente.
            var extraEnv = new System.Collections.Generic.Dictionary<string, string>
            {
                ["ECP_BRIDGE_PORT"] = port.ToString(),
                ["ECP_BRIDGE_DBNAME"] = req.DbName,
                ["ECP_BRIDGE_DATASOURCE"] = req.DataSource,
                ["ECP_BRIDGE_COMPANY"] = req.DbName
            };

            var createResult = await _serviceMgr.CreateAsync(new BridgeServiceManager.CreateServiceOptions(
                ServiceName: serviceName,
                DisplayName: "ECP Bridge " + req.DbName,
                BinaryPath: bridgeBin,
                EnvVarName: "ECP_BRIDGE_COMPANY",
                EnvVarValue: req.DbName,
                StartAuto: true,
                EnvVars: extraEnv
            ));

            if (!createResult.Ok)
            {
                // The create steps are appended so the client can see which part of service
                // creation failed.
                return Ok(new { ok = false, error = $"Service create fallo: {createResult.ErrorMessage}", auditSteps = auditSteps.Concat(createResult.StepsAudit) });
            }
            auditSteps.AddRange(createResult.StepsAudit);

            // 7. Agregar al pool.
            var newEntry = new BridgePoolStore.BridgePoolEntry(
                EmpresaId: empresaId,
                DisplayName: displayName,
                Rfc: rfc,
                DbName: req.DbName,
                DataSource: req.DataSource,
                Port: port,
                IsDefault: false);

            // By now the service already exists, so a failed pool write deletes it again. The
            // seeded state file stays on disk. Without a pool entry the Bridge is inert.
            var addResult = await _poolStore.AddAsync(newEntry);
            if (!addResult.Ok)
            {
                // Rollback: eliminar service creado (state stale en disco — Bridge inerte
                // sin entry en pool, OK side-effect benigno).
                await _serviceMgr.DeleteAsync(serviceName);
                return Ok(new { ok = false, error = $"Persist Persistent.json fallo: {addResult.Error}. Service eliminado (rollback).", auditSteps = auditSteps.Concat(addResult.StepsAudit) });
            }
            auditSteps.AddRange(addResult.StepsAudit);

            // 7.5. Provision schema ECP_* en la BD.
            // Usa creds del request si vienen (wizard mode); si no, ConexionIBC del Portal.
            bool schemaProvisioned = false;
            string? schemaProvisionError = null;
            int schemaScriptCount = 0;
            string? credsUsed = "ecp_app (Portal ConexionIBC)";
            string? invocationConnStr = null;

            if (!string.IsNullOrWhiteSpace(req.SqlUser) && !string.IsNullOrWhiteSpace(req.SqlPassword))
            {
                // Wizard mode: creds sa explícitas, NO persisten.
                if (req.SqlUser.Length > 128 || req.SqlUser.IndexOfAny(new[] { '"', '\'', ';', '\n', '\r' }) >= 0 ||
                    req.SqlPassword.Length > 256 || req.SqlPassword.IndexOfAny(new[] { '\n', '\r' }) >= 0)
                {
                    return Ok(new { ok = false, error = "SqlUser/SqlPassword invalidos (max 128/256, sin newlines/quotes en user)", auditSteps });
                }
                var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder
                {
                    DataSource = req.DataSource,
                    InitialCatalog = req.DbName,
                    UserID = req.SqlUser,
                    Password = req.SqlPassword, // no persiste — solo invocación local
                    TrustServerCertificate = true,
                    Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Mandatory,
                    ConnectTimeout = 15
                };
                invocationConnStr = builder.ConnectionString;
                credsUsed = $"wizard ({req.SqlUser})";
                auditSteps.Add($"Schema provision usara creds del wizard (user={req.SqlUser}) — NO se persisten");
            }
            else
            {
                // Default mode: usa ConexionIBC del Portal (ecp_app).
                // Si ConexionIBC está vacío se omite el schema en lugar de conectar con
                // una cadena vacía.
                var baseConn = Services.ConfigurationExtensions.GetSecureConnectionString(_config, "ConexionIBC");
                if (string.IsNullOrWhiteSpace(baseConn))
                {
                    schemaProvisionError = "ConexionIBC no configurada en Persistent.json y wizard no paso creds — schema NO provisionado";
                    auditSteps.Add("WARNING ConexionIBC vacio + sin wizard creds — schema ECP_* SKIPPED. Configura Persistent.json o usa wizard con creds sa, y reintenta con /api/admin/bridge-pool/reprovision-schema.");
                    _logger.LogError("[BridgePoolAdmin] ConexionIBC vacio + sin wizard creds - skip TryInstall para '{Db}'", req.DbName);
                }
                else
                {
                    // Same override as in ReprovisionSchema. Server and catalog come from the
                    // request, and only credentials and options come from ConexionIBC.
                    invocationConnStr = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(baseConn)
                    {
                        InitialCatalog = req.DbName,
                        DataSource = req.DataSource
                    }.ConnectionString;
                }
            }

            // invocationConnStr stays null only when neither wizard credentials nor ConexionIBC
            // are available. The schema step is then skipped and the empresa remains registered.
            if (!string.IsNullOrWhiteSpace(invocationConnStr))
            {
                // Se instala tanto en BDs nuevas como existentes.
                var installResult = EcpSchemaInstaller.TryInstall(invocationConnStr);
                schemaProvisioned = installResult.Ok;
                schemaScriptCount = installResult.ScriptsApplied;
                if (installResult.Ok)
                {
                            auditSteps.Add($"DbUp ECP_* schema provisioned: {installResult.ScriptsApplied} script(s) usando {credsUsed}");
                            _logger.LogInformation("[BridgePoolAdmin] Esquema ECP_* provisionado en '{Db}' ({N} scripts, creds={Creds})",
                                req.DbName, installResult.ScriptsApplied, credsUsed);
                }
                else
                {
                    schemaProvisionError = $"DbUp fallo provisionando schema con creds={credsUsed} (ver logs server). Si usaste ecp_app y la BD es nueva, intenta de nuevo con creds sa en el wizard step 2.";
                    auditSteps.Add($"WARNING DbUp ECP_* FAIL con {credsUsed}: empresa registrada pero sin schema ECP_*. Reintentar con /api/admin/bridge-pool/reprovision-schema (acepta SqlUser/SqlPassword en body).");
                    _logger.LogError(installResult.Exception, "[BridgePoolAdmin] DbUp FAIL en '{Db}' con {Creds}: {Err}",
                        req.DbName, credsUsed, installResult.ErrorMessage);
                }
            }

            // 8. Arrancar service nuevo inmediatamente.
            //    EnsureRunningAsync con 20 intentos. El binario Bridge tarda en init.
            bool startOk = await _serviceMgr.EnsureRunningAsync(serviceName, timeoutSec: 20);
            auditSteps.Add($"Service start: {(startOk ? "RUNNING" : "FAILED (admin debe arrancar manual)")}");

            _logger.LogInformation(
                "[BridgePoolAdmin] Empresa {DbName} agregada al pool por {User} (port={Port}, service={Svc}, running={Run}, schema={Schema})",
                req.DbName, User?.Identity?.Name ?? "?", port, serviceName, startOk, schemaProvisioned);

            // ok = true only means the service and the pool entry exist. Callers must also read
            // schemaProvisioned and serviceRunning, because either can be false here.
            return Ok(new
            {
                ok = true,
                service = serviceName,
                port,
                stateFile = seedResult.Path,
                backupPath = addResult.BackupPath,
                totalEntriesAfter = addResult.TotalEntriesAfter,
                serviceRunning = startOk,
                schemaProvisioned,
                schemaScriptCount,
                schemaProvisionError,
                requiresReload = true,
                message = schemaProvisioned
                    ? $"Empresa agregada con esquema ECP_* provisionado. Para que el Portal la reconozca en dropdown empresa-activa, reinicia EnlaceComercialPro_Web (services.msc)."
                    : $"Empresa REGISTRADA pero el esquema ECP_* NO se provisiono (revisa auditSteps). Al activarla en el dropdown, el Portal intentara crear las tablas via SwitchEmpresa. Si vuelve a fallar, contactar soporte.",
                auditSteps
            });
        }
        catch (System.Exception ex)
        {
            // generic error + correlationId; logs detallados con correlationId match.
            var cid = NewCorrelationId();
            _logger.LogError(ex, "[BridgePoolAdmin][{Cid}] AddEmpresa fallo (DbName='{Db}')", cid, req?.DbName ?? "?");
            return Ok(new { ok = false, error = "Error agregando empresa (ver logs server)", correlationId = cid, auditSteps });
        }
    }

    public class SqlTestRequest
    {
        public string Instance { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
    }

    /// <summary>
    /// POST /api/admin/bridge-pool/remove-empresa
    /// Body: { dbName, alsoDeleteStateDir?: bool = true, forceKillProcess?: bool = true }
    ///
    /// Inverso de add-empresa.
    ///
    /// Validaciones:
    ///   - DbName match regex SQL Server ident (alfanum + ._- solamente, MAX_IDENT_LEN)
    ///   - Reject si entry tiene IsDefault=true (Persistent.json no puede quedar sin default)
    ///   - Reject si pool tiene 1 sola entry
    ///
    /// Pasos:
    ///   1. Quitar la entry de Persistent.json (CRITICAL — si falla, sistema sin cambios)
    ///   2. Stop + delete del service ECP_Bridge_&lt;DbName&gt; — best-effort
    ///   3. Borrar state dir (state/{DbName}/) — best-effort
    /// </summary>
    [NonAction]
    [HttpPost("remove-empresa")]
    public async Task<IActionResult> RemoveEmpresa([FromBody] RemoveEmpresaRequest req)
    {
        var auditSteps = new System.Collections.Generic.List<string>();
        // The correlation id is created up front so that validation errors, logs and the final
        // response all share it.
        var cid = NewCorrelationId(); // forensic correlation sin leakear internals al response
        try
        {
            if (req == null || !IsValidIdent(req.DbName))
            {
                return Ok(new { ok = false, error = "DbName invalido (alfanum, ., _, -, max 96, no solo puntos)", correlationId = cid });
            }

            var pool = await _poolStore.ListAsync();
            var entry = pool.FirstOrDefault(p => string.Equals(p.DbName, req.DbName, System.StringComparison.OrdinalIgnoreCase));
            if (entry == null)
            {
                return Ok(new { ok = false, error = $"DbName '{req.DbName}' no esta en el pool", correlationId = cid });
            }
            if (entry.IsDefault)
            {
                return Ok(new { ok = false, error = $"'{req.DbName}' es la empresa POR DEFECTO. No se puede quitar (rompe el dropdown). Cambia IsDefault a otra empresa primero.", correlationId = cid });
            }
            // Checked after the IsDefault test. Together they keep at least one entry, including
            // the default, in the pool.
            if (pool.Count <= 1)
            {
                return Ok(new { ok = false, error = "No se puede quitar la unica empresa del pool. Agrega otra primero o desinstala el Bridge Pool completo.", correlationId = cid });
            }

            // Recorded before any change, so auditSteps names the target even if a later step
            // fails.
            auditSteps.Add($"Target entry: DbName={entry.DbName} EmpresaId={entry.EmpresaId} Port={entry.Port}");

            // Verificar privilegios elevados antes de tocar servicio Windows
            if (!_serviceMgr.IsRunningElevated())
            {
                return Ok(new { ok = false, error = "Portal no corre con privilegios suficientes (necesita LocalSystem)", correlationId = cid, auditSteps });
            }

            string serviceName = $"ECP_Bridge_{entry.DbName}";

            // PASO CRITICAL: Quitar del pool PRIMERO. Si falla, no se toca el service y el
            // sistema queda coherente. Si después falla el delete del service, el admin tiene
            // fallback manual `sc delete ECP_Bridge_<X>`, mientras que una entry huérfana SÍ
            // rompería el portal.
            var remResult = await _poolStore.RemoveAsync(entry.DbName);
            auditSteps.AddRange(remResult.StepsAudit);
            if (!remResult.Ok)
            {
                _logger.LogError("[BridgePoolAdmin][{Cid}] RemoveAsync fail para '{Db}': {Err}", cid, entry.DbName, remResult.Error);
                return Ok(new { ok = false, error = "No se pudo quitar la entry del pool (ver logs server). Sistema sin cambios.", correlationId = cid, auditSteps });
            }
            auditSteps.Add("Persist remove OK (entry quitada de Persistent.json)");

            // Stop+Delete service ECP_Bridge_<DbName> (best-effort, sin bloquear si entry ya fue quitada)
            bool serviceDeleted = true;
            // IsServiceNameAvailable returning true means no service by that name exists, so
            // deletion is skipped and serviceDeleted stays true.
            if (!_serviceMgr.IsServiceNameAvailable(serviceName))
            {
                serviceDeleted = await _serviceMgr.DeleteAsync(serviceName);
                auditSteps.Add($"Service delete: {(serviceDeleted ? "OK (purged from SCM)" : "FAIL (timeout/zombie). Entry ya quitada del pool — admin debe ejecutar 'sc delete " + serviceName + "' manual.")}");
                if (!serviceDeleted)
                {
                    _logger.LogWarning("[BridgePoolAdmin][{Cid}] DeleteAsync timeout para {Svc} - entry YA quitada del pool, service queda zombie", cid, serviceName);
                }
            }
            else
            {
                auditSteps.Add($"Service '{serviceName}' no existe (skip)");
            }

            // Storage state dir delete (state/<DbName>/).
            // La entry ya fue quitada del pool, así que aunque el borrado falle el state dir
            // solo queda huérfano en disco.
            //
            // Path traversal: se canonicaliza el path combinado y se exige que quede dentro
            // de STATE_ROOT (defense-in-depth además de IsValidIdent).
            bool stateDirDeleted = true;
            string? stateDirError = null;
            if (req.AlsoDeleteStateDir)
            {
                const string STATE_ROOT = @"C:\ProgramData\EnlaceComercialPro_Data\state";
                // IsValidIdent has already excluded separators and dot-only names; the canonical
                // check is a second barrier before a recursive delete.
                if (!TryCanonicalizeUnderRoot(STATE_ROOT, entry.DbName, out var stateDir))
                {
                    stateDirDeleted = false;
                    stateDirError = "state dir resuelve FUERA de STATE_ROOT (path traversal rechazado)";
                    auditSteps.Add($"REFUSED state dir cleanup: {stateDirError}");
                    _logger.LogCritical("[BridgePoolAdmin][{Cid}] PATH TRAVERSAL atemptado DbName='{Db}' - bloqueado por canonicalize", cid, entry.DbName);
                }
                else
                {
                    try
                    {
                        if (System.IO.Directory.Exists(stateDir))
                        {
                            // recursive: true removes everything under state\<DbName>. A failure
                            // here is caught, and only stateDirDeleted and stateDirError are
                            // affected.
                            System.IO.Directory.Delete(stateDir, recursive: true);
                            auditSteps.Add($"State dir REMOVED: state\\{entry.DbName}\\");
                        }
                        else
                        {
                            auditSteps.Add($"State dir no existe: state\\{entry.DbName}\\ (skip)");
                        }
                    }
                    catch (System.Exception exSt)
                    {
                        stateDirDeleted = false;
                        stateDirError = "state dir cleanup fallo (ver logs server)";
                        // No leak exception message en auditSteps (admin user-visible).
                        // Detalle queda en logs server con correlationId para forensic.
                        auditSteps.Add("WARNING state dir cleanup fallo (no critico, ver logs server)");
                        _logger.LogWarning(exSt, "[BridgePoolAdmin][{Cid}] State dir cleanup fail para {Db}", cid, entry.DbName);
                    }
                }
            }

            _logger.LogInformation(
                "[BridgePoolAdmin][{Cid}] Empresa {DbName} QUITADA del pool por {User} (serviceCleanup={Sc}, stateDirCleanup={Sd})",
                cid, entry.DbName, User?.Identity?.Name ?? "?", serviceDeleted, stateDirDeleted);

            return Ok(new
            {
                ok = true,
                removedDbName = entry.DbName,
                removedPort = entry.Port,
                backupPath = remResult.BackupPath,
                totalEntriesAfter = remResult.TotalEntriesAfter,
                serviceDeleted,
                stateDirDeleted,
                stateDirError,
                requiresReload = true,
                message = serviceDeleted && stateDirDeleted
                    ? $"Empresa '{entry.DbName}' eliminada del pool. BD BriteVex y tablas ECP_* PRESERVADAS. Reinicia EnlaceComercialPro_Web para que el dropdown se actualice."
                    : $"Empresa '{entry.DbName}' quitada del pool, PERO {(!serviceDeleted ? "el service Windows quedo zombie (sc delete manual)" : "el state dir no se limpio")}. Ver auditSteps + logs server.",
                correlationId = cid,
                auditSteps
            });
        }
        catch (System.Exception ex)
        {
            _logger.LogError(ex, "[BridgePoolAdmin][{Cid}] RemoveEmpresa fallo (DbName='{Db}')", cid, req?.DbName ?? "?");
            return Ok(new { ok = false, error = "Error quitando empresa (ver logs server)", correlationId = cid, auditSteps });
        }
    }

    /// <summary>
    /// Canonicaliza root+subdir y verifica que el path resolved cae
    /// dentro del root (defensa contra path traversal por subdir con "..\..\..\..\Windows\...").
    /// </summary>
    private static bool TryCanonicalizeUnderRoot(string root, string subdir, out string canonical)
    {
        canonical = "";
        try
        {
            // Path.Combine returns subdir unchanged when it is rooted, and GetFullPath resolves
            // any ".." segments, so the prefix test runs on the path that would actually be
            // deleted.
            var combined = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, subdir));
            var rootFull = System.IO.Path.GetFullPath(root);
            // The trailing separator stops a sibling from passing as a child: with root
            // "...\state", "...\state2\x" would match a bare prefix test but does not match
            // "...\state\". It also means subdir "." resolves to the root itself, which lacks the
            // separator and is refused, so the root is never returned.
            if (!rootFull.EndsWith(System.IO.Path.DirectorySeparatorChar)) rootFull += System.IO.Path.DirectorySeparatorChar;
            if (!combined.StartsWith(rootFull, System.StringComparison.OrdinalIgnoreCase))
                return false;
            canonical = combined;
            return true;
        }
        catch { return false; }
    }

    public class AddEmpresaRequest
    {
        public string DbName { get; set; }
        public string? EmpresaId { get; set; }
        public string? DisplayName { get; set; }
        public string? Rfc { get; set; }
        public string DataSource { get; set; }
        public int? Port { get; set; }
        // OPCIONAL: si caller provee creds (wizard mode), se usan SOLO para invocar TryInstall local.
        // NO se persisten.
        public string? SqlUser { get; set; }
        public string? SqlPassword { get; set; }
    }

    public class RemoveEmpresaRequest
    {
        public string DbName { get; set; }
        /// <summary>
        /// Both flags default to true when they are omitted from the JSON body.
        /// </summary>
        public bool AlsoDeleteStateDir { get; set; } = true;
        public bool ForceKillProcess { get; set; } = true;
    }
}
