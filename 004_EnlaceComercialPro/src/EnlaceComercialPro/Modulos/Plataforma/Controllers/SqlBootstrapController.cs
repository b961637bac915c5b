/*
 * Exposes administrator endpoints that run SqlBootstrapService against the connection string held
 * in configuration. The status endpoint only reports what that string contains and whether the
 * caller may make changes. The test-sa and execute endpoints both require the sa password first.
 * They then go through Candado, which applies the role and same-machine rules, resolves the target
 * SQL instance and writes it back into the request before the service sees it. Execute logs each
 * validation and step of the returned report.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Roles = EnlaceComercialPro.AppConstants.Roles;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// API de bootstrap SQL — sustituye a los scripts sqlcmd.
/// Solo accesible por usuarios con rol Administrador.
/// </summary>
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[Route("api/admin/sql-bootstrap")]
[ApiController]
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

    /// <summary>
    /// A missing setting becomes an empty string, so this never returns null.
    /// </summary>
    private string ConexionActual() => _config["ConnectionStrings:Cadena"] ?? "";

    // Solo rol Admin y únicamente cuando la petición se hace desde este mismo equipo.
    private (string titulo, string detalle)? MotivoNoPuede()
    {
        // A null result means the caller may proceed. The role check runs before the same-machine
        // check, so a non-Admin caller always gets the role message. Both GetStatus and Candado
        // depend on this null-or-reason contract.
        if (!User.IsInRole(Roles.Admin))
        {
            return ("Operación restringida",
                $"Este cambio requiere el rol Admin o SuperAdmin (cuenta actual: '{User.Identity?.Name}').");
        }

        return PeticionLocal.MotivoNoEsEnEstePc(HttpContext);
    }

    /// <summary>GET /api/admin/sql-bootstrap/status — estado actual de la conexión SQL.</summary>
    [HttpGet("status")]
    public IActionResult GetStatus()
    {
        var cs = ConexionActual();
        // GetStatus never refuses the request. It reports the outcome as puedeCambiar and motivo
        // instead.
        var motivo = MotivoNoPuede();
        var cadena = new SqlConnectionStringBuilder(cs);
        return Ok(new
        {
            saDetected = string.Equals(cadena.UserID, "sa", StringComparison.OrdinalIgnoreCase),
            integrada = cadena.IntegratedSecurity,
            rotatedAt = _config["EcpAppLogin:SuggestedName"],
            canPurgeAfter = !string.IsNullOrWhiteSpace(_config["EcpAppLogin:SuggestedPassword"]),
            backupExists = !string.IsNullOrWhiteSpace(_config["EcpAppLogin:DefaultLocation"]),
            currentLogin = cadena.UserID,
            currentServer = cadena.DataSource,
            currentDatabase = cadena.InitialCatalog,
            puedeCambiar = !motivo.HasValue,
            motivo = motivo?.detalle
        });
    }

    /// <summary>
    /// Returns null to let the request continue, or a finished response to send back: 403 when the
    /// caller is not allowed, or 400 when instance resolution fails. On success it also changes req
    /// as a side effect.
    /// </summary>
    private IActionResult? Candado(BootstrapRequest req, bool esTest)
    {
        var motivo = MotivoNoPuede();
        if (motivo is { } bloqueo)
            return StatusCode(403, new { ok = false, success = false, code = bloqueo.titulo, error = bloqueo.detalle });

        var servidorActual = new SqlConnectionStringBuilder(ConexionActual()).DataSource;
        // Compares the requested instance with the server in the configured connection string. It
        // yields either an error pair of code and message, or the instance to use.
        var (error, instancia) = PeticionLocal.ResolverInstanciaSql(req.ServerInstance, servidorActual, PeticionLocal.MismaInstanciaSql);
        if (error is { } fallo)
        {
            // Only a mismatched instance is logged. Other resolution errors are returned without a
            // log entry.
            if (string.Equals(fallo.Item1, "INSTANCIA_DISTINTA", StringComparison.Ordinal))
            {
                _logger.LogWarning("[SqlBootstrap] {Accion} bloqueado: instancia distinta solicitada por {User}.",
                    esTest ? "test-sa" : "execute", User?.Identity?.Name);
            }
            return BadRequest(new { ok = false, success = false, code = fallo.Item1, error = fallo.Item2 });
        }

        // The service then works on the resolved instance, not on the value the client sent.
        req.ServerInstance = instancia;
        return null;
    }

    /// <summary>POST /api/admin/sql-bootstrap/test-sa — prueba la conexión sa sin cambiar nada.</summary>
    [HttpPost("test-sa")]
    public async Task<IActionResult> TestSa([FromBody] BootstrapRequest req)
    {
        // This check runs before Candado, so a request with no password gets 400 even if the
        // caller lacks the role.
        if (string.IsNullOrEmpty(req?.SaPassword))
            return BadRequest(new { ok = false, error = "Se requiere la contraseña de 'sa'." });

        // A var pattern always matches, so the null test is what decides.
        if (Candado(req, esTest: true) is var bloqueo && bloqueo is not null)
            return bloqueo;

        try
        {
            // req is non-null here, because a null req would have failed the password check.
            await _service.TestSaConnectionAsync(req!);
            _logger.LogInformation("[SqlBootstrap] Test sa OK desde {User}.", User.Identity?.Name);
            return Ok(new { ok = true, message = "Conexión sa verificada correctamente." });
        }
        catch (Exception ex)
        {
            _logger.LogWarning("[SqlBootstrap] Test sa falló: {Msg}", ex.Message);
            // Connection failures still return 200 with ok false. The exception message goes only
            // to the log.
            return Ok(new { ok = false, error = "No se pudo conectar con 'sa'. Verifica que SQL Server esté iniciado y las credenciales sean correctas." });
        }
    }

    /// <summary>POST /api/admin/sql-bootstrap/execute — ejecuta el CC_EJECUTAR completo con reporte.</summary>
    [HttpPost("execute")]
    public async Task<IActionResult> Execute([FromBody] BootstrapRequest req)
    {
        if (string.IsNullOrEmpty(req?.SaPassword))
            return BadRequest(new { success = false, error = "Se requiere la contraseña de 'sa'." });

        if (Candado(req, esTest: false) is var bloqueo && bloqueo is not null)
            return bloqueo;

        _logger.LogInformation("[SqlBootstrap] Ejecución iniciada por '{User}'. EccWorker={Worker}", User?.Identity?.Name, req.EcpAppLoginName ?? "(sugerido)");

        var result = await _service.ExecuteBootstrapAsync(req!);

        _logger.LogInformation("[SqlBootstrap] Resultado: Success={S}, EccWorker={Worker}, Validations={V}",
            result.Success, result.EcpAppLogin, result.Validations?.Count ?? 0);

        if (result.Validations != null)
        {
            foreach (var v in result.Validations)
            {
                if (v.Passed) _logger.LogInformation("[SqlBootstrap]   OK  - {Name}", v.Name);
                else _logger.LogError("[SqlBootstrap]   ERR - {Name}: {Error}", v.Name, v.Error);
            }
        }
        if (result.Steps != null)
        {
            foreach (var s in result.Steps)
                _logger.LogInformation("[SqlBootstrap]   {Step}", s);
        }

        // A failed run returns 207 with the same report, so the client can still read the steps
        // and validations.
        return result.Success ? Ok(result) : StatusCode(207, result);
    }
}
