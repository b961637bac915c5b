/*
 * Builds one day's attendance board for a single GET request. It opens one connection, gets the
 * field clock's current time, and loads employees, shifts, rest rotations, shift history, clock
 * punches and the day context. Each employee becomes one row through concentrado. The rows are
 * narrowed to the caller's scope and the optional centro, sorted, and used for the KPI counts, the
 * per-site totals and the review list. Every load shares the open connection db, so they must run
 * after OpenAsync and inside the using scope. Any exception is logged and answered with a 500
 * carrying a fixed message code.
 */
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>
        /// Both query values are optional: with no fecha the field day from the clock is used, and
        /// with no centro every visible work center is returned.
        /// </summary>
        [HttpGet("concentrado")]
        public async Task<IActionResult> Concentrado([FromQuery] DateTime? fecha, [FromQuery] int? centro)
        {
            try
            {
                using var db = Db();
                await db.OpenAsync();
                // Clock zones must be loaded before anything else, because the default day depends
                // on the centro's local time and not on the server's.
                var zonas = await RelojAsistencia.Cargar(db);
                var hoy = zonas.Ahora(centro);
                // .Date drops the time part, so a fecha sent with a time of day still selects that
                // whole day.
                var f = (fecha ?? hoy.Date).Date;
                // Returns early, before any employee data is loaded, when the table check fails.
                if (!await TablaAsync(db)) return SinTabla();
                var empleados  = await CargarEmpleadosActuales(db, f);
                var turnos     = await Turnos(db, null);
                var rolesDia   = await DescansosService.CargarRolesPorDiaAsync(db, empleados.Select(x => x.Id), f, f);
                var histDia    = await TurnosService.CargarTurnosPorDiaAsync(db, empleados.Select(x => x.Id), f, f, false);
                // The window runs two days past f so an overnight shift can find its exit punch
                // after midnight.
                var checadas   = await CargarChecadas(db, f, f.AddDays(2));   // vuelo al dia siguiente
                var ctx        = await ContextoDiaAsync(db, f, f);
                await AgregarDeBritevexAsync(db, ctx, f, f);
                // Rows are built for every current employee before any filtering, so concentrado
                // runs even for employees the caller will not see.
                var rows = empleados.Select(x => concentrado(x, turnos, ctx, rolesDia, histDia, f)).ToList();
                var alcance = await AlcanceAsync(db);
                // A null scope means unrestricted access. An empty scope removes every row, which
                // the response reports as sinCentros. Employees with no work center are always
                // dropped under a scope.
                if (alcance != null)  // solo su alcance; SQL DBA consulta todo
                    rows = rows.Where(x => x.e.CentroTrabajoId != null && alcance.Contains(x.e.CentroTrabajoId.Value)).ToList();
                // Only the centro filter is applied here, so rows still holds every in-scope
                // center for the site totals. Employees with no center sort last through
                // int.MaxValue, then by name.
                var filas = rows.Where(x => centro == null || x.e.CentroTrabajoId == centro)
                                .OrderBy(x => x.e.CentroTrabajoId ?? int.MaxValue).ThenBy(x => x.e.Nombre).ToList();
                var expIds = filas.Select(x => x.e.Id).ToHashSet();
                var cfgC = await CfgManualAsync(db);                    // reglas de revision solo en centros locales
                var revC = await RevDiario.CargarAsync(db);
                // Without a centro or a scope, the full review list is returned unfiltered.
                if (centro != null || alcance != null)
                    revC = revC.Where(r => expIds.Contains(r.EmpleadoId)).ToList();
                // Changes the loaded review objects in place. Only local-channel reviews get a
                // NoPuede check, and all others get null.
                foreach (var r in revC)
                    r.NoPuede = esLocal(r.Canal) ? NoPuedeRevisarManual(ctx, cfgC, r.CentroTrabajoId, r.Usuario) : null;
                // Built from rows, not filas, so the site totals ignore the centro filter. Rest,
                // vacation and justified days are excluded, and employees with no center are
                // grouped under "Sin centro".
                var sucursalesDe = rows.Where(x => !(x.dia.Estado == DiaSemantica.Descanso || x.dia.Estado == DiaSemantica.Vacaciones || x.dia.Estado == DiaSemantica.Justificado))
                                       .GroupBy(x => new { x.e.CentroTrabajoId, x.e.Centro })
                                       .Select(g => new { id = g.Key.CentroTrabajoId, nombre = g.Key.Centro ?? "Sin centro", programados = g.Count(), presentes = g.Count(x => x.dia.Entrada != null) })
                                       .OrderBy(x => x.nombre).ToList();
                // The KPIs count only filas. extraPorAutorizar counts rows with extra minutes but
                // no overtime record, and sinChecar adds Falta and OmisionEntrada together.
                // festivo falls back to the default when f has no holiday entry, and encargado is
                // true whenever a scope applied.
                return Ok(new
                {
                    fecha = f.ToString("yyyy-MM-dd"),          // jornada analizada (operativa)
                    hora = hoy.ToString("yyyy-MM-dd"),   // HORA DE CAMPO (no la del servidor)
                    kpis = new
                    {
                        programados = filas.Count(r => !(r.dia.Estado == DiaSemantica.Descanso || r.dia.Estado == DiaSemantica.Vacaciones || r.dia.Estado == DiaSemantica.Justificado)),
                        presentes = filas.Count(r => r.dia.Entrada != null && !(r.dia.Estado == DiaSemantica.Descanso || r.dia.Estado == DiaSemantica.Vacaciones || r.dia.Estado == DiaSemantica.Justificado)),
                        justificados = filas.Count(r => r.dia.Estado == DiaSemantica.Justificado),
                        extraPorAutorizar = filas.Count(r => r.dia.ExtraMin > 0 && r.he == null),
                        retardos = filas.Count(r => r.dia.Estado == DiaSemantica.Retardo),
                        sinChecar = filas.Count(r => r.dia.Estado == DiaSemantica.Falta || r.dia.Estado == DiaSemantica.OmisionEntrada),
                        porLlegar = filas.Count(r => r.dia.Estado == DiaSemantica.PorLlegar),
                        descanso = filas.Count(r => r.dia.Estado == DiaSemantica.Descanso),
                        sinTurno = filas.Count(r => r.dia.Estado == DiaSemantica.SinTurno),
                    },
                    filas = filas.Select(r => new
                    {
                        centroId = r.e.CentroTrabajoId,
                        centro = r.e.Centro,
                        id = r.e.Id, numero = r.e.Numero, nombre = r.e.Nombre, ingreso = r.e.Ingreso,
                        // turno del dia (Reloj)
                        turno = r.t?.Nombre, hInicio = r.t?.Inicio.ToString(@"hh\:mm"), hFin = r.t?.Fin.ToString(@"hh\:mm"),
                        conTurno = r.tieneTurno,
                        entrada = r.dia.Entrada?.ToString("HH:mm"),
                        salida = r.dia.Salida?.ToString("HH:mm"),
                        estado = r.dia.Estado,
                        horas = r.dia.Horas, extraMin = r.dia.ExtraMin,
                        ciclo = r.ciclo,
                        extra = r.he == null ? null : new { minutos = (int)r.he.Value.Minutos, estado = r.he.Value.Estado, autoriza = r.he.Value.Autoriza, autorizaUsr = r.he.Value.AutorizaUsr, fecha = r.he.Value.Autorizado?.ToString("dd/MM/yyyy HH:mm"), justificacion = r.he.Value.Justificacion },
                        justif = r.jr == null ? null : new { estado = r.jr.Value.Estado, razon = r.jr.Value.RazonRechazo, tipoNombre = r.jr.Value.TipoNombre, tipoClave = r.jr.Value.TipoClave, accion = r.jr.Value.Accion, pagoId = r.jr.Value.PagoId, registro = r.jr.Value.Registro?.ToString("dd/MM/yyyy HH:mm"), comentario = r.jr.Value.Comentario },
                        reloj = new { entrada = r.dia.EntradaReloj?.ToString("HH:mm"), salida = r.dia.SalidaReloj?.ToString("HH:mm") },
                        revision = r.rev,
                        sinSalida = r.sinSalida,
                        omisionEntrada = r.omisionEntrada,
                        retardo = r.dia.RetardoMin,
                        salidaAntes = r.dia.SalidaAntesMin,
                        descanso = r.descanso == null ? null : new { codigo = r.descanso.Codigo, nombre = r.descanso.Nombre, alerta = r.dia.AlertaDescanso, nota = r.dia.NotaDescanso },
                        sabado = r.dia.SabadoTipo == null ? null : new { tipo = r.dia.SabadoTipo, minutos = r.dia.SabadoMin, descripcion = r.dia.SabadoDescripcion },
                        festivo = r.dia.Festivo,
                    }),
                    revision = revC,
                    plantas = sucursalesDe,
                    festivo = ctx.Festivos.GetValueOrDefault(f),
                    encargado = alcance != null,
                    sinCentros = alcance != null && alcance.Count == 0,
                });
            }
            catch (Exception ex) { _log.LogError(ex, "concentrado"); return StatusCode(500, new { mensaje = "ERR_CONCENTRADO" }); }
        }
    }
}
