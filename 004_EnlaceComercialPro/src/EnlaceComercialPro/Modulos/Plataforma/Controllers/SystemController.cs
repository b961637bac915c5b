/*
 * Exposes HTTP endpoints under api/system that let signed-in staff see the company backends held
 * in a BridgePoolRegistry and choose the active one. Both the pool select and the switch-empresa
 * pool path record the choice by writing an HttpOnly cookie whose name and lifetime come from
 * AccessController constants. switch-empresa hands any name not found in the registry to
 * CambioEmpresaFisicoServicio. Admin-only endpoints list discovered companies, and the refresh
 * endpoint clears the discovery cache before listing again. A separate endpoint reads a banner
 * message from the active company's database.
 */
using EnlaceComercialPro.Middleware;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

[Route("api/system")]
[ApiController]
[Authorize]
public class SystemController : ControllerBase
{
    private readonly IEmpresaDiscoveryService _discovery;
    private readonly ILogger<SystemController> _logger;

    public SystemController(IEmpresaDiscoveryService discovery, ILogger<SystemController> logger)
    {
        _discovery = discovery;
        _logger = logger;
    }

    /// <summary>
    /// Any of the three role names counts as admin, matching the role lists on the admin-only
    /// endpoints below.
    /// </summary>
    private bool EsAdmin =>
        User.IsInRole("SuperAdmin") ||
        User.IsInRole("Admin") ||
        User.IsInRole("Administrador");

    /// <summary>
    /// Secure follows Request.IsHttps, so over plain HTTP the cookie is written without the Secure
    /// flag. Expiry is HORAS_COOKIE_EMPRESA hours after the current UTC time.
    /// </summary>
    private void PonerCookieEmpresa(string empresaId)
    {
        Response.Cookies.Append(AccessController.NOMBRE_COOKIE_EMPRESA, empresaId, new CookieOptions
        {
            HttpOnly = true,
            Secure = Request.IsHttps,
            SameSite = SameSiteMode.Strict,
            Expires = DateTimeOffset.UtcNow.AddHours(AccessController.HORAS_COOKIE_EMPRESA),
            IsEssential = true,
            Path = "/"
        });
    }

    [Authorize(Policy = "Interno")]
    [HttpPost("empresa/select")]
    public IActionResult SelectEmpresaPool([FromBody] SelectEmpresaPoolRequest req, [FromServices] BridgePoolRegistry registry)
    {
        // A null body or blank id is rejected before any claim or registry lookup.
        if (req == null || string.IsNullOrWhiteSpace(req.EmpresaId))
            return BadRequest(new { success = false, error = "EmpresaId requerido" });

        // For non-admins, the requested id must be one of the comma-separated, trimmed entries of
        // the UserEmpresaId claim, compared without regard to case. A missing claim gives no
        // entries, so the request gets 403.
        if (!EsAdmin && !(User.FindFirst("UserEmpresaId")?.Value?.Split(',').Select(x => x.Trim()).Contains(req.EmpresaId, StringComparer.OrdinalIgnoreCase) ?? false))
            return StatusCode(403, new { success = false, error = $"No tienes acceso a la empresa '{req.EmpresaId}'" });

        // Resolve is only reached for ids the registry reports as present.
        if (!registry.Contains(req.EmpresaId))
            return BadRequest(new { success = false, error = $"La empresa '{req.EmpresaId}' no existe en el pool de bridges." });

        var endpoint = registry.Resolve(req.EmpresaId);
        // The cookie is written only after the role, claim and registry checks have all passed.
        PonerCookieEmpresa(req.EmpresaId);
        _logger.LogInformation("Empresa activa cambiada a PLATAFORMA (sin reinicio): {User} -> {Db} (puerto {Port})",
            User?.Identity?.Name ?? "?", endpoint.EmpresaId, endpoint.Port);

        return Ok(new
        {
            success = true,
            empresaId = endpoint.EmpresaId,
            displayName = endpoint.DisplayName,
            rfc = endpoint.Rfc,
            port = endpoint.Port,
            message = "Empresa cambiada."
        });
    }

