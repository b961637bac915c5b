using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using DbUp;
using Dapper;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

// The module copy (Modulos/Plataforma/Controllers/SystemController) serves these routes.
[NonController]
[Route("api/system")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class SystemController : ControllerBase
{
    private readonly IEmpresaDiscoveryService _discovery;
    private readonly BridgeHttpClientFactory  _bridgeFactory;
    private readonly IConfiguration           _config;
    private readonly ILogger<SystemController> _logger;
    private readonly SchemaCacheService        _schemaCache;

    public SystemController(
        IEmpresaDiscoveryService   discovery,
        BridgeHttpClientFactory    bridgeFactory,
        IConfiguration             config,
        ILogger<SystemController>  logger,
        SchemaCacheService         schemaCache)
    {
        _discovery     = discovery;
        _bridgeFactory = bridgeFactory;
        _config        = config;
        _logger        = logger;
        _schemaCache = schemaCache;
    }

    /// <summary>
    /// Cambia la empresa ACTIVA de esta sesión del usuario autenticado.
    /// Setea la cookie ECP_Empresa con la empresa elegida del pool.
    /// </summary>
    [HttpPost("empresa/select")]
    public IActionResult SelectEmpresaPool(
        [FromBody] SelectEmpresaPoolRequest req,
        [FromServices] BridgePoolRegistry registry)
    {
        if (req == null || string.IsNullOrWhiteSpace(req.EmpresaId))
            return BadRequest(new { success = false, mensaje = "empresaId requerido" });

        // The id is checked against the pool before the cookie is set, so the cookie only ever
        // holds an id the registry knew at selection time.
        if (!registry.Contains(req.EmpresaId))
        {
            return BadRequest(new
            {
                success = false,
                mensaje = $"empresaId '{req.EmpresaId}' no esta en el pool. Disponibles: {string.Join(", ", registry.GetAll().Select(e => e.EmpresaId))}"
            });
        }

        var endpoint = registry.Resolve(req.EmpresaId);
        var user = User?.Identity?.Name ?? "(anonymous)";

        Response.Cookies.Append(
            "ECP_Empresa",
            req.EmpresaId,
            new CookieOptions
            {
                HttpOnly = true,
                Secure = Request.IsHttps,
                SameSite = SameSiteMode.Strict,
                Expires = DateTimeOffset.UtcNow.AddHours(8),
                IsEssential = true,
                Path = "/",
            });

        _logger.LogInformation(
            "[BridgePool] User {User} selected empresa {EmpresaId} (Bridge port {Port})",
            user, endpoint.EmpresaId, endpoint.Port);

        return Ok(new
        {
            success = true,
            empresaId = endpoint.EmpresaId,
            displayName = endpoint.DisplayName,
            rfc = endpoint.Rfc,
            port = endpoint.Port,
            mensaje = "Empresa activa cambiada para esta sesion. Recarga la pagina.",
        });
    }

    /// <summary>Lista el estado del pool y la empresa activa actual del usuario.</summary>
    [HttpGet("empresa/pool")]
    public IActionResult GetEmpresaPool([FromServices] BridgePoolRegistry registry)
    {
        var current = Middleware.EmpresaCookieMiddlewareExtensions.GetTenantId(HttpContext);
        var all = registry.GetAll().Select(e => new
        {
            e.EmpresaId,
            e.DisplayName,
            e.Rfc,
            e.Port,
            e.IsHealthy,
            isActive = string.Equals(e.EmpresaId, current, StringComparison.OrdinalIgnoreCase),
        }).ToList();

        return Ok(new
        {
            success = true,
            currentEmpresa = current,
            pool = all,
        });
    }

    /// <summary>
    /// Lista empresas BriteVex detectadas en la instancia SQL Server activa.
    /// Sirve al selector de empresa del configurador.
    /// </summary>
    [HttpGet("empresas")]
    public async Task<IActionResult> Listar()
    {
        try
        {
            var list = await _discovery.ListarEmpresasAsync(false, HttpContext.RequestAborted);
            return Ok(new { success = true, total = list.Count, empresas = list });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[SystemController] Error listando empresas");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>Invalida el cache y re-ejecuta discovery contra SQL.</summary>
    [HttpPost("empresas/refresh")]
    public async Task<IActionResult> Refresh()
    {
        try
        {
            // The cache is cleared before the listing call so this request always re-queries SQL
            // instead of returning the previous result.
            _discovery.InvalidateCache();
            var list = await _discovery.ListarEmpresasAsync(true, HttpContext.RequestAborted);
            return Ok(new { success = true, refreshed = true, total = list.Count, empresas = list });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[SystemController] Error refrescando empresas");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Devuelve el nombre de la empresa activa (orgBusinessEntity.OfficialName) leído del SQL configurado.
    /// El JS de cotizaciones y otros módulos usan este endpoint para mostrar la leyenda "Cotización Comercial · {EMPRESA}".
    /// </summary>
    [HttpGet("empresa-activa")]
    public async Task<IActionResult> GetEmpresaActiva([FromServices] ICompanyContext companyCtx)
    {
        try
        {
            using var db = new Microsoft.Data.SqlClient.SqlConnection(companyCtx.ConnectionString);

            // The first row flagged IsOwned supplies the name. With no such row, or a NULL name,
            // the fallback below is returned.
            var nombreEmpresa = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");

            // Auto-Repair Logo: Copiar logo empresa a wwwroot si no existe
            try {
                var webRoot = Path.Combine(AppContext.BaseDirectory, "wwwroot");
                var logoPath = Path.Combine(webRoot, "img", "logo_empresa.png");
                
                // The copy happens at most once: when the target file exists nothing is read.
                // File.Copy is told not to overwrite, so a file appearing in between throws and is
                // only logged.
                if (!System.IO.File.Exists(logoPath)) {
                    var logoAgente = await db.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 LogoEmpresa FROM orgBusinessEntityCFD WITH(NOLOCK) WHERE LogoEmpresa IS NOT NULL AND LogoEmpresa <> ''");
                    
                    // The stored value is used as a file path on this machine, so a path that
                    // exists only on another host is silently skipped.
                    if (!string.IsNullOrEmpty(logoAgente) && System.IO.File.Exists(logoAgente)) {
                        Directory.CreateDirectory(Path.GetDirectoryName(logoPath)!);
                        System.IO.File.Copy(logoAgente, logoPath, false);
                    }
                }
            } catch (Exception exLogo) {
                _logger.LogWarning(exLogo, "Error silenciado auto-copiando logo");
            }

            return Ok(new { empresa = nombreEmpresa ?? "SISTEMA ZALSAZO" });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { error = ex.Message });
        }
    }


    // ────────────────────────────────────────────────────────────
    // POST /api/system/switch-empresa
    // ────────────────────────────────────────────────────────────
    //   Este endpoint ejecuta el switch de manera coordinada:
    //     1. Llama al endpoint admin/switch-empresa del bridge.
    //     2. Si el bridge OK, re-encripta el ConnectionString en el archivo
    //        appsettings.Persistent.json del Portal y recarga el IConfiguration.
    //        Si el portal no logra persistir, revierte el bridge a la BD previa.
    //     3. Invalida cache de discovery + SchemaCache.
    // ────────────────────────────────────────────────────────────
    // Semáforo estático: solo 1 switch a la vez. Segundo intento → 409 inmediato.
    private static readonly SemaphoreSlim _switchEmpresaSem = new(1, 1);

    [HttpPost("switch-empresa")]
    public async Task<IActionResult> SwitchEmpresa([FromBody] SwitchEmpresaRequest req)
    {
        if (req is null || string.IsNullOrWhiteSpace(req.DbName))
            return BadRequest(new { success = false, code = "BAD_REQUEST", message = "dbName es requerido" });

        // Rechazar switch concurrente — solo 1 a la vez.
        if (!await _switchEmpresaSem.WaitAsync(0, HttpContext.RequestAborted))
        {
            return StatusCode(409, new
            {
                success = false,
                code    = "SWITCH_IN_PROGRESS",
                message = "Otro switch de empresa está en progreso. Espere unos segundos y reintente.",
            });
        }
        try
        {
        // The caller identity falls back from the identity name to the email claim, then the
        // name-identifier claim, for logging and for the bridge's switchedBy field.
        var switchedBy = User?.Identity?.Name
            ?? User?.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress")?.Value
            ?? User?.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier")?.Value
            ?? "anonymous";

        // Validar contra el discovery actual: no aceptamos un DbName arbitrario sin verificar
        // que exista como BD BriteVex en el SQL Server. Salvaguarda contra typos.
        var empresas = await _discovery.ListarEmpresasAsync(false, HttpContext.RequestAborted);
        // DbName matches without regard to case. An empty DataSource accepts the database on any
        // discovered server; a given DataSource must also match that entry's server.
        var existe = empresas.Exists(e =>
            string.Equals(e.DbName, req.DbName, StringComparison.OrdinalIgnoreCase) &&
            (string.IsNullOrEmpty(req.DataSource) ||
             string.Equals(e.DataSource, req.DataSource, StringComparison.OrdinalIgnoreCase)));

        if (!existe)
        {
            return BadRequest(new
            {
                success = false,
                code    = "EMPRESA_NOT_FOUND",
                message = $"La empresa '{req.DbName}' no existe en el SQL Server o no es una BD BriteVex válida.",
            });
        }

        // ── Paso 1: llamar al bridge ───────────────────────────
        // Snapshot de la BD previa: si el bridge cambia pero el portal no logra persistir
        // la nueva conexión, revertimos el bridge a esta BD para
        // que bridge y portal queden coherentes (evita split-brain operacional).
        string? oldDbName = null;
        string? oldDataSource = null;
        // This snapshot must be read before ActualizarConexionPortal rewrites and reloads the
        // configuration, because afterwards the same key returns the new database. If it fails,
        // oldDbName stays null and a later persist failure can only end in SPLIT_BRAIN.
        try
        {
            var currentConnStr = _config.GetSecureConnectionString("ConexionZALSAZO");
            if (!string.IsNullOrEmpty(currentConnStr))
            {
                var oldCsb = new SqlConnectionStringBuilder(currentConnStr);
                oldDbName = oldCsb.InitialCatalog;
                oldDataSource = oldCsb.DataSource;
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[SystemController] No se pudo capturar empresa previa — rollback no disponible si portal falla");
        }

        using var http = _bridgeFactory.Create();
        // This timeout also covers the rollback call, which reuses this client. An expiry surfaces
        // as TaskCanceledException and maps to 504 below.
        http.Timeout = TimeSpan.FromSeconds(60);

        var body = JsonSerializer.Serialize(new
        {
            dbName     = req.DbName,
            dataSource = req.DataSource,
            switchedBy = switchedBy,
            skipReset  = true, // Carga en caliente sin matar SI
        });

        using var content = new StringContent(body, Encoding.UTF8, "application/json");
        _logger.LogInformation("[SystemController] Switch '{old}' → '{new}' por {user}",
            oldDbName ?? "?", req.DbName, switchedBy);

        var bridgeResp = await http.PostAsync("admin/switch-empresa", content, HttpContext.RequestAborted);
        var bridgeBody = await bridgeResp.Content.ReadAsStringAsync(HttpContext.RequestAborted);

        // ── Paso 2: si bridge OK, actualizar IConfiguration del portal ──
        if (bridgeResp.IsSuccessStatusCode)
        {
            try
            {
                // Only exceptions thrown here trigger the bridge rollback: write permission, an
                // unparsable file, or encryption. DbUp errors are caught inside and never reach
                // this catch.
                ActualizarConexionPortal(req.DbName, req.DataSource);
                _logger.LogInformation("[SystemController] ConexionZALSAZO actualizada a '{db}'", req.DbName);

                // Provisión del esquema ECP en la nueva empresa: el switch se hace
                // en caliente, así que la provisión de arranque no se vuelve a ejecutar.
                try
                {
                    // The catalog and server are set again here, not taken from the reloaded
                    // value, because the reload only happens when the configuration is an
                    // IConfigurationRoot.
                    var csbEcp = new SqlConnectionStringBuilder(_config.GetSecureConnectionString("ConexionZALSAZO"));
                    csbEcp.InitialCatalog = req.DbName;
                    if (!string.IsNullOrEmpty(req.DataSource)) csbEcp.DataSource = req.DataSource;
                    var ecpSteps = EcpSchemaInstaller.Install(csbEcp.ConnectionString);
                    _logger.LogInformation("[SystemController] Esquema ECP provisionado en '{db}' ({n} paso(s))", req.DbName, ecpSteps.Count);
                }
                catch (Exception exEcp)
                {
                    _logger.LogError(exEcp, "[SystemController] No se pudo provisionar el esquema ECP en '{db}' — reinicie el portal para reintentar", req.DbName);
                }
            }
            catch (Exception exConn)
            {
                _logger.LogError(exConn, "[SystemController] Portal Save FAILED — iniciando rollback bridge a '{old}'", oldDbName ?? "?");

                // Rollback del bridge: re-switch a la BD previa con el MISMO contrato del bridge.
                // Si el rollback también falla, logueamos Critical (operador debe intervenir) pero
                // devolvemos 500 con detalle para que el UI sepa que la conexión final NO es la esperada.
                if (string.IsNullOrEmpty(oldDbName))
                {
                    _logger.LogCritical("[SystemController] SPLIT-BRAIN: bridge en '{new}', portal NO persistió, oldDbName desconocido → recuperar manualmente", req.DbName);
                    return StatusCode(500, new
                    {
                        success = false,
                        code    = "SPLIT_BRAIN",
                        message = "El bridge cambió pero el portal no pudo persistir y la empresa previa es desconocida. Intervenir manualmente.",
                        detail  = exConn.Message,
                    });
                }

                try
                {
                    // This payload carries no skipReset, so the bridge applies whatever it does
                    // when the field is absent.
                    var rollbackBody = JsonSerializer.Serialize(new
                    {
                        dbName     = oldDbName,
                        dataSource = oldDataSource,
                        switchedBy = switchedBy + " (auto-rollback)",
                    });
                    using var revertContent = new StringContent(rollbackBody, Encoding.UTF8, "application/json");
                    // It shares the request's cancellation token. If the caller has disconnected,
                    // the rollback can be cancelled, which lands in the catch below as
                    // SPLIT_BRAIN.
                    var revertResp = await http.PostAsync("admin/switch-empresa", revertContent, HttpContext.RequestAborted);
                    if (revertResp.IsSuccessStatusCode)
                    {
                        _logger.LogInformation("[SystemController] Rollback bridge a '{old}' OK — estado consistente", oldDbName);
                        // Even a successful rollback returns 500, because the requested company is
                        // not active. Caches are not invalidated since nothing changed overall.
                        return StatusCode(500, new
                        {
                            success = false,
                            code    = "PORTAL_PERSIST_FAILED",
                            message = $"El portal no pudo persistir la conexión a '{req.DbName}'. Bridge revertido a '{oldDbName}'. Verifique permisos en ProgramData y reintente.",
                            detail  = exConn.Message,
                        });
                    }
                    else
                    {
                        var revertBody = await revertResp.Content.ReadAsStringAsync(HttpContext.RequestAborted);
                        _logger.LogCritical("[SystemController] SPLIT-BRAIN: bridge en '{new}', rollback HTTP {sc} falló: {body}",
                            req.DbName, (int)revertResp.StatusCode, revertBody);
                        return StatusCode(500, new
                        {
                            success = false,
                            code    = "SPLIT_BRAIN",
                            message = $"El bridge quedó en '{req.DbName}' pero el portal no persistió y el rollback al bridge falló. Intervenir manualmente.",
                            detail  = exConn.Message,
                        });
                    }
                }
                catch (Exception exRollback)
                {
                    _logger.LogCritical(exRollback, "[SystemController] SPLIT-BRAIN: bridge en '{new}', rollback throw — recuperar manualmente", req.DbName);
                    return StatusCode(500, new
                    {
                        success = false,
                        code    = "SPLIT_BRAIN",
                        message = $"El bridge quedó en '{req.DbName}' pero el portal no persistió y el rollback lanzó excepción. Intervenir manualmente.",
                        detail  = exConn.Message,
                    });
                }
            }

            _discovery.InvalidateCache();
            _schemaCache?.InvalidateAll();
            _logger.LogInformation("[SystemController] Switch a '{db}' OK (Bridge + Portal coherentes)", req.DbName);
        }
        else
        {
            _logger.LogWarning("[SystemController] Switch a '{db}' falló en bridge HTTP {sc}: {body}",
                req.DbName, (int)bridgeResp.StatusCode, bridgeBody);
        }

        // Propagar el cuerpo + status del bridge al cliente
        Response.StatusCode  = (int)bridgeResp.StatusCode;
        Response.ContentType = "application/json";
        await Response.WriteAsync(bridgeBody, HttpContext.RequestAborted);
        return new EmptyResult();
        }
        catch (HttpRequestException httpEx)
        {
            _logger.LogError(httpEx, "[SystemController] Bridge inalcanzable durante switch");
            return StatusCode(503, new
            {
                success = false,
                code    = "BRIDGE_UNREACHABLE",
                message = "Bridge inalcanzable: " + httpEx.Message,
            });
        }
        catch (TaskCanceledException)
        {
            _logger.LogError("[SystemController] Timeout esperando al bridge durante switch");
            return StatusCode(504, new
            {
                success = false,
                code    = "BRIDGE_TIMEOUT",
                message = "Timeout esperando al bridge — verificar consola del servicio EnlaceComercialPro_SDK",
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[SystemController] Error inesperado en switch");
            return StatusCode(500, new { success = false, code = "UNEXPECTED", message = ex.Message });
        }
        finally
        {
            // This is reached only after the slot was acquired, because every earlier exit returns
            // before the try.
            _switchEmpresaSem.Release();
        }
    }

    /// <summary>
    /// Re-encripta la cadena de conexión y la persiste en el appsettings.Persistent.json
    /// que el Portal sí puede escribir (no el del servicio LocalSystem).
    /// Recarga también el IConfiguration en memoria para que las próximas queries
    /// vayan a la nueva BD sin reiniciar el portal.
    /// </summary>
    private void ActualizarConexionPortal(string nuevoDbName, string? nuevoDataSource)
    {
        var currentConn = _config.GetSecureConnectionString("ConexionZALSAZO");

        // Clonar la ConnectionString actual cambiando solo InitialCatalog.
        string nuevaConn;
        if (string.IsNullOrEmpty(currentConn))
        {
            // Caso edge: no hay conexión configurada en portal → armar desde cero.
            // El bridge SÍ tiene la suya, así que esto solo pasa si el portal
            // nuca llegó a persistir su propia ConexionZALSAZO.
            nuevaConn = new SqlConnectionStringBuilder
            {
                DataSource     = nuevoDataSource ?? "localhost",
                InitialCatalog = nuevoDbName,
                UserID         = "sa",
                Password       = "",
                TrustServerCertificate = true,
                ConnectTimeout = 15,
            }.ConnectionString;
        }
        else
        {
            // This keeps credentials and every other option from the current string. Only the
            // catalog changes, plus the server when a non-empty one is given.
            var csbNueva = new SqlConnectionStringBuilder(currentConn)
            {
                InitialCatalog = nuevoDbName,
            };
            if (!string.IsNullOrEmpty(nuevoDataSource))
                csbNueva.DataSource = nuevoDataSource;
            nuevaConn = csbNueva.ConnectionString;
        }

        // Escribir en appsettings.Persistent.json — ruta que solo el Portal
        // (no el servicio) sí puede escribir. %ProgramData% admite escritura
        // del usuario que ejecuta el portal (típicamente el admin local).
        var persistentPath = GetPersistentConfigPath();
        var persistentDir = Path.GetDirectoryName(persistentPath)!;
        if (!Directory.Exists(persistentDir))
            Directory.CreateDirectory(persistentDir);

        JsonObject root;
        if (System.IO.File.Exists(persistentPath))
        {
            var existing = System.IO.File.ReadAllText(persistentPath, Encoding.UTF8);
            // An existing file is merged so other keys survive the rewrite. A literal null root
            // becomes an empty object. Content that is not a JSON object, or is not JSON at all,
            // throws and ends in the bridge rollback.
            root = JsonNode.Parse(existing)?.AsObject() ?? new JsonObject();
        }
        else
        {
            root = new JsonObject();
        }

        // Estructura esperada: { "ConnectionStrings": { "ConexionZALSAZO": "encrypted..." } }
        if (root["ConnectionStrings"] == null)
            root["ConnectionStrings"] = new JsonObject();
        // Only this one key is replaced, and the stored value is the encrypted form, never the
        // plain connection string.
        root["ConnectionStrings"]!["ConexionZALSAZO"] = SecureConfigService.Encrypt(nuevaConn);

        try
        {
            System.IO.File.WriteAllText(
                persistentPath,
                root.ToJsonString(new JsonSerializerOptions { WriteIndented = true }),
                Encoding.UTF8);
        }
        catch (UnauthorizedAccessException ex)
        {
            throw new InvalidOperationException(
                $"Sin permiso para escribir '{persistentPath}'. " +
                $"El archivo fue creado bajo otro contexto (probablemente el servicio LocalSystem) " +
                $"con ACLs restrictivas. Repare manualmente como administrador:\n" +
                $"  icacls \"{persistentPath}\" /grant \"*S-1-5-32-545:(M)\"\n" +
                $"(SID *S-1-5-32-545 = BUILTIN\\Users, independiente del idioma del SO). " +
                $"Luego reintente el switch de empresa.", ex);
        }

        // Recargar el IConfiguration en memoria para no requerir restart del portal.
        // ConfigurationRoot implementa IConfigurationRoot.Reload().
        if (_config is IConfigurationRoot root2)
        {
            // Reload re-reads every provider, so the next GetSecureConnectionString call in this
            // process returns the new database.
            root2.Reload();
            _logger.LogInformation("[SystemController] IConfiguration recargada con nueva ConexionZALSAZO → {db}", nuevoDbName);
        }

        // Migrations run after the file is written and reloaded. Their failure is only logged, so
        // a half-migrated database does not undo an already persisted switch.
        try
        {
            var upgrader = DeployChanges.To
                .SqlDatabase(nuevaConn)
                .WithScriptsEmbeddedInAssembly(System.Reflection.Assembly.GetExecutingAssembly())
                .WithVariablesDisabled() 
                .LogToConsole()
                .Build();

            var result2 = upgrader.PerformUpgrade();

            if (result2.Successful)
                _logger.LogInformation("[DbUp] Migraciones ejecutadas en la nueva empresa exitosamente.");
            else
                _logger.LogWarning($"[DbUp] Error en migracion post-switch: {result2.Error.Message}");
        }
        catch (Exception exDbUp)
        {
            _logger.LogError(exDbUp, "[DbUp] Excepcion critica intentando migrar nueva BD.");
        }
    }

    /// <summary>
    /// Portal escribe en %ProgramData%\EnlaceComercialPro_Data\config\.
    /// </summary>
    private static string GetPersistentConfigPath()
    {
        // On Windows this is the machine-wide ProgramData folder, shared by all users rather than
        // per user.
        var progData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        var dataDir = Path.Combine(progData, "EnlaceComercialPro_Data");
        var configDir = Path.Combine(dataDir, "config");
        return Path.Combine(configDir, "appsettings.Persistent.json");
    }

    public class SwitchEmpresaRequest
    {
        public string? DbName { get; set; }
        public string? DataSource { get; set; }
    }

    public class SelectEmpresaPoolRequest
    {
        public string? EmpresaId { get; set; }
    }
}
