/*
 * Serves the admin screen for panel users. Index gathers users, profiles, branches and company
 * assignments from GestionUsuariosServicio, plus license data and the worker-account count, and
 * puts them in ViewBag for the Usuarios view. Every write action sends the request data to the
 * service with an Actor built from the signed-in identity and remote IP. It then turns the
 * returned ResultadoUsuarios or ResultadoPerfil into JSON, a status code or a redirect to Index.
 * Worker-app accounts are refused by role name before the service is called, and afterwards
 * through the service's Trabajador flag or its existing-account check.
 */
using System.Linq;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Gestión de usuarios del panel. Acceso restringido a roles administrativos.
/// Esta clase delega el acceso a datos a GestionUsuariosServicio.
/// </summary>
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[Route("usuarios")]
public class UsuariosController : Controller
{
    /// <summary>
    /// _registry supplies the company selector from every entry it returns, while _companyContext's
    /// connection string is used only to load the screen data.
    /// </summary>
    private readonly ICompanyContext _companyContext;
    private readonly BridgePoolRegistry _registry;
    private readonly ILicenseService _licenseService;

    /// <summary>
    /// Only GetSesiones reads _sessions; closing sessions goes through _usuarios so the operator is
    /// logged with Actor.
    /// </summary>
    private readonly ActiveSessionService _sessions;
    private readonly GestionUsuariosServicio _usuarios;

    /// <summary>
    /// RechazoTrabajador returns this under both message and mensaje, because CerrarSesion's
    /// responses use mensaje while the other actions use message.
    /// </summary>
    private const string MsgCuentaTrabajador = "Las cuentas de la app del trabajador se administran en Expedientes de personal › App y solicitudes, no en Gestión de usuarios.";

    public UsuariosController(
        ILicenseService licenseService,
        ActiveSessionService sessions,
        ICompanyContext companyContext,
        BridgePoolRegistry registry,
        GestionUsuariosServicio usuarios)
    {
        _companyContext = companyContext;
        _licenseService = licenseService;
        _sessions = sessions;
        _registry = registry;
        _usuarios = usuarios;
    }

    /// <summary>
    /// Identidad del operador para la bitácora — nombre y rol salen de la
    /// sesión del controlador (no se confía en formulario alguno); la IP del
    /// request.
    /// </summary>
    private ActorUsuarios Actor =>
        new(User.Identity?.Name ?? "", User.IsInRole("SuperAdmin"), HttpContext.Connection.RemoteIpAddress?.ToString() ?? "");

    [NonAction]
    [HttpGet("")]
    public async Task<IActionResult> Index()
    {
        // Everything in ViewBag except companies, dashboards and license data comes from this one
        // result.
        UsuariosPantalla pantalla = await _usuarios.PantallaAsync(_companyContext.ConnectionString, PortalUsuariosRepositorio.RolTrabajador);
        // CuentasTrabajadorAsync catches its own failure, so a failed count leaves null instead of
        // breaking the page.
        await CuentasTrabajadorAsync();

        ViewBag.Clientes = pantalla.Clientes;
        ViewBag.Modulos = pantalla.Modulos;
        ViewBag.TokensApagados = pantalla.TokensApagados;
        ViewBag.Tableros = TablerosCatalogo.Todos;
        ViewBag.Perfiles = pantalla.Perfiles;
        ViewBag.Sucursales = pantalla.Sucursales;
        ViewBag.AsignacionesSucursales = pantalla.AsignacionesSucursales;
        // Built from _registry.GetAll(), independent of the current company's connection string.
        ViewBag.Empresas = _registry.GetAll()
            .Select(e => new EmpresaOpcion { Id = e.EmpresaId, Nombre = e.DisplayName })
            .ToList();
        // Assignment lists may come back null; empty arrays spare the view a null test.
        ViewBag.AsignacionesEmpresas = (object?)pantalla.AsignacionesEmpresas ?? Array.Empty<object>();
        ViewBag.EmpresasNomina = pantalla.EmpresasNomina;
        ViewBag.AsignacionesNomina = (object?)pantalla.AsignacionesNomina ?? Array.Empty<object>();
        ViewBag.EmpresasContab = pantalla.EmpresasContab;
        ViewBag.AsignacionesContab = (object?)pantalla.AsignacionesContab ?? Array.Empty<object>();

        LicenseInfo license = _licenseService.GetCachedLicense();

        // The user count is optional on the page: any exception leaves null rather than failing
        // Index.
        try { ViewBag.UsuariosActuales = await _licenseService.GetCurrentUserCountAsync(); }
        catch { ViewBag.UsuariosActuales = null; }
        // When no cached license is returned, the placeholders "N/D" and "(pendiente)" are shown.
        ViewBag.HWID = license?.HWID ?? "N/D";
        ViewBag.CodigoActivacion = license?.LicenseKey ?? "(pendiente)";

        ViewData["Title"] = "Gestión de Usuarios";
        return View("Usuarios", pantalla.Usuarios);
    }

