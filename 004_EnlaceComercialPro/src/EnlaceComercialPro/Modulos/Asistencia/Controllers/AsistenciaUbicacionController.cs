/*
 * Serves the back-office endpoints for how an employee's clock-in location is checked. Every
 * action opens its own SQL connection from the per-request personal context, checks that the
 * location tables exist, and works out which work centres the operator may see before it reads or
 * writes anything. Each write also appends a readable text entry to the change log under the
 * operator's name. The bulk endpoint reuses the same validators and per-employee helpers as the
 * single-employee endpoints, so both paths accept the same input and log the same text. Unexpected
 * exceptions are logged and returned as a generic 500 message.
 */
using System.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// Ubicación de checada: validación por empleado, asignaciones de centros
/// y lugares autorizados, catálogo de lugares y búsqueda de direcciones.
/// </summary>
[Route("api/rrhh/asistencia/ubicacion")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission(
    "Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig",
    "Empleados.Expedientes", "Empleados.Alta")]
[RequierePersonal]
public class AsistenciaUbicacionController : ControllerBase
{
    /// <summary>
    /// Supplies the connection string for the current request, so each request reaches the database
    /// selected by that context.
    /// </summary>
    private readonly IPersonalContext _personal;
    private readonly ILogger<AsistenciaUbicacionController> _log;
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    public AsistenciaUbicacionController(IPersonalContext personal, ILogger<AsistenciaUbicacionController> log)
    { _personal = personal; _log = log; }

    /// <summary>
    /// Creates a new, unopened connection on every call. Each caller owns it through await using
    /// and must call OpenAsync before using it.
    /// </summary>
    private SqlConnection Db() => new(_personal.ConnectionString);

    /// <summary>
    /// Names the operator in log entries. It falls back to a fixed text when the identity has no
    /// name.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? nsj.dltz(21018);

    /// <summary>
    /// Write endpoints report a missing table as 404 with a migration hint. Read endpoints return
    /// disponible = false in that case.
    /// </summary>
    private IActionResult SinTabla()
        => StatusCode(404, new
        {
            mensaje = "Falta la tabla de lugares (aplica migración 3311_Asistencia_UbicacionAlcance_v1_0_0.sql)."
        });

