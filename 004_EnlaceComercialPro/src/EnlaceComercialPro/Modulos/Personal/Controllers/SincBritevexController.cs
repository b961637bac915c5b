using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using SynoBex.Modulos.Personal.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Endpoints del motor de sincronización Personal ↔ BriteVex Comercial.
///
/// Las respuestas llevan <c>{ mensaje }</c>: 400 si faltan datos, 409 si el motor
/// rechaza la revisión, 403 para quien no administra el motor, 500 genérico si truena.
///
/// Cualquiera que entre al módulo consulta <see cref="Estado"/>; guardar la configuración
/// (<see cref="Config"/>) y reanudar solo quien administra el motor — <see cref="PuedeConfigurar"/>.
/// </summary>
[Route("api/rrhh/sincronizacion-britevex")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class SincBritevexController(IPersonalConnectionAccessor cs, ILogger<SincBritevexController> log) : ControllerBase
{
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    /// <summary>
    /// Intervalos de revisión que el motor acepta. Se validan aquí, no en el motor,
    /// para decirle al usuario cuáles son válidos en vez de devolverle un BadRequest mudo.
    /// </summary>
    private static readonly int[] Intervalos = [5, 10, 15, 30, 60];

    /// <summary>Quién le está pidiendo algo al motor, para auditar en el programa. No es un secreto de autorización.</summary>
    private string Usuario => User.Identity?.Name ?? "API";

    /// <summary>
    /// Administra el motor quien administra nómina.
    /// </summary>
    private bool PuedeConfigurar()
    {
        string rol = User.FindFirst("EnlaceComercial.Rol")?.Value ?? "";
        if (rol == RolesLocales.Admin || rol == RolesLocales.Nomina || rol == RolesLocales.Propietario)
            return true;
        return PersonalPoliza.TienePoliza(User);
    }

    /// <summary>
    /// Traduce la tupla (ok, mensaje, falta) a la forma de respuesta del submódulo.
    /// </summary>
    private IActionResult Responder((bool Ok, string Mensaje, bool Falta) r)
        => r.Ok      ? Ok(new { ok = true, mensaje = r.Mensaje })
         : r.Falta   ? Conflict(new { mensaje = r.Mensaje })
         : BadRequest(new { mensaje = r.Mensaje });

    /// <summary>
    /// Todo lo que necesita la pantalla del motor: su configuración, si el programa
    /// está en Nómina o en Personal (porque las pantallas oyentes son distintas),
    /// el resumen de conteos de la bitácora, los pendientes y los eventos recientes.
    /// </summary>
    [HttpGet("")]
    public async Task<IActionResult> Estado([FromQuery] int dias = 30)
    {
        // Ventana acotada: un rango ilimitado dejaría a alguien pedir medio siglo
        // de bitácora en una sola lectura.
        if (dias != 7 && dias != 30 && dias != 90 && dias != 365)
            dias = 30;

        try
        {
            var estado = await SincBritevexMotor.EstadoAsync(cs.GetConexionIBC(), dias);

            if (!estado.Lista)
                return Ok(new { lista = false, mensaje = "La sincronización con BriteVex no está disponible." });

            int Conteo(string t) => estado.Conteo.TryGetValue(t, out int n) ? n : 0;

            var cfg = estado.Config!;
            return Ok(new
            {
                lista = true,
                esNomina = estado.EsNomina,
                empresa = cs.Empresa,
                puedeConfigurar = PuedeConfigurar(),
                config = new
                {
                    cfg.Activa,
                    cfg.CrearAltas,
                    cfg.PasarBajas,
                    cfg.ActualizarDatos,
                    cfg.AvisarSinCentro,
                    cfg.IntervaloMin,
                    cfg.Pausada,
                    cfg.MotivoPausa,
                    cfg.UltimaRevision,
                    cfg.UltimoError,
                    cfg.ActivadaEn
                },
                dias,
                resumen = new
                {
                    altas = Conteo(SincBritevexDatos.EstadoEvento.Pendiente),
                    bajas = Conteo(SincBritevexDatos.EstadoEvento.Confirmado),
                    reingresos = Conteo(SincBritevexDatos.EstadoEvento.Sincronizado),
                    cambios = Conteo(SincBritevexDatos.EstadoEvento.Descartado),
                    ligados = Conteo(SincBritevexDatos.EstadoEvento.Fallido)
                },
                pendientes = estado.Pendientes.Select(p => new
                {
                    p.Id,
                    p.Fecha,
                    p.Subtipo,
                    p.Codigo,
                    p.ExpedienteId,
                    p.Nombre,
                    p.Detalle,
                    opciones = SincBritevexMotor.Opciones(p.Subtipo)
                }),
                eventos = estado.Eventos.Select(x => new
                {
                    x.Id,
                    x.Fecha,
                    x.Tipo,
                    x.Subtipo,
                    x.Codigo,
                    x.ExpedienteId,
                    x.Nombre,
                    x.Detalle,
                    x.Antes,
                    x.Despues,
                    x.Estado,
                    x.Resolucion,
                    x.UsuarioResolvio
                })
            });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al leer el estado del motor.");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Guarda la configuración del motor.
    /// </summary>
    [HttpPost("config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Config([FromBody] ConfigDto d)
    {
        if (d == null) return BadRequest(new { mensaje = "Datos incompletos." });
        if (!PuedeConfigurar()) return StatusCode(403, new { mensaje = "No tiene permiso para administrar el motor." });
        if (!Intervalos.Contains(d.IntervaloMin))
            return BadRequest(new { mensaje = "Intervalo inválido." });

        try
        {
            var r = await SincBritevexMotor.ConfigurarAsync(cs.GetConexionIBC(), cs.Empresa, new ConfigSincBritevex
            {
                Activa = d.Activa,
                CrearAltas = d.CrearAltas,
                PasarBajas = d.PasarBajas,
                ActualizarDatos = d.ActualizarDatos,
                AvisarSinCentro = d.AvisarSinCentro,
                IntervaloMin = d.IntervaloMin
            }, Usuario);

            return Responder(r);
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al guardar la configuración del motor.");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>Payload de <see cref="Config"/>.</summary>
    public sealed class ConfigDto
    {
        public bool Activa { get; set; }
        public bool CrearAltas { get; set; } = true;
        public bool PasarBajas { get; set; } = true;
        public bool ActualizarDatos { get; set; } = true;
        public bool AvisarSinCentro { get; set; } = true;
        public int IntervaloMin { get; set; } = 15;
    }

    /// <summary>Revisar ahora, sin esperar el intervalo.</summary>
    [HttpPost("revisar")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> Revisar()
    {
        try
        {
            var conn = cs.GetConexionIBC();
            var negocio = await EnlaceComercialPro.Seguridad.Licencias.NegocioAsync(conn);
            if (negocio != null) return BadRequest(new { mensaje = negocio });

            var r = await SincBritevexMotor.RevisarAsync(conn, cs.Empresa, Usuario);
            return !r.Ok        ? Conflict(new { mensaje = r.Mensaje })
                 : Ok(new { ok = true, mensaje = r.Mensaje, pausada = r.Pausada });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al lanzar la revisión del motor.");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Reanudar tras una pausa.
    /// </summary>
    [HttpPost("reanudar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Reanudar()
    {
        if (!PuedeConfigurar())
            return StatusCode(403, new { mensaje = "No tiene permiso para administrar el motor." });

        try
        {
            var r = await SincBritevexMotor.ReanudarAsync(cs.GetConexionIBC(), cs.Empresa, Usuario);
            return Responder(r);
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al reanudar el motor.");
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>Registra una decisión (<c>Descartar</c> o <c>MarcarCorregido</c>) sobre un evento.</summary>
    [HttpPost("decision/{id:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Decision(int id, [FromBody] DecisionDto d)
    {
        if (id <= 0 || d?.Accion is null or "") return BadRequest(new { mensaje = "Datos incompletos." });

        try
        {
            var (ok, mensaje) = await SincBritevexMotor.ResolverAsync(
                cs.GetConexionIBC(), cs.Empresa, id, d.Accion, Usuario);

            return ok ? Ok(new { ok = true, mensaje }) : BadRequest(new { mensaje });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al registrar la decisión {Id}.", id);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>Payload de <see cref="Decision"/>.</summary>
    public sealed class DecisionDto
    {
        public string? Accion { get; set; }
    }
}
