using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Wrapper REST del <see cref="SqlBootstrapService"/>.
    ///
    /// Endpoints (solo Administrador autenticado):
    ///   GET  /api/admin/sql-bootstrap/status      → estado del login ECP (existe? cuándo se rotó? ventana?)
    ///   POST /api/admin/sql-bootstrap/test-sa     → verifica conexión SA con la clave que el usuario proporciona
    ///   POST /api/admin/sql-bootstrap/execute     → ejecuta bootstrap completo (idempotente). Body: BootstrapRequest
    ///
    /// Auth: rol Administrador. SA password nunca se persiste; corre en RAM solo
    /// durante la llamada.
    /// </summary>
    [ApiController]
    [Route("api/admin/sql-bootstrap")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class SqlBootstrapController : ControllerBase
    {
        private readonly ILogger<SqlBootstrapController> _logger;
        private readonly IConfiguration _config;
        private readonly SqlBootstrapService _service;

        public SqlBootstrapController(
            ILogger<SqlBootstrapController> logger,
            IConfiguration config,
            SqlBootstrapService service)
        {
            _logger = logger;
            _config = config;
            _service = service;
        }

        // GET /status devuelve metadata del login actual de la conexión
        // (LoginName, Server, Database) así la UI pre-llena "Tu login actual" y "Login y BD" sin
        // requerir al admin re-tipear lo que ya está en la conexión.
        [HttpGet("status")]
        public IActionResult GetStatus()
        {
            // The setting holds the connection string encrypted. All the checks and extractions
            // below read only the decrypted text.
            string enc = _config["ConnectionStrings:ConexionIBC"] ?? "";
            string plain = SecureConfigService.Decrypt(enc);
            // Heurística: si todavía contiene "User ID=sa;" el bootstrap no se completó (o se
            // archivó de forma descuidada). Esto NO prueba caducidad — sólo da señal visual.
            bool saActive = plain.IndexOf("User ID=sa;",  StringComparison.OrdinalIgnoreCase) >= 0
                        || plain.IndexOf("User Id=sa;",  StringComparison.OrdinalIgnoreCase) >= 0
                        || plain.IndexOf("UID=sa;",      StringComparison.OrdinalIgnoreCase) >= 0;
            // Both values pass through as raw strings without parsing. An absent key comes back as
            // null in the JSON.
            string rotatedAt = _config["EcpSqlBootstrap:RotatedAt"];
            string canPurgeAfter = _config["EcpSqlBootstrap:RotationCanPurgeAfter"];
            // Only whether the backup exists is reported. Its value never leaves the server.
            bool hasBackup = !string.IsNullOrEmpty(_config["ConnectionStrings:ConexionIBC_Backup"]);

            // Extraer info no sensible de la conexión para autollenar la UI
            string loginName = ExtractLoginName(plain);
            string server    = ExtractServer(plain);
            string database  = ExtractDatabase(plain);

            return Ok(new
            {
                saAccountActive  = saActive,
                rotatedAt,
                canPurgeAfter,
                hasBackup,
                currentLoginName = loginName,
                currentServer    = server,
                currentDatabase  = database,
            });
        }

        /// <summary>
        /// Verifica que la clave de SA proporcionada por el usuario es válida.
        /// Body: { "saPassword": "..." } — rest del BootstrapRequest se ignora.
        /// </summary>
        [HttpPost("test-sa")]
        public async Task<IActionResult> TestSa([FromBody] BootstrapRequest req)
        {
            // A null body and a blank password are both rejected with 400 before the service is
            // called.
            if (string.IsNullOrWhiteSpace(req?.SaPassword))
                return BadRequest(new { success = false, error = "saPassword requerido" });
            try
            {
                await _service.TestSaConnectionAsync(req);
                _logger.LogInformation("[SqlBootstrap] Test SA OK por usuario {User}", User?.Identity?.Name);
                return Ok(new { success = true, message = "Conexion con SA exitosa." });
            }
            catch (Exception ex)
            {
                _logger.LogWarning("[SqlBootstrap] Test SA FAIL: {Msg}", ex.Message);
                // A failed test still answers 200 with success=false, so the UI reads the error
                // from the body. The exception message is both logged and returned.
                return Ok(new { success = false, error = ex.Message });
            }
        }

        /// <summary>
        /// Ejecuta el bootstrap idempotente. Body: BootstrapRequest completo.
        /// </summary>
        [HttpPost("execute")]
        public async Task<IActionResult> Execute([FromBody] BootstrapRequest req)
        {
            if (string.IsNullOrWhiteSpace(req?.SaPassword))
                return BadRequest(new { success = false, error = "saPassword requerido" });

            // Logged at Warning so each run's start and end stand out. The "ecp_app" fallback
            // affects only the log text; req is passed on unchanged.
            _logger.LogWarning(
                "[SqlBootstrap] EXECUTE iniciado por usuario {User} - bootstrap login {Login}",
                User?.Identity?.Name, req.EcpAppLoginName ?? "ecp_app");

            var result = await _service.ExecuteBootstrapAsync(req);

            _logger.LogWarning(
                "[SqlBootstrap] EXECUTE finalizado - Success={Success}, EcpAppLogin={Login}, Validations={V}",
                result.Success, result.EcpAppLogin, result.Validations?.Count ?? 0);

            // Validations and Steps may be null, so each is checked before iterating.
            if (result.Validations != null)
            {
                foreach (var v in result.Validations)
                    if (v.Passed) _logger.LogInformation("[SqlBootstrap] Validation {Name} = PASS", v.Name);
                    else          _logger.LogError("[SqlBootstrap] Validation {Name} = FAIL: {Error}", v.Name, v.Error);
            }

            if (result.Steps != null)
                foreach (var s in result.Steps)
                    _logger.LogInformation("[SqlBootstrap] Step: {Step}", s);

            // A failed run answers 500 but still carries the full result, so the caller gets the
            // steps and validations.
            return result.Success ? Ok(result) : StatusCode(500, result);
        }

        /// <summary>
        /// Each helper swallows parse errors and returns "". A malformed or empty connection string
        /// then never fails the status call.
        /// </summary>
        private static string ExtractLoginName(string conn)
        {
            try { return new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(conn).UserID; } catch { return ""; }
        }
        private static string ExtractServer(string conn)
        {
            try { return new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(conn).DataSource; } catch { return ""; }
        }
        private static string ExtractDatabase(string conn)
        {
            try { return new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(conn).InitialCatalog; } catch { return ""; }
        }
    }
}