    /// <summary>
    /// Editar es capacidad separada de ver: depende de la capacidad de
    /// administrador o de los permisos de edición de asistencia.
    /// </summary>
    private bool PuedeEditar()
        => Despacho.ReglaDeUsuario(User, 0)
           || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2544), 0)
           || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2543), 0);

    /// <summary>
    /// centroIds que el operador ve: null = sin restricción (editor, permisos
    /// amplios o sin tabla de alcance). Vacío = no alcanza ninguno.
    /// </summary>
    private async Task<HashSet<int>?> AlcanceAsync(IDbConnection db)
    {
        // The || chain short-circuits, so the scope-table existence query runs only when none of
        // the permission checks grants unrestricted access. A missing scope table also yields
        // null, which means no restriction. Otherwise Despacho.AlcanceCentrosAsync returns the user's centre set,
        // which may be empty.
        if (PuedeEditar() || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2546), 0) || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(5583), 0)
            || !await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1359)))
            return null;
        return await Despacho.AlcanceCentrosAsync(db, Usuario, 1);
    }

    /// <summary>¿El centro está dentro del alcance? Sin restricción siempre entra.</summary>
    private static bool Dentro(HashSet<int>? alcance, int? centroId)
        => alcance == null || (centroId.HasValue && alcance.Contains(centroId.Value));

    /// <summary>
    /// Every employee-level endpoint uses this table check. The place catalogue endpoints check a
    /// different table instead.
    /// </summary>
    private static Task<bool> TablasAsync(IDbConnection db)
        => Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1353));

    /// <summary>
    /// Builds the validity text for log entries. Each bound contributes a prefix plus the date only
    /// when it is present.
    /// </summary>
    private static string Vigencia(DateTime? desde, DateTime? hasta)
    {
        // When neither bound is set, a single fixed text stands for an open-ended validity.
        if (!desde.HasValue && !hasta.HasValue) return nsj.dltz(33378);
        // Trim removes the leading space left when only the end date is present. Example: desde
        // null and hasta set gives just the hasta prefix and date.
        return ((!desde.HasValue ? "" : nsj.dltz(33377) + desde.Value.ToString(nsj.dltz(3080))) +
            (!hasta.HasValue ? "" : nsj.dltz(4614) + hasta.Value.ToString(nsj.dltz(3080)))).Trim();
    }

    /// <summary>
    /// Shapes one assignment for the client. Both bounds are inclusive against hoy, which callers
    /// pass as a date without a time. Example: desde = the 10th, hasta = the 20th and hoy = the
    /// 20th gives vigente true and vencido false. With hoy = the 21st it gives vigente false and
    /// vencido true. A start date after hoy sets futuro and clears vigente.
    /// </summary>
    private static object Asig(EmpleadoLugaresDatos.Asignacion a, DateTime hoy)
        => new
        {
            id = a.Id,
            centroId = a.CentroTrabajoId,
            lugarId = a.LugarId,
            nombre = a.Nombre,
            tipo = a.Tipo,
            activo = a.Activo,
            conUbicacion = a.Latitud.HasValue && a.Longitud.HasValue,
            radio = a.RadioM,
            desde = a.Desde.HasValue ? a.Desde.Value.ToString(nsj.dltz(3677)) : null,
            hasta = a.Hasta.HasValue ? a.Hasta.Value.ToString(nsj.dltz(3677)) : null,
            vigente = (!a.Desde.HasValue || a.Desde.Value <= hoy)
                   && (!a.Hasta.HasValue || a.Hasta.Value >= hoy),
            vencido = a.Hasta.HasValue && a.Hasta.Value < hoy,
            futuro = a.Desde.HasValue && a.Desde.Value > hoy
        };

    /// <summary>Detalle de ubicación de un empleado: validación, reglas, asignaciones y bitácora.</summary>
    [HttpGet("empleado/{id:int}")]
    public async Task<IActionResult> Empleado(int id)
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            // Reports the feature as unavailable with a 200 instead of an error, so the client can
            // hide it.
            if (!await TablasAsync(db)) return Ok(new { disponible = false });
            // The employee query returns a sequence; the first row is the employee, or null when
            // the id does not exist.
            var e = (await Despacho.EmpleadosParaUbicacionAsync(db, id, 0)).FirstOrDefault();
            if (e == null) return NotFound(new { mensaje = nsj.dltz(32724) });
            // The existence check runs before the scope check, so an unknown id gets 404 and a
            // known id outside the scope gets 403.
            var alcance = await AlcanceAsync(db);
            if (!Dentro(alcance, e.CentroTrabajoId)) return Forbid();
            // hoy is the date returned for the employee's own centre, with the time dropped. The
            // vigente, vencido and futuro flags below are judged against it.
            var hoy = (await Despacho.AhoraEnCentroAsync(db, e.CentroTrabajoId, 0)).Date;
            var reglas = await Despacho.ReglasUbicacionEmpresaAsync(db, 0);
            var val = await Despacho.TextoDeEmpleadoAsync(db, id, (int)nsh.dltr(56));
            // The effective settings come from combining the employee's stored validation value
            // with the company rules.
            var efectiva = Despacho.ReglaUbicacionEfectiva(val, reglas, 0);
            var puedeEditar = PuedeEditar();
            var asignaciones = (await Despacho.LugaresDeEmpleadoAsync(db, id, 0)).Select(a => Asig(a, hoy));
            var bitacora = (await Despacho.BitacoraUbicacionAsync(db, id, 10, 0))
                .Select(b => new { accion = b.Item1, usuario = b.Item2, fecha = b.Item3.ToString(nsj.dltz(3100)) });
            // The employee's principal centre is left out because Agregar rejects assigning it.
            // Non-editors get null here, so no pickers are sent to them.
            var centros = puedeEditar
                ? (await Despacho.CentrosActivosAsync(db, 5)).Where(c => c.Item1 != e.CentroTrabajoId).Select(c => new { id = c.Item1, nombre = c.Item2 })
                : null;
            // Only active places are offered, matching ValidarAgregarAsync, which rejects inactive
            // ones.
            var lugares = puedeEditar
                ? (await Despacho.TodosLosLugaresAsync(db, 0)).Where(l => l.Activo).Select(l => new { id = l.Id, nombre = l.Nombre, tipo = l.Tipo })
                : null;
            // The principal centre's radius falls back to the company default when the centre has
            // none of its own.
            return Ok(new
            {
                disponible = true,
                puedeEditar,
                validacion = Despacho.RecortarTexto(val, (int)nsh.dltr(5911)),
                validacionTexto = Despacho.RecortarTexto(val, (int)nsh.dltr(5940)),
                empresa = new { gpsObligatorio = reglas.GpsObligatorio, bloquear = reglas.Bloquear, radio = reglas.RadioDefault },
                efectiva = new { efectiva.GpsObligatorio, efectiva.Bloquear, efectiva.SinValidar },
                principal = new
                {
                    id = e.CentroTrabajoId,
                    nombre = e.Centro,
                    conUbicacion = e.Latitud.HasValue && e.Longitud.HasValue,
                    radio = e.RadioM ?? reglas.RadioDefault
                },
                asignaciones,
                bitacora,
                centros,
                lugares
            });
        }
        catch (Exception ex)
        {
            // The employee id goes in as a structured logging argument instead of being part of
            // the client message.
            _log.LogError(ex, nsj.dltz(33397), id);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Carries the raw validation value; ValorValidacion normalises it and decides whether to
    /// accept it.
    /// </summary>
    public sealed class ValidacionDto
    {
        public string Validacion { get; set; }
    }

    /// <summary>
    /// Exactly one of CentroId or LugarId must be positive. Desde and Hasta are optional bounds.
    /// The bulk endpoint builds this same DTO.
    /// </summary>
    public sealed class AgregarDto
    {
        public int? CentroId { get; set; }
        public int? LugarId { get; set; }
        public DateTime? Desde { get; set; }
        public DateTime? Hasta { get; set; }
    }

    [HttpPost("empleado/{id:int}/validacion")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> GuardarValidacion(int id, [FromBody] ValidacionDto d)
    {
        // The value is parsed before any connection is opened, so invalid input never reaches the
        // database.
        var (valor, error) = ValorValidacion(d?.Validacion);
        if (error != null) return BadRequest(new { mensaje = error });
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db)) return SinTabla();
            var e = (await Despacho.EmpleadosParaUbicacionAsync(db, id, 0)).FirstOrDefault();
            if (e == null) return NotFound(new { mensaje = nsj.dltz(32724) });
            var alcance = await AlcanceAsync(db);
            if (!Dentro(alcance, e.CentroTrabajoId)) return Forbid();
            await CambiarValidacionAsync(db, id, valor);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33409), id);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Null becomes empty, then the value is trimmed and upper-cased. One accepted value maps to
    /// null, which clears the stored value. Two others are stored exactly as normalised. Anything
    /// else returns an error message and no value.
    /// </summary>
    private static (string valor, string error) ValorValidacion(string s)
    {
        var v = (s ?? "").Trim().ToUpperInvariant();
        if (v == nsj.dltz(28778)) return (null, null);
        if (v == nsj.dltz(31897) || v == nsj.dltz(31898)) return (v, null);
        return (null, nsj.dltz(33379));
    }

    /// <summary>Guarda la validación y deja rastro del valor anterior → nuevo en la bitácora.</summary>
    private async Task CambiarValidacionAsync(IDbConnection db, int id, string valor)
    {
        // The write call stores the new value and returns the previous one. A log entry is written
        // only when the normalised old and new values differ, so saving the same value again
        // leaves no trace.
        var antes = await Despacho.GuardarValidacionUbicacionAsync(db, id, valor, Usuario, 0);
        if (Despacho.RecortarTexto(antes, (int)nsh.dltr(5911)) != Despacho.RecortarTexto(valor, (int)nsh.dltr(5911)))
            await Despacho.AnotarBitacoraUbicacionAsync(db, id, nsj.dltz(33396) + Despacho.RecortarTexto(antes, (int)nsh.dltr(5940)) + nsj.dltz(4054) + Despacho.RecortarTexto(valor, (int)nsh.dltr(5940)), Usuario, 0);
    }

    /// <summary>
    /// Valida la asignación antes de escribir nada: exactamente uno de
    /// centroId/lugarId, fechas en rango y en orden, y que el centro exista
    /// o el lugar esté activo. Devuelve el nombre para la bitácora o el motivo.
    /// </summary>
    private static async Task<(string nombre, string error)> ValidarAgregarAsync(
        IDbConnection db, AgregarDto d)
    {
        // Comparing the two "is positive" flags enforces exactly one. Example: CentroId = 3 and
        // LugarId = null gives true vs false, which passes. Both null, both 0, or both positive
        // give equal flags and are rejected.
        if (d == null || ((d.CentroId is > 0) == (d.LugarId is > 0)))
            return (null, nsj.dltz(33429));
        // Both dates must fall within the years 2000 to 2099 when present.
        if ((d.Desde is { Year: < 2000 or > 2099 }) || (d.Hasta is { Year: < 2000 or > 2099 }))
            return (null, nsj.dltz(33430));
        // Only the date parts are compared, so the same day with different times is accepted.
        if (d.Desde.HasValue && d.Hasta.HasValue && d.Hasta.Value.Date < d.Desde.Value.Date)
            return (null, nsj.dltz(33431));
        if (d.CentroId is > 0)
        {
            // The centre list holds value tuples, so FirstOrDefault returns a default tuple with
            // Item1 = 0 when nothing matches. That is why 0 means "not found".
            var c = (await Despacho.CentrosActivosAsync(db, 5)).FirstOrDefault(x => x.Item1 == d.CentroId);
            return c.Item1 == 0 ? (null, nsj.dltz(33432)) : (c.Item2, null);
        }
        // This line is reached only when CentroId is not positive, and the exactly-one rule then
        // guarantees that LugarId is positive.
        var l = await Despacho.LugarPorIdAsync(db, d.LugarId.Value, 0);
        return l == null || !l.Activo ? (null, nsj.dltz(33433)) : (l.Nombre, null);
    }

    /// <summary>
    /// Agrega (o actualiza) la asignación de un centro o lugar al empleado,
    /// con vigencia opcional. El centro principal del empleado no se asigna.
    /// </summary>
    [HttpPost("empleado/{id:int}/agregar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> Agregar(int id, [FromBody] AgregarDto d)
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db)) return SinTabla();
            var e = (await Despacho.EmpleadosParaUbicacionAsync(db, id, 0)).FirstOrDefault();
            if (e == null) return NotFound(new { mensaje = nsj.dltz(32724) });
            var alcance = await AlcanceAsync(db);
            if (!Dentro(alcance, e.CentroTrabajoId)) return Forbid();
            var (nombre, error) = await ValidarAgregarAsync(db, d);
            if (error != null) return BadRequest(new { mensaje = error });
            // This check runs after the general validation and rejects assigning the employee's
            // principal centre as an extra centre.
            if (d.CentroId != null && d.CentroId == e.CentroTrabajoId)
                return BadRequest(new { mensaje = nsj.dltz(33390) });
            await AgregarUnoAsync(db, id, d, nombre);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33391), id);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Reads any existing assignment before writing. The log can then show the old validity next to
    /// the new one. Reading after the write would return the new dates instead.
    /// </summary>
    private async Task AgregarUnoAsync(IDbConnection db, int id, AgregarDto d, string nombre)
    {
        // Non-positive ids become null, so only the chosen kind of assignment is matched and
        // written.
        var cId = d.CentroId is > 0 ? d.CentroId : null;
        var lId = d.LugarId is > 0 ? d.LugarId : null;
        // The match uses the centre id when a centre is given, and the place id otherwise.
        var actual = (await Despacho.LugaresDeEmpleadoAsync(db, id, 0)).FirstOrDefault(a =>
            cId != null ? a.CentroTrabajoId == cId : a.LugarId == lId);
        await Despacho.AgregarLugarEmpleadoAsync(db, id, cId, lId, d.Desde, d.Hasta, Usuario, 0);
        var tipo = cId != null ? nsj.dltz(33393) : nsj.dltz(33392);
        var vigencia = Vigencia(d.Desde?.Date, d.Hasta?.Date);
        // An existing assignment logs an "old → new" validity change. Otherwise the entry records
        // a new assignment with its validity.
        var texto = actual != null
            ? nsj.dltz(33394) + tipo + nsj.dltz(11718) + nombre + nsj.dltz(32600)
              + Vigencia(actual.Desde?.Date, actual.Hasta?.Date) + nsj.dltz(4054) + vigencia
            : nsj.dltz(33395) + tipo + nsj.dltz(11718) + nombre + nsj.dltz(10223) + vigencia + nsj.dltz(8764);
        await Despacho.AnotarBitacoraUbicacionAsync(db, id, texto, Usuario, 0);
    }

    /// <summary>Quita la asignación (centro o lugar) del empleado y lo registra en la bitácora.</summary>
    [HttpPost("asignacion/{asignacionId:int}/quitar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> Quitar(int asignacionId)
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db)) return SinTabla();
            var a = await Despacho.AsignacionPorIdAsync(db, asignacionId, 0);
            if (a == null) return NotFound(new { mensaje = nsj.dltz(33427) });
            var alcance = await AlcanceAsync(db);
            // The scope check uses the centre looked up for the assignment's employee, not the
            // centre being removed.
            var ca = await Despacho.EnteroNuloDeIdAsync(db, a.ExpedienteId, 4);
            if (!Dentro(alcance, ca)) return Forbid();
            await Despacho.LimpiarIntentosLoginAsync(db, asignacionId, (int)nsh.dltr(1340));
            // The log entry is filed under the assignment's employee and says whether it was a
            // centre or a place.
            await Despacho.AnotarBitacoraUbicacionAsync(db, a.ExpedienteId, nsj.dltz(33422) + (a.CentroTrabajoId.HasValue ? nsj.dltz(33393) : nsj.dltz(33392)) + nsj.dltz(11718) + a.Nombre + nsj.dltz(6950), Usuario, 0);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33428), asignacionId);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>Empleados dentro del alcance con su validación y asignaciones vigentes, más centros y lugares activos.</summary>
    [HttpGet("lista")]
    public async Task<IActionResult> Lista()
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db)) return Ok(new { disponible = false });
            var alcance = await AlcanceAsync(db);
            // A null centre is passed, so one date applies to the whole list.
            var hoy = (await Despacho.AhoraEnCentroAsync(db, null, 0)).Date;
            // Employees outside the operator's scope are dropped here, before any per-employee
            // data is built.
            var emps = (await Despacho.EmpleadosParaUbicacionAsync(db, null, 0)).Where(e => Dentro(alcance, e.CentroTrabajoId)).ToList();
            // Validation values are keyed by employee id. Employees without one get the default,
            // which is then normalised like any other value.
            var vals = await Despacho.ModosValidacionUbicacionAsync(db, 2);
            // Indexing the lookup with an employee that has no assignments yields an empty
            // sequence, so those employees get empty centre and place lists instead of an error.
            var asig = (await Despacho.AsignacionesVigentesAsync(db, hoy, 0)).ToLookup(a => a.ExpedienteId);
            var editar = PuedeEditar();
            var empleados = emps.Select(e => new
            {
                id = e.Id,
                codigo = e.Codigo,
                nombre = e.Nombre,
                puesto = e.Puesto,
                departamento = e.Departamento,
                centroId = e.CentroTrabajoId,
                centro = e.Centro,
                turnoId = e.TurnoId,
                turno = e.Turno,
                validacion = Despacho.RecortarTexto(vals.GetValueOrDefault(e.Id), (int)nsh.dltr(5911)),
                centros = asig[e.Id].Where(a => a.CentroTrabajoId != null).Select(a => Asig(a, hoy)),
                lugares = asig[e.Id].Where(a => a.LugarId != null).Select(a => Asig(a, hoy))
            });
            // Centres are limited to the operator's scope here, unlike the detail endpoint, which
            // lists every centre for editors.
            var centros = (await Despacho.CentrosActivosAsync(db, 5)).Where(c => Dentro(alcance, c.Item1)).Select(c => new { id = c.Item1, nombre = c.Item2 });
            var lugares = (await Despacho.TodosLosLugaresAsync(db, 0)).Where(l => l.Activo).Select(l => new { id = l.Id, nombre = l.Nombre, tipo = l.Tipo });
            return Ok(new { disponible = true, puedeEditar = editar, empleados, centros, lugares });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33410));
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Accion chooses the branch. Validacion is used only by the validation action, and CentroId,
    /// LugarId, Desde and Hasta only by the add and remove actions.
    /// </summary>
    public sealed class LoteDto
    {
        public List<int> Ids { get; set; }
        public string Accion { get; set; }
        public string Validacion { get; set; }
        public int? CentroId { get; set; }
        public int? LugarId { get; set; }
        public DateTime? Desde { get; set; }
        public DateTime? Hasta { get; set; }
    }

    [HttpPost("lote")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> Lote([FromBody] LoteDto d)
    {
        // Non-positive ids are dropped and duplicates removed before the 1 to 2000 limit is
        // checked. Example: [5, 5, 0, -1] becomes [5].
        var ids = (d?.Ids ?? new List<int>()).Where(x => x > 0).Distinct().ToList();
        if (ids.Count == 0) return BadRequest(new { mensaje = nsj.dltz(33411) });
        if (ids.Count > 2000) return BadRequest(new { mensaje = nsj.dltz(33412) });
        // d cannot be null here, because a null body leaves the id list empty and has already
        // returned.
        var accion = (d.Accion ?? "").Trim().ToUpperInvariant();
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablasAsync(db)) return SinTabla();
            var alcance = await AlcanceAsync(db);
            var todos = await Despacho.EmpleadosParaUbicacionAsync(db, null, 0);
            // Ids that do not exist or fall outside the scope are never touched and count as
            // omitted from the start. Example: 10 ids with 7 visible start with omitidos = 3.
            var visibles = todos.Where(e => ids.Contains(e.Id) && Dentro(alcance, e.CentroTrabajoId)).ToList();
            int aplicados = 0, omitidos = ids.Count - visibles.Count;   // omitidos = fuera del alcance, no se tocan
            // An invalid value rejects the whole batch before any employee is written.
            if (accion == nsj.dltz(33413))
            {
                var (valor, err) = ValorValidacion(d.Validacion);
                if (err != null) return BadRequest(new { mensaje = err });
                foreach (var e in visibles)
                {
                    await CambiarValidacionAsync(db, e.Id, valor);
                    aplicados++;
                }
            }
            else if (accion == nsj.dltz(33414) || accion == nsj.dltz(33415))
            {
                // Only the id that matches the action is copied, so the exactly-one rule in
                // ValidarAgregarAsync checks the right field. Example: an add-centre action with a
                // LugarId sent still validates only CentroId.
                var a = new AgregarDto
                {
                    CentroId = accion == nsj.dltz(33414) ? d.CentroId : null,
                    LugarId = accion == nsj.dltz(33415) ? d.LugarId : null,
                    Desde = d.Desde,
                    Hasta = d.Hasta
                };
                // Validation and the name lookup run once for the whole batch instead of once per
                // employee.
                var (nombre, error) = await ValidarAgregarAsync(db, a);
                if (error != null) return BadRequest(new { mensaje = error });
                foreach (var e in visibles)
                {
                    // An employee whose principal centre is the one being added is skipped and
                    // counted as omitted, not rejected.
                    if (a.CentroId != null && a.CentroId == e.CentroTrabajoId) { omitidos++; continue; }
                    await AgregarUnoAsync(db, e.Id, a, nombre);
                    aplicados++;
                }
            }
            else if (accion == nsj.dltz(33416) || accion == nsj.dltz(33417))
            {
                int? cId = accion == nsj.dltz(33416) ? d.CentroId : null;
                int? lId = accion == nsj.dltz(33417) ? d.LugarId : null;
                // The id that matches the remove action must be positive. The error message names
                // the missing field.
                if (cId is not > 0 && lId is not > 0)
                    return BadRequest(new { mensaje = accion == nsj.dltz(33416) ? nsj.dltz(33419) : nsj.dltz(33418) });
                string nombre;
                if (cId != null)
                    nombre = (await Despacho.CentrosActivosAsync(db, 5)).FirstOrDefault(x => x.Item1 == cId).Item2 ?? nsj.dltz(33420) + cId;
                else
                    nombre = (await Despacho.LugarPorIdAsync(db, lId!.Value, 0))?.Nombre ?? nsj.dltz(33421) + lId;
                foreach (var e in visibles)
                {
                    // The result is used as the number of rows removed. Zero means the employee
                    // had no such assignment, so nothing is logged and the employee counts as
                    // omitted.
                    if (await Despacho.QuitarLugarEmpleadoAsync(db, e.Id, cId, lId, 1) == 0) { omitidos++; continue; }     // no traía esa asignación
                    await Despacho.AnotarBitacoraUbicacionAsync(db, e.Id, nsj.dltz(33422) + (cId != null ? nsj.dltz(33393) : nsj.dltz(33392)) + nsj.dltz(11718) + nombre + nsj.dltz(33423), Usuario, 0);
                    aplicados++;
                }
            }
            else
            {
                // Unknown actions are rejected only after the connection and scope work, but
                // before any write.
                return BadRequest(new { mensaje = nsj.dltz(33424) });
            }
            // omitidos covers invisible ids plus, depending on the branch, skipped principal
            // centres or missing assignments.
            return Ok(new { ok = true, aplicados, omitidos });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33425), accion);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    [HttpGet("lugares")]
    public async Task<IActionResult> Lugares()
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            // The place catalogue checks its own table, independent of the employee-level tables.
            if (!await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1368))) return Ok(new { disponible = false });
            var reglas = await Despacho.ReglasUbicacionEmpresaAsync(db, 0);
            var editar = PuedeEditar();
            var alcance = await AlcanceAsync(db);
            var r = await Despacho.TodosLosLugaresAsync(db, 0);
            // A restricted operator sees only places linked to the centres in scope. An empty
            // scope gives an empty set without querying.
            if (alcance != null)
            {
                var suyos = alcance.Count == 0 ? new HashSet<int>() : await Despacho.LugaresDeCentrosAsync(db, alcance, 0);
                r = r.Where(l => suyos.Contains(l.Id)).ToList();
            }
            // The address and coordinates are sent only to editors. Radius, status and assignment
            // count are sent to everyone.
            return Ok(new
            {
                disponible = true,
                puedeEditar = editar,
                radioDefault = reglas.RadioDefault,
                lugares = r.Select(l => new
                {
                    id = l.Id,
                    nombre = l.Nombre,
                    tipo = l.Tipo,
                    domicilio = editar ? l.Domicilio : null,
                    lat = editar ? l.Latitud : (decimal?)null,
                    lng = editar ? l.Longitud : (decimal?)null,
                    radio = l.RadioM,
                    activo = l.Activo,
                    asignados = l.Asignados
                })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33426));
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Allowed place types. The last entry is also the type used when the request leaves Tipo
    /// empty.
    /// </summary>
    private static readonly string[] TiposLugar = new[] { nsj.dltz(33388), nsj.dltz(33389), nsj.dltz(7698), nsj.dltz(19485) };

    /// <summary>
    /// Trims the input and passes it through Despacho.TextoDeTresTextos with two fixed texts. It then returns null
    /// when nothing remains, or cuts the result to max characters. Example: 200 characters with max
    /// = 150 keeps the first 150.
    /// </summary>
    private static string Limpio(string s, int max)
    {
        s = Despacho.TextoDeTresTextos((s ?? "").Trim(), nsj.dltz(11766), nsj.dltz(2555), 2);
        if (s.Length == 0) return null;
        return s.Length <= max ? s : s.Substring(0, max);
    }

    /// <summary>
    /// An Id of zero or less means a new place. Activo defaults to true, so a request that omits it
    /// saves the place as active.
    /// </summary>
    public sealed class LugarDto
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
        public string Tipo { get; set; }
        public string Domicilio { get; set; }
        public decimal? Lat { get; set; }
        public decimal? Lng { get; set; }
        public int? Radio { get; set; }
        public bool Activo { get; set; } = true;
    }

    /// <summary>
    /// Alta o edición de un lugar autorizado; deja rastro de los cambios en la bitácora.
    /// </summary>
    [HttpPost("lugares")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> GuardarLugar([FromBody] LugarDto d)
    {
        // The name is required and capped at 150 characters.
        var nombre = Limpio(d?.Nombre, 150);
        if (nombre == null) return BadRequest(new { mensaje = nsj.dltz(33400) });
        // A missing type falls back to the last allowed type before it is upper-cased and checked.
        var tipo = (d.Tipo ?? nsj.dltz(19485)).Trim().ToUpperInvariant();
        if (!TiposLugar.Contains(tipo)) return BadRequest(new { mensaje = nsj.dltz(33401) });
        // Both coordinates are required and must be in range. The exact pair 0,0 is rejected, but
        // lat = 0 with lng = 5 passes.
        if (d.Lat is not { } lat || lat < -90 || lat > 90
            || d.Lng is not { } lng || lng < -180 || lng > 180
            || (lat == 0 && lng == 0))
            return BadRequest(new { mensaje = nsj.dltz(33402) });
        // A missing radius becomes 100. Any value outside 10 to 5000 is rejected.
        var radio = d.Radio ?? 100;
        if (radio < 10 || radio > 5000) return BadRequest(new { mensaje = nsj.dltz(33403) });
        // Coordinates are rounded to six decimal places before they are saved.
        var entidad = new LugaresDatos.Lugar
        {
            Id = d.Id,
            Nombre = nombre,
            Tipo = tipo,
            Domicilio = Limpio(d.Domicilio, 250),
            Latitud = Math.Round(d.Lat.Value, 6),
            Longitud = Math.Round(d.Lng.Value, 6),
            RadioM = radio,
            Activo = d.Activo
        };
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1368))) return SinTabla();
            // An edit first loads the stored place so the log can list the differences from it.
            if (entidad.Id > 0)
            {
                var antes = await Despacho.LugarPorIdAsync(db, entidad.Id, 0);
                if (antes == null) return NotFound(new { mensaje = nsj.dltz(33404) });
                // When editing, the result of the save call is ignored. In the new-place branch
                // below, the same call's result becomes the new id.
                await Despacho.GuardarLugarAsync(db, entidad, Usuario, 0);
                var detalle = nsj.dltz(33405) + entidad.Nombre + nsj.dltz(32600) + CambiosLugar(antes, entidad);
                // The change log entry has no employee. The same detail text is also passed to
                // Despacho.AnotarAsignadosLugarAsync together with the place id.
                await Despacho.AnotarBitacoraUbicacionAsync(db, null, detalle, Usuario, 0);
                await Despacho.AnotarAsignadosLugarAsync(db, entidad.Id, detalle, Usuario, 8);
            }
            else
            {
                entidad.Id = await Despacho.GuardarLugarAsync(db, entidad, Usuario, 1);
                await Despacho.AnotarBitacoraUbicacionAsync(db, null, nsj.dltz(33406) + entidad.Nombre + nsj.dltz(33407) + entidad.RadioM + nsj.dltz(31914), Usuario, 0);
            }
            return Ok(new { ok = true, id = entidad.Id });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(33408));
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Lists the differences between the stored place and the edited one. The move distance comes
    /// from Despacho.MetrosEntrePuntos over the old and new coordinates, rounded to a whole number, and is reported
    /// only when greater than zero. An address change is noted without its text.
    /// </summary>
    private static string CambiosLugar(LugaresDatos.Lugar a, LugaresDatos.Lugar n)
    {
        var items = new List<string>();
        if (a.Nombre != n.Nombre) items.Add(nsj.dltz(33380) + a.Nombre + nsj.dltz(33381) + n.Nombre + nsj.dltz(6950));
        if (a.Tipo != n.Tipo) items.Add(nsj.dltz(33382) + a.Tipo + nsj.dltz(4054) + n.Tipo);
        var dist = (int)Math.Round(Despacho.MetrosEntrePuntos((double)a.Latitud,
            (double)a.Longitud, (double)n.Latitud, (double)n.Longitud, 0));
        if (dist > 0) items.Add(nsj.dltz(33383) + dist.ToString(nsj.dltz(5242)) + nsj.dltz(31586));
        if (a.RadioM != n.RadioM) items.Add(nsj.dltz(33384) + a.RadioM.ToString(nsj.dltz(5242)) + nsj.dltz(4054) + n.RadioM.ToString(nsj.dltz(5242)) + nsj.dltz(31586));
        if (a.Activo != n.Activo) items.Add(n.Activo ? nsj.dltz(33385) : nsj.dltz(16978));
        if ((a.Domicilio ?? "") != (n.Domicilio ?? "")) items.Add(nsj.dltz(33386));
        // When nothing changed, a fixed text is returned. Otherwise the items are joined with a
        // separator.
        return items.Count == 0 ? nsj.dltz(33387) : string.Join(nsj.dltz(3701), items);
    }

    /// <summary>
    /// Busca candidatos de ubicación por texto; el operador elige y guarda
    /// el lugar por separado.
    /// </summary>
    [HttpGet("geocodificar")]
    [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
    public async Task<IActionResult> Geocodificar([FromQuery] string q, [FromServices] IHttpClientFactory http)
    {
        // The query text is normalised first. A null result means there is no usable query, and
        // the request gets a 400.
        var query = Despacho.RecortarTexto(q, (int)nsh.dltr(5705));
        if (query == null) return BadRequest(new { mensaje = nsj.dltz(21070) });
        try
        {
            // The request's abort token is passed on, so a client that disconnects stops the
            // outside lookup.
            var r = await Despacho.BuscarDireccionAsync(http, query, HttpContext.RequestAborted, 0);
            return Ok(r.Select(x => new { nombre = x.Nombre, lat = x.Lat, lng = x.Lng, tipo = x.Tipo }));
        }
        catch (OperationCanceledException) when (HttpContext.RequestAborted.IsCancellationRequested)
        { return StatusCode(499); }           // el cliente canceló; no es un error del proveedor
        catch (Exception ex)
        {
            // Any other failure is treated as an upstream problem. It is logged as a warning and
            // returned as 502 instead of 500.
            _log.LogWarning(ex, nsj.dltz(33398));
            return StatusCode(502, new { mensaje = nsj.dltz(33399) });
        }
    }
}
