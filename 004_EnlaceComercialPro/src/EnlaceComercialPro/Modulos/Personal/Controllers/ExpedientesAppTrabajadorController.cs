/*
 * Serves HR screens that manage a worker's access to the mobile app. Every action first loads the
 * worker from the company database and checks that the caller's work-centre scope covers them. It
 * then works against the central security database for the account, the devices, the seat count
 * and the audit trail. Permission flags derived from the caller's claims decide which actions may
 * run, and the license limit (Cupo) is passed into every activation. Responses that carry a PIN
 * are marked no-store, and a failed audit write never fails the request.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared.Models;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// RH · gestión del acceso a la app móvil desde el expediente del trabajador. Orquesta
/// Datos/Plataforma y la alta/baja de la cuenta del trabajador
/// (<see cref="Servicios.AppTrabajadorService"/>).
/// </summary>
[Route("api/rrhh/expedientes/app")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.AppTrabajador", "Empleados.Expedientes", "Empleados.AsistenciaConfig", "Empleados.Asistencia")]
[RequierePersonal]
public class ExpedientesAppTrabajadorController : ControllerBase
{
    /// <summary>
    /// _cs supplies both the company connection string and the open company name used as Empresa
    /// throughout.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<ExpedientesAppTrabajadorController> _log;
    private readonly EnlaceComercialPro.Services.ILicenseService _lic;

    /// <summary>
    /// Generic text returned with every 500; the exception detail only goes to the log.
    /// </summary>
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";
    private const string MsgSinPermiso = "No tienes permiso para dar o quitar el acceso a la app. Pídelo a RH («App del trabajador»).";

    public ExpedientesAppTrabajadorController(IPersonalConnectionAccessor cs, IConfiguration config,
        ILogger<ExpedientesAppTrabajadorController> log, EnlaceComercialPro.Services.ILicenseService lic)
    {
        _cs = cs; _config = config; _log = log; _lic = lic;
    }

    // Licencia (límite de asientos): cupo de accesos a la app del trabajador (null = ilimitado) y el
    // conteo central de accesos que lo lleva contra el límite.
    private int? Cupo => _lic.ObtenerMaximo(ClaveUso.CupoAppTrabajador);
    /// <summary>
    /// The count is taken fresh on each call over the given open central connection; maximo is null
    /// when there is no seat limit.
    /// </summary>
    private async Task<object> CupoInfoAsync(SqlConnection central)
        => new { usados = await AppTrabajadorService.ContarAccesosAsync(central), maximo = Cupo };

    /// <summary>
    /// Both factories return new, unopened connections; callers open them and dispose them with
    /// await using.
    /// </summary>
    private SqlConnection Db() => new(_cs.GetConexionIBC());
    private SqlConnection Central() => new(_config.GetConnectionString("conSeguridad"));
    /// <summary>
    /// Falls back to "anonimo" when the identity has no name; this string is stored as the acting
    /// user in activations, removals and the audit log.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "anonimo";
    /// <summary>
    /// Empty when no company is open; Activar, Revocar and Lote reject that case with 400 before
    /// any database work.
    /// </summary>
    private string Empresa => _cs.Empresa ?? "";
    private bool P(string token) => User.TienePermisoFuncion(token);
    private bool EsAdmin => User.EsAdministradorApp();

    /// <summary>Ve el estado del acceso de todos.</summary>
    private bool VerTodo => EsAdmin || P(Permisos.PermisoVer) || P(Permisos.AppTrabajador) || P(Permisos.Empleados);

    /// <summary>Puede emitir el código, habilitar/inhabilitar y quitar celulares.</summary>
    private bool PuedeAdministrar => EsAdmin || P(Permisos.AppTrabajador) || P(Permisos.PermisoEditar) || P(Permisos.Empleados);

    /// <summary>Ve y cambia los permisos de función de la app del trabajador.</summary>
    private bool PuedeConfigurar => EsAdmin || P(Permisos.PermisoVer) || P(Permisos.Empleados)
        || (P(Permisos.AppTrabajador) && P(Permisos.PermisoEditar));

    /// <summary>Centros asignados al usuario para acotarlo; <c>null</c> si ve todo.</summary>
    private async Task<HashSet<int>?> AlcanceAsync(System.Data.IDbConnection db)
    {
        // Callers who see everything get null, which Dentro treats as no restriction.
        if (VerTodo) return null;
        // With no centre filter configured for the app option, a caller without VerTodo gets an
        // empty set, so Dentro rejects every worker for them.
        if (!await PermisosAppService.TieneFiltroCentroAsync(db, Permisos.AppTrabajador)) return new();
        // Otherwise the set holds the centre ids assigned to this user.
        return await PermisosAppService.CentroIdsPermitidosAsync(db, Usuario);
    }
    /// <summary>
    /// A worker with no CentroTrabajoId is outside any non-null scope, even a non-empty one.
    /// </summary>
    private static bool Dentro(HashSet<int>? alcance, AppTrabajadorDatos.Exp e)
        => alcance == null || (e.CentroTrabajoId is int c && alcance.Contains(c));

    /// <summary>Lee un trabajador en SU empresa y aplica el alcance del que consulta: debe estar
    /// dentro de sus centros.</summary>
    private async Task<(AppTrabajadorDatos.Exp? exp, IActionResult? err)> ExpedienteAsync(int id)
    {
        // Opens its own company connection, disposed when the method returns, so callers must open
        // fresh ones for later company reads.
        await using var db = Db(); await db.OpenAsync();
        // The lookup takes a list of ids; an unknown id yields an empty list and so a 404.
        var exp = (await AppTrabajadorDatos.ObtenerPorIdAsync(db, new[] { id })).FirstOrDefault();
        if (exp == null) return (null, NotFound(new { mensaje = "Expediente no encontrado." }));
        // Scope is checked after the lookup, so an out-of-scope worker gets 403 while a missing
        // one gets 404.
        if (!Dentro(await AlcanceAsync(db), exp))
            return (null, Forbid());
        return (exp, null);
    }

    /// <summary>Bitácora en la central; si no se puede escribir sólo queda en el log.</summary>
    private async Task AuditarAsync(SqlConnection central, string accion, string detalle)
    {
        // A failed insert is swallowed with a warning, so an action that already succeeded still
        // returns its normal response.
        try
        {
            // The client IP is recorded when the connection exposes one, otherwise null.
            await ControlAccesoDatos.RegistrarBitacoraAsync(central, Usuario, accion, detalle,
                HttpContext?.Connection?.RemoteIpAddress?.ToString());
        }
        catch (Exception ex) { _log.LogWarning(ex, "No se pudo escribir la bitácora ({Accion})", accion); }
    }

    /// <summary>Sólo los dígitos del teléfono, los últimos 10.</summary>
    private static string Mascara(string? tel)
    {
        // Example: "+52 (55) 1234-5678" keeps the twelve digits 525512345678 and returns the last
        // ten, 5512345678; null gives an empty string, and fewer than ten digits are returned as
        // they are.
        var d = new string((tel ?? "").Where(char.IsDigit).ToArray());
        return d.Length >= 10 ? d[^10..] : d;
    }

    // ---------------------------------------------------------------- estado

    /// <summary>Estado del acceso a la app de un trabajador: la cuenta (estatus, bloqueo) y sus
    /// celulares.</summary>
    [HttpGet("{id:int}")]
    public async Task<IActionResult> Estado(int id)
    {
        try
        {
          // The scope check comes first, so nothing about the central account is read for a worker
          // outside the caller's centres.
          var (exp, err) = await ExpedienteAsync(id);
          if (err != null) return err;
          await using var central = Central(); await central.OpenAsync();
          // An unavailable central base is reported as 200 with disponible=false rather than as an
          // error, so the screen can show that state.
          if (!await ControlAccesoDatos.GestionDisponibleAsync(central)) return Ok(new { disponible = false });

          // No account means an empty device list and activo false.
          var cuenta = await AppTrabajadorService.CuentaParaTrabajadorAsync(central, Empresa, id);
          var celulares = cuenta == null ? new List<AppEmpleadoDatos.Celular>()
              : await AppEmpleadoDatos.CelularesAsync(central, cuenta.IdUsuario);

          // A second company connection is needed because the one opened in ExpedienteAsync is
          // already disposed.
          await using var dbPermisos = Db(); await dbPermisos.OpenAsync();
          var permisos = await PermisosAppService.ObtenerAsync(dbPermisos);
          // Functions with no stored value count as enabled; only the names of enabled ones are
          // returned.
          var funciones = AppTrabajadorService.Funciones.Where(f => permisos.GetValueOrDefault(f.Clave, true))
                                                         .Select(f => f.Nombre);

          // Access counts as active only when the account is both active and enabled.
          var activo = cuenta != null && cuenta.Activo && cuenta.Habilitado;
          // usuarioTelefono strips a "D:" prefix from the login name (D:5512345678 becomes
          // 5512345678) and is null for any other form; bloqueadoHasta appears only for active
          // accounts locked until a future UTC time.
          return Ok(new
          {
              disponible = true,
              estatus = exp!.Estatus,
              telefono = Mascara(exp.Telefono),
              activo,
              usuarioTelefono = cuenta?.Usuario.StartsWith("D:") == true ? cuenta.Usuario[2..] : null,
              bloqueadoHasta = activo && cuenta!.BloqueadoHasta is { } b && b > DateTime.UtcNow ? b : (DateTime?)null,
              desde = cuenta?.Creada,
              celulares = celulares.Select(c => new { c.Id, c.Modelo, c.AppVersion, c.CreadoEn, c.UltimoUso }),
              funciones,
              puedeAdministrar = PuedeAdministrar,
              puedeConfigurar = PuedeConfigurar,
              cupo = await CupoInfoAsync(central),
          });
        }
        catch (Exception ex) { _log.LogError(ex, "Estado del acceso a la app falló (Id={Id})", id); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    // ---------------------------------------------------------------- acciones

    /// <summary>Da de alta (o recicla) el acceso del trabajador y le regresa SU código en ese momento,
    /// para dárselo.</summary>
    [HttpPost("{id:int}/activar")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Activar(int id)
    {
        // Permission and open company are checked before any database work, so a refused call
        // touches nothing.
        if (!PuedeAdministrar) return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = MsgSinPermiso });
        if (Empresa.Length == 0) return BadRequest(new { mensaje = "No hay una empresa abierta." });
        try
        {
          var (exp, err) = await ExpedienteAsync(id);
          if (err != null) return err;
          await using var central = Central(); await central.OpenAsync();
          // Unlike Estado, an unavailable central base is an error here, because the account
          // cannot be written.
          if (!await ControlAccesoDatos.GestionDisponibleAsync(central))
              return StatusCode(StatusCodes.Status503ServiceUnavailable,
                  new { mensaje = "La base central (DECO) no está disponible: no se puede gestionar el acceso." });

          // The license limit is passed in; the service decides success, conflict or other failure
          // and supplies the phone and PIN.
          var r = await AppTrabajadorService.ActivarPorTrabajadorAsync(central, exp!, Empresa, Usuario, Cupo);
          // Conflict results map to 409 and every other failure to 400; neither is audited.
          if (!r.Ok) return r.Conflicto ? Conflict(new { mensaje = r.Mensaje }) : BadRequest(new { mensaje = r.Mensaje });

          await AuditarAsync(central, "expediente.app.activar.v2",
              $"Alta/recicle de la app para el trabajador {id}, empresa {Empresa}");

          // The body carries the worker's PIN, so caching by browsers or proxies is disabled.
          Response.Headers["Cache-Control"] = "no-store, no-cache, must-revalidate";
          return Ok(new { ok = true, telefono = r.Telefono, pin = r.Pin, nombre = exp!.Nombre, mensaje = r.Mensaje });
        }
        catch (Exception ex) { _log.LogError(ex, "activar acceso a la app falló (Id={Id})", id); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    /// <summary>Habilita o inhabilita el acceso del trabajador.</summary>
    [HttpPost("{id:int}/revocar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Revocar(int id)
    {
        if (!PuedeAdministrar) return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = MsgSinPermiso });
        if (Empresa.Length == 0) return BadRequest(new { mensaje = "No hay una empresa abierta." });
        try
        {
          var (exp, err) = await ExpedienteAsync(id);
          if (err != null) return err;
          await using var central = Central(); await central.OpenAsync();

          // This call toggles rather than only revoking: the same endpoint enables a disabled
          // account and disables an enabled one, and n is how many account records changed.
          var n = await AppTrabajadorService.AlternarPorTrabajadorAsync(central, Empresa, id, Usuario);
          // Zero means no account exists for this worker in this company.
          if (n == 0) return NotFound(new { mensaje = "El trabajador no tiene acceso a la app." });

          await AuditarAsync(central, "expediente.app.revocar",
              $"El trabajador {id}, empresa {Empresa}");

          return Ok(new { ok = true, mensaje = "Estado del acceso a la app actualizado." });
        }
        catch (Exception ex) { _log.LogError(ex, "revocar acceso a la app falló (Id={Id})", id); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    /// <summary>Quita un celular de la cuenta de app del trabajador.</summary>
    [HttpPost("{id:int}/celulares/{dispositivoId:int}/quitar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> QuitarCelular(int id, int dispositivoId)
    {
        if (!PuedeAdministrar) return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = MsgSinPermiso });
        try
        {
        var (exp, err) = await ExpedienteAsync(id);
        if (err != null) return err;
        await using var central = Central(); await central.OpenAsync();

        // A missing account and a removal that affects no row both produce the same 404.
        var cuenta = await AppTrabajadorService.CuentaParaTrabajadorAsync(central, Empresa, id);
        if (cuenta == null || await AppEmpleadoDatos.QuitarCelularAsync(central, cuenta.IdUsuario, dispositivoId, Usuario) == 0)
            return NotFound(new { mensaje = "Celular no encontrado." });

        // Cached session entries for the device and the account are invalidated only after the
        // removal has succeeded.
        EnlaceComercialPro.Services.Movil.MovilAuthCache.InvalidarDispositivo(dispositivoId);
        EnlaceComercialPro.Services.Movil.MovilAuthCache.InvalidarUsuario(cuenta.IdUsuario);

        await AuditarAsync(central, "expediente.app.celular.v3",
            $"Quitó el celular {dispositivoId} al trabajador {id}, empresa {Empresa}");
        return Ok(new { ok = true, mensaje = "Celular quitado." });
        }
        catch (Exception ex) { _log.LogError(ex, "quitar celular de la app falló (Id={Id}, Dispositivo={DispositivoId})", id, dispositivoId); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    // ---------------------------------------------------------------- lote (multiselección)

    /// <summary>Activa el acceso a la app para varios trabajadores a la vez. Devuelve, por cada uno,
    /// su código para dárselo; los que ya tenían acceso o están fuera de los centros del que consulta
    /// se omiten con su aviso.</summary>
    public sealed class LoteReq { public List<int>? Ids { get; set; } }

    [HttpPost("lote")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Lote([FromBody] LoteReq req)
    {
        if (!PuedeAdministrar) return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = MsgSinPermiso });
        if (Empresa.Length == 0) return BadRequest(new { mensaje = "No hay una empresa abierta." });
        // Non-positive and repeated ids are dropped, so [3, 3, 0, -1, 7] becomes [3, 7]; the
        // distinct step also keeps a worker from being activated twice in one run.
        var ids = (req?.Ids ?? new()).Where(x => x > 0).Distinct().ToList();
        if (ids.Count == 0) return BadRequest(new { mensaje = "Indica los trabajadores." });
        // The batch size cap is checked on the cleaned list, after duplicates are removed.
        if (ids.Count > PermisosAppService.MaxLote)
            return BadRequest(new { mensaje = $"Máximo {PermisosAppService.MaxLote} por lote." });
        try
        {
        List<AppTrabajadorDatos.Exp> exps;
        HashSet<int>? alcance;
        // The company connection is scoped to this block and closed before the central work
        // begins.
        await using (var db = Db())
        {
            await db.OpenAsync();
            exps = await AppTrabajadorDatos.ObtenerPorIdAsync(db, ids);
            alcance = await AlcanceAsync(db);
        }

        await using var central = Central(); await central.OpenAsync();
        if (!await ControlAccesoDatos.GestionDisponibleAsync(central))
            return StatusCode(StatusCodes.Status503ServiceUnavailable,
                new { mensaje = "La base central (DECO) no está disponible: no se puede gestionar el acceso." });
        // Workers already holding access are read once before the loop; workers activated during
        // the loop are not added to this set.
        var activos = await AppTrabajadorService.TrabajadoresConAccesoAsync(central, Empresa);

        var resultados = new List<object>();
        var editados = 0;

        // Results follow centre-then-name order, not the order of the request.
        foreach (var e in exps.OrderBy(x => x.Centro).ThenBy(x => x.Nombre))
        {
            if (!Dentro(alcance, e))
            {
                resultados.Add(new { e.Id, e.Nombre, e.Centro, ok = false, mensaje = "Fuera de tus centros." });
                continue;
            }
            // Scope is tested before existing access, so for a worker outside the caller's centres
            // the result never shows whether they already have access.
            if (activos.Contains(e.Id))
            {
                resultados.Add(new { e.Id, e.Nombre, e.Centro, ok = false, mensaje = "Ya tenía el acceso a la app." });
                continue;
            }
            // Each worker goes through the same activation as Activar, with the license limit
            // passed on every call; a failure only marks that row and the loop continues.
            var r = await AppTrabajadorService.ActivarPorTrabajadorAsync(central, e, Empresa, Usuario, Cupo);
            if (r.Ok) editados++;
            resultados.Add(new { e.Id, e.Nombre, e.Centro, ok = r.Ok,
                telefono = r.Telefono, pin = r.Pin,
                mensaje = r.Ok ? "" : r.Mensaje });
        }
        // Requested ids with no record found are appended at the end with null name and centre.
        foreach (var fantasma in ids.Except(exps.Select(x => x.Id)))
            resultados.Add(new { Id = fantasma, Nombre = (string?)null, Centro = (string?)null, ok = false, mensaje = "Expediente no encontrado." });

        // One audit entry covers the whole batch and is written only when at least one activation
        // succeeded.
        if (editados > 0)
            await AuditarAsync(central, "expediente.app.lote.v2",
                $"Lote: {editados} con acceso a la app, empresa {Empresa}");

        Response.Headers["Cache-Control"] = "no-store, no-cache, must-revalidate";
        // The seat count is read after the loop, so it reflects the activations just made.
        return Ok(new { ok = true, dados = editados, resultados, cupo = await CupoInfoAsync(central) });
        }
        catch (Exception ex) { _log.LogError(ex, "lote de acceso a la app falló"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    // ---------------------------------------------------------------- permisos de la app

    /// <summary>Funciones de la app con su estado, los permisos del que consulta sobre la opción y,
    /// si la base central está disponible, el cupo de accesos.</summary>
    [HttpGet("funciones")]
    public async Task<IActionResult> Funciones()
    {
        try
        {
        await using var db = Db(); await db.OpenAsync();
        var permisos = await PermisosAppService.ObtenerAsync(db);
        // cupo stays null when the central base is unavailable; the function list is still
        // returned.
        object? cupo = null;
        // The central connection is closed before the response is built.
        await using (var central = Central())
        {
            await central.OpenAsync();
            if (await ControlAccesoDatos.GestionDisponibleAsync(central))
                cupo = await CupoInfoAsync(central);
        }
        return Ok(new
        {
            puedeConfigurar = PuedeConfigurar,
            cupo,
            puedeAdministrar = PuedeAdministrar,
            funciones = AppTrabajadorService.Funciones.Select(f => new
            {
                clave = f.Clave, nombre = f.Nombre, detalle = f.Detalle,
                // Sin valor guardado, la función se muestra concedida.
                activa = permisos.GetValueOrDefault(f.Clave, true)
            })
        });
        }
        catch (Exception ex) { _log.LogError(ex, "consultar la configuración de la app falló"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }

    /// <summary>Guarda el interruptor de cada función. Exige <see cref="PuedeConfigurar"/>.</summary>
    [HttpPost("funciones")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarFunciones([FromBody] Dictionary<string, bool> valores)
    {
        // Permission is checked before the body is validated.
        if (!PuedeConfigurar) return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Sin permiso para configurar esto." });
        if (valores == null || valores.Count == 0) return BadRequest(new { mensaje = "No hay nada que guardar." });
        try
        {
        // Copying with a case-insensitive comparer makes keys that differ only by case collide;
        // such a body throws during the copy and ends as a 500.
        var limpios = new Dictionary<string, bool>(valores, StringComparer.OrdinalIgnoreCase);

        await using var db = Db(); await db.OpenAsync();
        // Every key received is handed to the service, including keys that match no known
        // function.
        await PermisosAppService.GuardarAsync(db, limpios);

        await using var central = Central(); await central.OpenAsync();
        // The audit text lists only keys that match a known function, as clave=si or clave=no, in
        // the order of AppTrabajadorService.Funciones.
        await AuditarAsync(central, "expediente.app.permisos",
            $"Configuró la app del trabajador ({Empresa}): " +
            string.Join(", ", Servicios.AppTrabajadorService.Funciones.Where(f => limpios.ContainsKey(f.Clave))
                                                              .Select(f => $"{f.Clave}={(limpios[f.Clave] ? "si" : "no")}")));

        return Ok(new { ok = true, mensaje = "Se guardó la configuración de la app." });
        }
        catch (Exception ex) { _log.LogError(ex, "guardar la configuración de la app falló"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
    }
}
