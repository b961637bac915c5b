/*
 * Serves the admin page for automatic updates and lets that page poll a status snapshot, queue a
 * package search and queue an install. Both POST actions ask the shared ActualizacionesEstado to
 * accept the request. Only when it accepts do they write an application log entry and an audit
 * record through BitacoraAsync. Every POST answer carries the ok flag, the message and a fresh
 * snapshot, so the page can redraw without a second call. Audit writing never fails a request: it
 * is skipped without a database, and its errors are caught.
 */
using System.Threading.RateLimiting;
using System.Runtime.Versioning;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Actualizaciones automáticas.
///
/// Flujo:
///   1) La página abre y pregunta el estado.
///   2) Quien quiera forzar que se revise encola una búsqueda. La
///      petición sólo anota el pedido y la ventana va mostrando el avance.
///   3) Para instalar hay otro botón que encola la instalación.
/// </summary>
[Authorize(Policy = "Interno")]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class ActualizacionesController : Controller
{
    private readonly ActualizacionesEstado _estado;
    private readonly IConexionMaestra _conexion;
    private readonly ILogger<ActualizacionesController> _log;

    public ActualizacionesController(
        ActualizacionesEstado estado,
        IConexionMaestra conexion,
        ILogger<ActualizacionesController> log)
    {
        _estado   = estado;
        _conexion = conexion;
        _log      = log;
    }

    [HttpGet("/api/EnlaceComercialPro/actualizaciones")]
    public IActionResult Index() => View("Vistas/Actualizaciones/Index");

    [HttpGet("/api/EnlaceComercialPro/actualizaciones/estado")]
    public IActionResult Estado()
    {
        // no-store stops browsers and proxies from answering a repeated poll with an old snapshot,
        // so the page sees progress as it happens.
        Response.Headers["Cache-Control"] = "no-store";
        return Ok(_estado.Foto());
    }

    /// <summary>
    /// Pide una búsqueda del paquete publicado. La respuesta es inmediata
    /// y el resultado se lee después en estado.
    /// </summary>
    [HttpPost("/api/EnlaceComercialPro/actualizaciones/buscar")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Buscar()
    {
        // A rejected request still gets a 200 response with ok false and the state's message, and
        // nothing is logged or audited for it.
        var r = _estado.PedirBusqueda();
        if (r.Aceptado)
        {
            _log.LogInformation("Búsqueda de actualización pedida por {U}.", User.Identity?.Name);
            await BitacoraAsync("ACTUALIZACION_BUSCAR", "Búsqueda de paquetes publicados pedida.");
        }
        return Ok(new { ok = r.Aceptado, mensaje = r.Mensaje, estado = _estado.Foto() });
    }

    /// <summary>
    /// Arranca la instalación del paquete detectado.
    /// </summary>
    [HttpPost("/api/EnlaceComercialPro/actualizaciones/instalar")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Instalar()
    {
        // The version is read before the install is queued, so the log and audit text name the
        // package the snapshot showed at the moment of asking.
        var version = _estado.Foto().VersionDisponible;
        var r       = _estado.PedirInstalacion();
        if (r.Aceptado)
        {
            _log.LogInformation("Instalación pedida por {U}: {V}.", User.Identity?.Name, version);
            await BitacoraAsync("ACTUALIZACION_INSTALAR", $"Instalación de {version} pedida.");
        }
        return Ok(new { ok = r.Aceptado, mensaje = r.Mensaje, estado = _estado.Foto() });
    }

    private async Task BitacoraAsync(string accion, string detalle)
    {
        try
        {
            // Without a reachable database the audit entry is dropped silently, and the action
            // still reports its own result.
            if (!_conexion.HayConexion) return;
            using var db = _conexion.AbrirPrincipal();
            // Only a SqlConnection gets an audit row. Any other connection type is skipped without
            // a warning.
            if (db is Microsoft.Data.SqlClient.SqlConnection s)
                await RutasAuth.RegistrarBitacoraAsync(
                    s, User.Identity?.Name, accion, detalle,
                    HttpContext.Connection.RemoteIpAddress?.ToString());
        }
        catch (Exception ex)
        {
            RegistroSanitizado.AvisarConFallback(_log, ex, "No se pudo llevar a bitácora la {A}.", accion);
        }
    }
}