    [HttpGet("empresa/pool")]
    public IActionResult GetEmpresaPool([FromServices] BridgePoolRegistry registry)
    {
        // The current company is used only to set the isCurrent flag on each entry.
        var current = HttpContext.GetTenantId();

        var todas = registry.GetAll();
        // The claim is split on commas and trimmed, so "A, B" becomes ["A","B"]. A missing claim
        // gives an empty list, which leaves a non-admin with no companies.
        var permitidas = User.FindFirst("UserEmpresaId")?.Value?.Split(',').Select(x => x.Trim()).ToList() ?? new List<string>();

        // Admins see every registry entry. Other users see only entries whose id is in their list,
        // compared without regard to case.
        var empresas = todas
            .Where(e => EsAdmin || permitidas.Contains(e.EmpresaId, StringComparer.OrdinalIgnoreCase))
            .Select(e => new
            {
                empresaId = e.EmpresaId,
                displayName = e.DisplayName,
                rfc = e.Rfc,
                port = e.Port,
                isHealthy = e.IsHealthy,
                isCurrent = string.Equals(e.EmpresaId, current, StringComparison.OrdinalIgnoreCase)
            })
            .ToList();

        return Ok(new { success = true, current, empresas });
    }

    [HttpGet("empresas")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> Listar()
    {
        try
        {
            // Listar passes false here, while Refresh passes true after clearing the cache. The
            // request-abort token lets a client disconnect cancel the call.
            var empresas = await _discovery.ListarEmpresasAsync(false, HttpContext.RequestAborted);
            return Ok(new { success = true, count = empresas.Count, empresas });
        }
        catch (Exception ex)
        {
            // Exception details go only to the log; the client gets a generic 500 body.
            _logger.LogError(ex, "SystemController: error al listar empresas");
            return StatusCode(500, new { success = false, error = "Error interno del servidor." });
        }
    }

    [HttpPost("empresas/refresh")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> Refresh()
    {
        try
        {
            // The cache is invalidated first, then the list is rebuilt with true in a single
            // request.
            _discovery.InvalidateCache();
            var empresas = await _discovery.ListarEmpresasAsync(true, HttpContext.RequestAborted);
            return Ok(new { success = true, refreshed = true, count = empresas.Count, empresas });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "SystemController: error en refresh");
            return StatusCode(500, new { success = false, error = "Error interno del servidor." });
        }
    }

    [HttpGet("empresa-activa")]
    public async Task<IActionResult> GetEmpresaActiva([FromServices] ICompanyContext companyCtx)
    {
        try
        {
            // The connection comes from the company context's connection string and is disposed
            // asynchronously when the method exits.
            await using var conn = new SqlConnection(companyCtx.ConnectionString);

            // If EstadoCuenta does not exist, the method returns 200 with a null name and
            // sinComercial = true and runs no further queries.
            var tieneEstadoCuenta = await DiagnosticoContextoExtensions.ExisteObjetoAsync(conn, "EstadoCuenta");
            if (!tieneEstadoCuenta)
                return Ok(new { nombre = (string?)null, sinComercial = true });

            // Reads the row with the highest IdEstado. A null result is reported as "Sin nombre".
            var mensaje = await DiagnosticoContextoExtensions.ObtenerCampoStringAsync(
                conn,
                "SELECT TOP (1) MensajeBanner FROM dbo.EstadoCuenta ORDER BY IdEstado DESC;");

            // The error-log table check runs after the banner read and before the response is
            // built.
            await DiagnosticoContextoExtensions.EnsureErrorLogTableExistsAsync(conn, _logger);

            return Ok(new { nombre = mensaje ?? "Sin nombre" });
        }
        catch (Exception ex)
        {
            // The failure is recorded against this route, and the client receives a generic 500.
            HttpContext.RegistrarErrorEnvioCodigo(ex, "api/system/empresa-activa", "No se pudo leer el mensaje de estado de cuenta.");
            return StatusCode(500, new { error = "Error interno del servidor." });
        }
    }

    [HttpPost("switch-empresa")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> SwitchEmpresa(
        [FromBody] SwitchEmpresaRequest req,
        [FromServices] BridgePoolRegistry registry,
        [FromServices] CambioEmpresaFisicoServicio fisico)
    {
        try
        {
            if (req == null || string.IsNullOrWhiteSpace(req.DbName))
                return BadRequest(new { success = false, code = "INVALID_REQUEST", error = "Datos inválidos" });

            // RUTA RÁPIDA: empresa ya conectada en el pool
            if (registry.Contains(req.DbName))
            {
                // Unlike SelectEmpresaPool, this path has no per-user claim check, because the
                // endpoint already requires an admin role. The response is tagged mode = "pool".
                var endpoint = registry.Resolve(req.DbName);
                PonerCookieEmpresa(req.DbName);
                _logger.LogInformation("Empresa activa cambiada a ERP (sin reinicio): {Db} (puerto {Port})",
                    req.DbName, endpoint.Port);
                return Ok(new
                {
                    success = true,
                    mode = "pool",
                    empresaId = endpoint.EmpresaId,
                    port = endpoint.Port,
                    message = "Empresa cambiada sin reiniciar. Recargue la página para ver los cambios."
                });
            }

            // On the physical path, a current company is required unless the registry holds
            // exactly one entry. For example, an empty current company with GetAll().Count == 1
            // logs a warning and continues. With 0 or 2 entries, the same case returns 400
            // EMPRESA_HEADER_REQUIRED.
            var empresaRequerida = HttpContext.GetTenantId();

            if (string.IsNullOrWhiteSpace(empresaRequerida) && registry.GetAll().Count == 1)
            {
                _logger.LogWarning(
                    "SystemController: X-Empresa ausente en switch-empresa. Se permite solo porque el pool tiene una sola empresa. User={User}",
                    User?.Identity?.Name ?? "?");
            }
            else if (string.IsNullOrWhiteSpace(empresaRequerida))
            {
                return BadRequest(new
                {
                    success = false,
                    code = "EMPRESA_HEADER_REQUIRED",
                    error = "No se recibió la empresa activa. Recargue la página e intente de nuevo."
                });
            }

            if (!string.IsNullOrWhiteSpace(empresaRequerida))
            {
                _logger.LogDebug("SystemController: switch-empresa validado con empresa {Empresa}", empresaRequerida);
            }

            // The acting user falls back from Identity.Name to the "nombre" claim, then "email",
            // then the literal "Administrador".
            var usuarioCambio = User?.Identity?.Name ?? User?.FindFirst("nombre")?.Value ?? User?.FindFirst("email")?.Value ?? "Administrador";
            // DataSource is passed through unchanged and is not checked here.
            var resultado = await fisico.CambiarAsync(req.DbName, req.DataSource, usuarioCambio, HttpContext.RequestAborted);

            // When the service returns a ready-made JSON string, it is sent as-is with the
            // service's status code and a UTF-8 JSON content type. Otherwise Cuerpo is serialized
            // with status Estado.
            if (resultado.Json is not null)
            {
                return new ContentResult
                {
                    StatusCode = resultado.Estado,
                    Content = resultado.Json,
                    ContentType = "application/json; charset=utf-8"
                };
            }

            return StatusCode(resultado.Estado, resultado.Cuerpo);
        }
        catch (Exception ex)
        {
            // Errors are recorded under the method name, and the client receives a fixed 500
            // message.
            HttpContext.RegistrarErrorEnvioCodigo(ex, "SystemController.SwitchEmpresa");
            return StatusCode(500, new { success = false, error = "No se pudo procesar el cambio de empresa." });
        }
    }
}