    /// <summary>
    /// Guarda (crea o actualiza) un usuario del panel mediante
    /// <see cref="GestionUsuariosServicio.GuardarAsync"/>.
    /// </summary>
    [HttpPost("guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar(
        [FromForm] int idUsuario,
        [FromForm] string usuario,
        [FromForm] string password,
        [FromForm] string nombreCompleto,
        [FromForm] string rol,
        [FromForm] string permisos,
        [FromForm] int? businessEntityId,
        [FromForm] string telefono,
        [FromForm] string email,
        [FromForm] string sucursales,
        [FromForm] string empresaDefault,
        [FromForm] string empresasAutorizadas,
        [FromForm] string? empresasNomina = null,
        [FromForm] string? tableroInicio = null,
        [FromForm] string? empresasContab = null)
    {
        // La cuenta de la app del trabajador la administra Expedientes; aquí se rechaza.
        if (EsRolTrabajador(rol))
            return RechazoTrabajador();

        // Una cuenta existente de trabajador tampoco se guarda desde aquí, llegue el rol que llegue.
        if (await _usuarios.EsCuentaTrabajadorAsync(idUsuario))
            return RechazoTrabajador();

        // Reached only after both worker checks passed. The payroll and contab fields are read from
        // the raw form, so a screen that does not post them yields null rather than an empty string.
        GuardarUsuarioSolicitud datos = new(
            idUsuario, usuario, password, nombreCompleto, rol, permisos, businessEntityId,
            telefono, email, sucursales, empresaDefault, empresasAutorizadas,
            CampoDelFormulario("empresasNomina"), tableroInicio, CampoDelFormulario("contabAutorizado"));
        // Actor is rebuilt from User and the connection on each access, so the identity written to
        // the log never comes from the form.
        ResultadoUsuarios resultado = await _usuarios.GuardarAsync(datos, Actor);
        // The success message goes to TempData in both response modes.
        if (resultado.Ok) TempData["Mensaje"] = resultado.Mensaje;
        return JsonORedireccion(resultado);
    }

    /// <summary>Valor de un campo del formulario principal (o null si esa pantalla no lo trae).</summary>
    private string? CampoDelFormulario(string nombre) =>
        Request.HasFormContentType && Request.Form.TryGetValue(nombre, out var valor) ? valor.ToString() : null;

    [HttpPost("estado")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstado([FromForm] int idUsuario, [FromForm] bool activo)
    {
        // Only an id arrives here, so the service detects a worker account and reports it through
        // Trabajador.
        ResultadoUsuarios resultado = await _usuarios.CambiarEstadoAsync(idUsuario, activo, Actor);
        if (resultado.Trabajador) return RechazoTrabajador();
        // On failure the service chooses the HTTP status through Codigo.
        return resultado.Ok ? Ok(new { success = true }) : StatusCode(resultado.Codigo, new { success = false, message = resultado.Mensaje });
    }

    [HttpPost("reset-2fa")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Restablecer2FA([FromForm] int idUsuario)
    {
        ResultadoUsuarios resultado = await _usuarios.Restablecer2FAAsync(idUsuario, Actor);
        if (resultado.Trabajador) return RechazoTrabajador();
        return resultado.Ok ? Ok(new { success = true, message = resultado.Mensaje }) : StatusCode(resultado.Codigo, new { success = false, message = resultado.Mensaje });
    }

    [HttpPost("eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar([FromForm] int idUsuario)
    {
        ResultadoUsuarios resultado = await _usuarios.EliminarAsync(idUsuario, Actor);
        // Trabajador is tested before Ok, so the worker refusal takes priority over any other
        // outcome.
        if (resultado.Trabajador) return RechazoTrabajador();   // cuentas de trabajador → Expedientes
        // A 409 message is stored here for both modes; for a non-fetch request JsonORedireccion
        // then writes the same message to TempData["Error"] again.
        if (resultado.Ok)
            TempData["Mensaje"] = resultado.Mensaje;
        else if (resultado.Codigo == StatusCodes.Status409Conflict)
            TempData["Error"] = resultado.Mensaje;
        return JsonORedireccion(resultado);
    }

    [HttpGet("api/sesiones")]
    public IActionResult GetSesiones()
    {
        // Plan falls back to "Essential" when the cached license has none.
        LicenseInfo lic = _licenseService.GetCachedLicense();
        var sesiones = _sessions.GetSesionesActivas();
        // sessionId carries only the first seven characters of each token, and desde and
        // desdeCompleto are two formats of the same start time.
        return Ok(new
        {
            licencia = new
            {
                plan = lic.Plan ?? "Essential",
                esValida = lic.IsValid,
                esTrial = lic.IsTrial,
                maxUsuarios = lic.MaxUsers,
                diasRestantes = lic.DaysLeft,
                expira = lic.ExpiresAt?.ToString("dd/MM/yyyy") ?? "N/D",
                mensaje = lic.Message ?? string.Empty
            },
            sesionesActivas = sesiones.Count,
            sesiones = sesiones.Select(s => new
            {
                s.Usuario,
                s.NombreCompleto,
                s.Rol,
                s.IP,
                sessionId = s.SessionToken[..7],
                desde = s.Desde.ToString("dd/MM/yyyy HH:mm:ss"),
                desdeCompleto = s.Desde.ToString("dd/MM HH:mm"),
                minutosInactivo = s.MinutosInactivo
            })
        });
    }

    [HttpPost("api/cerrar-sesion")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CerrarSesion([FromBody] CerrarSesionRequest? req)
    {
        // The pattern matches a null body, a null Usuario or an empty Usuario; SessionToken may
        // still be empty.
        if (req?.Usuario is null or "") return BadRequest();

        // SessionToken is passed exactly as received; the service decides what an empty token
        // means.
        ResultadoUsuarios resultado = await _usuarios.CerrarSesionesAsync(req.Usuario, req.SessionToken, Actor);
        if (resultado.Trabajador) return RechazoTrabajador();   // se pide cerrar la sesión de un trabajador
        return resultado.Ok
            ? Ok(new { success = true, mensaje = resultado.Mensaje })
            : StatusCode(resultado.Codigo, new { success = false, mensaje = resultado.Mensaje });
    }

    /// <summary>Respuesta tras un alta/salida: JSON si la petición llegó por fetch, redirección tradicional (con el error en TempData) si no.</summary>
    private IActionResult JsonORedireccion(ResultadoUsuarios r)
    {
        // Fetch callers get HTTP 200 even on failure, with success false; r.Codigo is not used in
        // this path.
        if (IsAjax())
            return Json(new { success = r.Ok, message = r.Mensaje });
        if (!r.Ok)
            TempData["Error"] = r.Mensaje;
        return RedirectToAction(nameof(Index));
    }

    /// <summary>
    /// Only the value "fetch", compared case-insensitively, counts as Ajax; other values such as
    /// "XMLHttpRequest" lead to a redirect.
    /// </summary>
    private bool IsAjax() =>
        string.Equals(Request.Headers["X-Requested-With"].ToString(), "fetch", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Always reports success true; an exception from PerfilesAsync propagates.
    /// </summary>
    [HttpGet("perfiles")]
    public async Task<IActionResult> ListarPerfiles() =>
        Json(new { success = true, perfiles = await _usuarios.PerfilesAsync() });

    [HttpPost("perfiles/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPerfil(
        [FromForm] string nombre, [FromForm] string permisos, [FromForm] string descripcion,
        [FromForm] string moduloInicio, [FromForm] string? esInterno = null)
    {
        // Trimming first keeps a padded worker role name from passing the check below.
        nombre = (nombre ?? "").Trim();
        if (EsRolTrabajador(nombre))
            return Json(new { success = false, message = MsgCuentaTrabajador });

        // True only when the posted esInterno field is exactly "1"; the bound string is also
        // passed unchanged, so GuardarPerfilAsync receives both forms.
        var internoEfectivo = Request.Form["esInterno"].ToString() == "1";
        ResultadoPerfil r = await _usuarios.GuardarPerfilAsync(nombre, permisos, descripcion, moduloInicio, esInterno, internoEfectivo, Actor);
        // Returns the stored permissions, start module and number of affected users so the page
        // can refresh without reloading.
        if (r.Ok)
            return Json(new { success = true, message = r.Mensaje, permisos = r.Permisos, moduloInicio = r.ModuloInicio, usuariosActualizados = r.UsuariosActualizados });
        if (r.RequiereConfirmacion)  // el rol ya existe: se pide confirmar la sustitución
            return Json(new { success = false, requiereConfirmacion = true, message = r.Mensaje });
        return Json(new { success = false, message = r.Mensaje });
    }

    [HttpPost("perfiles/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPerfil([FromForm] string nombre)
    {
        // Trimmed for the same reason as in GuardarPerfil.
        nombre = (nombre ?? "").Trim();
        if (EsRolTrabajador(nombre))
            return Json(new { success = false, message = MsgCuentaTrabajador });

        ResultadoUsuarios r = await _usuarios.EliminarPerfilAsync(nombre, Actor);
        // Always JSON, never a redirect, whatever the outcome.
        return Json(new { success = r.Ok, message = r.Mensaje });
    }

    /// <summary>
    /// Reuses the service's rule so the controller and GestionUsuariosServicio agree on which role
    /// names mean a worker.
    /// </summary>
    private static bool EsRolTrabajador(string rol) =>
        GestionUsuariosServicio.EsRolTrabajador(rol);

    /// <summary>Rechazo a petición que apunta a una cuenta de trabajador: JSON si llegó por fetch o con cuerpo JSON, redirección si no.</summary>
    private IActionResult RechazoTrabajador()
    {
        // HasJsonContentType also covers JSON-body requests such as CerrarSesion that do not carry
        // the fetch header.
        if (IsAjax() || Request.HasJsonContentType())
            return Json(new { success = false, message = MsgCuentaTrabajador, mensaje = MsgCuentaTrabajador });
        // Non-fetch form posts see the refusal as an error after the redirect to Index.
        TempData["Error"] = MsgCuentaTrabajador;
        return RedirectToAction(nameof(Index));
    }

    /// <summary>Pone en ViewBag.CuentasTrabajador el número de cuentas de la app del trabajador (null si la consulta falla).</summary>
    private async Task CuentasTrabajadorAsync()
    {
        try { ViewBag.CuentasTrabajador = await _usuarios.CuentasTrabajadorAsync(); }
        catch { ViewBag.CuentasTrabajador = null; }
    }

    /// <summary>
    /// Bound from the JSON body in CerrarSesion; the empty-string defaults keep properties that are
    /// absent from the body from being null.
    /// </summary>
    public class CerrarSesionRequest
    {
        public string Usuario { get; set; } = string.Empty;
        public string SessionToken { get; set; } = string.Empty;
    }
}
