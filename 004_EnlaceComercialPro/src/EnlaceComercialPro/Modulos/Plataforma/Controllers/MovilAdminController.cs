/*
 * Serves the mobile-app admin panel as one page plus JSON endpoints, all limited to the listed
 * roles. The endpoints cover downloading and linking the signed APK, listing app users with agent
 * and device details, toggling mobile access, assigning a sales agent, and listing or revoking
 * devices. Each action hands its work to MovilAdminServicio, often with a ContextoMovilAdmin built
 * per request from the signed-in name, profile id and company. MovilApkMeta reads configuration to
 * decide whether an APK is published. Service results become HTTP responses through Responder, and
 * unexpected exceptions are logged and returned as a 500 with a generic message.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Movil;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Administración del APP MÓVIL: distribución del APK y gestión de usuarios
/// de la app (habilitado + agente + dispositivos). Misma política que el resto: Admin,Administrador,
/// SuperAdmin + antiforgery en mutaciones + 404 discreto + PII hasheada en bitácora.
/// </summary>
[Authorize(Roles = "Admin,Administrador,SuperAdmin")]
public class MovilAdminController : Controller
{
    private readonly MovilAdminServicio _svc;
    private readonly IConfiguration _cfg;
    private readonly ILogger<MovilAdminController> _log;
    public MovilAdminController(MovilAdminServicio svc, IConfiguration cfg, ILogger<MovilAdminController> log)
    {
        _svc = svc; _cfg = cfg; _log = log;
    }

    /// <summary>
    /// Reads the company that earlier pipeline code stored in HttpContext.Items. A missing entry or
    /// a non-string value yields an empty string, so callers never see null.
    /// </summary>
    private string Empresa => HttpContext.Items.TryGetValue("Empresa", out var e) ? e as string ?? "" : "";

    /// <summary>
    /// Built fresh on every call so each service operation carries the current user, profile and
    /// company. An anonymous identity falls back to "—" as the name.
    /// </summary>
    private ContextoMovilAdmin Ctx() => new(User.Identity?.Name ?? "—", HttpContext.Connection.RemoteIpAddress?.ToString() ?? "", Empresa);

    /// <summary>
    /// Logs the exception with the operation name, but the client gets only the fixed message, so
    /// exception details stay out of the response body.
    /// </summary>
    private IActionResult Error500(Exception ex, string op, string msg)
    {
        _log.LogWarning(ex, "MovilAdmin {Op}", op);
        return StatusCode(500, new { ok = false, mensaje = msg });
    }

    /// <summary>
    /// Only status 404 passes through as NotFound. Every other result, failures included, returns
    /// 200 with ok and mensaje, so the page reads the outcome from the body.
    /// </summary>
    private IActionResult Responder(ResultadoMovilAdmin r) =>
        r.Estado == 404 ? NotFound(new { ok = false, mensaje = r.Mensaje }) : Ok(new { ok = r.Ok, mensaje = r.Mensaje });

    [HttpGet("/movil-admin")]
    public IActionResult Index()
        => View("~/Modulos/Plataforma/Views/Plataforma/MovilAdmin.cshtml");

    /// <summary>
    /// Descarga el APK firmado («APK servido autenticado»). No es
    /// AllowAnonymous: requiere la misma autorización que el resto del panel.
    /// 404 discreto si no hubo publish firmado.
    /// </summary>
    [HttpGet("/movil-admin/descargar-apk")]
    public IActionResult DescargarApk()
    {
        // The path is resolved only when metadata exists. RutaApk may still return null, and a
        // null at either step leads to the 404.
        var meta = MovilApkMeta.Leer(_cfg);
        var ruta = meta is null ? null : MovilApkMeta.RutaApk(_cfg, meta);
        return ruta is null
            ? NotFound("APK del cliente no disponible")
            : PhysicalFile(ruta, "application/vnd.android.package-archive", "EnlaceCartera-cliente.apk");
    }

    /// <summary>
    /// Enlace de descarga del APK. El operador lo copia/distribuye como quiera.
    /// Sin APK publicado responde ok = false.
    /// </summary>
    [HttpPost("/api/movil-admin/enlace-descarga")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EnlaceDescarga()
    {
        // Checks the same metadata as DescargarApk, so a link is handed out only when the download
        // would have a file to serve.
        if (MovilApkMeta.Leer(_cfg) is null)
            return Ok(new { ok = false, mensaje = "APK del cliente no disponible" });
        var url = MovilApkMeta.UrlBase(Request, _cfg).TrimEnd('/') + "/movil-admin/descargar-apk";
        // The audit write is best effort: any failure is ignored and the link is still returned.
        try { await _svc.BitacoraEnlaceAsync(Ctx()); } catch { }
        return Ok(new { ok = true, url });
    }

    [HttpGet("/api/movil-admin/resumen")]
    public async Task<IActionResult> Resumen()
    {
        try
        {
            var lista = await _svc.UsuariosAsync(Ctx());
            // Projects each user into a camelCase shape for the page. esAdmin is derived from the
            // role through EsCartera rather than read from the user record.
            var usuarios = lista.Select(u => new
            {
                idUsuario = u.IdUsuario, usuario = u.Usuario, nombre = u.Nombre, rol = u.Rol,
                activo = u.Activo, habilitado = u.Habilitado,
                esAdmin = MovilAdminServicio.EsCartera(u.Rol), interno = true, dispositivos = u.Dispositivos,
                ultimoUso = u.UltimoUso, agenteId = u.SalesRepContactID, agente = u.AgenteNombre,
            }).ToList();
            var meta = MovilApkMeta.Leer(_cfg);
            return Ok(new
            {
                ok = true,
                empresa = Empresa,
                usuarios,
                apk = meta is null ? null : new { meta.VersionName, meta.VersionCode, meta.Tamano, meta.Sha256 },
            });
        }
        catch (Exception ex) { return Error500(ex, "Resumen", "Error interno"); }
    }

    [HttpGet("/api/movil-admin/agentes")]
    public async Task<IActionResult> Agentes([FromServices] BridgePoolRegistry pool)
    {
        // Degradación elegante: sin bridge en la empresa, el despliegue MÓVIL no-sistema sigue
        // operativo pero el catálogo de agentes no se puede seleccionar en este momento.
        if (!pool.GetAll().Any())
            return Ok(new { ok = true, sinComercial = true, agentes = Array.Empty<object>(), clientesSinAgente = 0,
                mensaje = "Bridge no disponible; catálogo de agentes no disponible ahora." });
        try
        {
            // omit is the count of clients that have no agent, and it is returned as
            // clientesSinAgente.
            var (lista, omit) = await _svc.AgentesAsync();
            return Ok(new { ok = true, agentes = lista.Select(a => new { id = a.Id, nombre = a.Nombre, clientes = a.Clientes }).ToList(), clientesSinAgente = omit });
        }
        catch (Exception ex) { return Error500(ex, "Agentes", "No se pudo leer el catálogo de agentes"); }
    }

    [ValidateAntiForgeryToken]
    [HttpPost("/api/movil-admin/usuarios/{id:int}/habilitar")]
    public async Task<IActionResult> Habilitar(int id, [FromBody] MovilHabilitarReq req)
    {
        // A missing or unreadable body gets a 200 with ok = false rather than a 400.
        if (req == null) return Ok(new { ok = false, mensaje = "Datos inválidos" });
        try { return Responder(await _svc.HabilitarAsync(Ctx(), id, req.Habilitado)); }
        catch (Exception ex) { return Error500(ex, "Habilitar", "No se pudo cambiar el acceso móvil"); }
    }

    [ValidateAntiForgeryToken]
    [HttpPost("/api/movil-admin/usuarios/{id:int}/agente")]
    public async Task<IActionResult> Agente(int id, [FromBody] MovilAgenteReq req)
    {
        if (req == null) return Ok(new { ok = false, mensaje = "Datos inválidos" });
        // Agent assignment is refused when the company is empty or is the literal
        // "empresa-no-configurada".
        if (Empresa is null or "" or "empresa-no-configurada") return Ok(new { ok = false, mensaje = "Selecciona una empresa válida antes de continuar" });
        try { return Responder(await _svc.AgenteAsync(Ctx(), id, req.SalesRepContactID)); }
        catch (Exception ex) { return Error500(ex, "AsignarAgente", "No se pudo asignar el agente"); }
    }

    [HttpGet("/api/movil-admin/usuarios/{id:int}/dispositivos")]
    public async Task<IActionResult> Dispositivos(int id)
    {
        try
        {
            // Each device carries its revocation time and reason alongside last use, IP and push
            // data, so the page can tell active devices from revoked ones.
            var lista = await _svc.DispositivosAsync(id);
            return Ok(new
            {
                ok = true,
                dispositivos = lista.Select(d => new
                {
                    id = d.Id, modelo = d.Modelo, appVersion = d.AppVersion, creadoEn = d.CreadoEn,
                    ultimoUso = d.UltimoUso, ultimaIp = d.UltimaIp,
                    revocadoEn = d.RevocadoEn, revocadoMotivo = d.RevocadoMotivo, push = d.Push,
                }).ToList(),
            });
        }
        catch (Exception ex) { return Error500(ex, "Dispositivos", "Error interno"); }
    }

    [ValidateAntiForgeryToken]
    [HttpPost("/api/movil-admin/dispositivos/{id:int}/revocar")]
    public async Task<IActionResult> Revocar(int id)
    {
        // Revocation goes through Responder, so a 404 result from the service reaches the client
        // as NotFound.
        try { return Responder(await _svc.RevocarAsync(Ctx(), id)); }
        catch (Exception ex) { return Error500(ex, "Revocar", "No se pudo revocar el dispositivo"); }
    }
}
