/*
 * Applies a bulk shift assignment from spreadsheet rows. The rows are filtered, deduplicated and
 * capped, and the start date and reason are checked before any database work. All writes run in
 * one transaction under an application lock. Each row is matched to its employee, checked against
 * the user's scope and the closed-period cache, and may reuse or create a shift for its centre
 * before `CambiarTurnoAsync` assigns it. A bad row is recorded as an error and skipped without
 * stopping the batch; only an exception aborts the whole batch.
 */
using System.Security.Claims;
using System.Security.Cryptography;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // ------------------------------------------------------------------------
        //  Asignación masiva de turnos desde un Excel
        // ------------------------------------------------------------------------

        /// <summary>
        /// Aplica una asignación masiva de turnos capturada en el Excel. Cada fila
        /// asigna un turno existente o crea uno nuevo en el centro del expediente
        /// (nombre + horario + comida + días).
        /// </summary>
        [HttpPost("aplicar-excel-turnos")]
        public async Task<IActionResult> AplicarExcelTurnos([FromBody] AplicarExcelDto d)
        {
            // Only rows with a positive `ExpedienteId` and either a shift ID or a new-shift spec
            // are kept. Rows `(7, turno 2)` and `(7, turno 5)` leave only turno 2, and at most
            // 3000 rows go on.
            var filas = (d?.Filas ?? new())
                .Where(x => x.ExpedienteId > 0 && (x.TurnoId > 0 || x.Nuevo != null))
                .GroupBy(x => x.ExpedienteId)   // dedup defensivo: una fila por expediente (primera gana)
                .Select(g => g.First())
                .Take(3000).ToList();
            // A null body also ends up here with an empty list, so the later reads of `d` never
            // see null.
            if (filas.Count == 0) return BadRequest(new { mensaje = Plataforma.PlataformaTextoComun.SinFilasConTurnoAsignado });
            var hoy = DateTime.Today;
            // A missing `Desde` means today, and `.Date` drops the time so every comparison is by
            // whole day.
            DateTime desde = (d.Desde ?? hoy).Date;
            // Accepted start dates run from today to 370 days ahead.
            if (desde < hoy) return BadRequest(new { mensaje = "La fecha de inicio no puede ser anterior a hoy." });
            if (desde > hoy.AddDays(370)) return BadRequest(new { mensaje = "La fecha de inicio no puede ser anterior a 2026." });
            // Motivo: si viene vacío, se pone uno estándar (no se rechaza el lote por
            // falta de motivo — el aplicador no siempre lo captura).
            string motivo = (d.Motivo ?? "").Trim();
            if (motivo.Length == 0) motivo = Plataforma.PlataformaTextoComun.MotivoTurnoMasivoEstandar;
            // An over-long reason is cut to 500 characters instead of being rejected.
            if (motivo.Length > 500) motivo = motivo[..500];

            try
            {
              await using var cn = Db();
              await cn.OpenAsync();
              // Per the check below, a null `alcance` means no centre restriction.
              var alcance = await AlcanceAsync(cn);
              var empIds = filas.Select(x => x.ExpedienteId).ToList();
              var empByExp = await NominaEdicionService.EmpleadosPorIdsAsync(cn, empIds);
              var centroPorTurno = await NominaEdicionService.IndiceTurnoConCentroAsync(cn);
              // Closed-period flags are looked up once per distinct centre before the loop.
              // Employees without a centre have no entry, so `GetValueOrDefault` treats them as
              // not closed.
              var cerradosCache = new Dictionary<int, bool>();
              foreach (var cid in empByExp.Values.Select(x => x.CentroId).Where(x => x.HasValue).Distinct())
                  cerradosCache[cid!.Value] = await CerradoEnRangoAsync(cn, desde, hoy, cid);
              // This is evaluated once with 0 and passed unchanged to every `CambiarTurnoAsync`
              // call.
              bool nomCerrada = await NominaEdicionService.EsNominaCerradaExactaAsync(cn, 0);
              int asignados = 0, omitidos = 0, creados = 0;
              var errores = new List<string>();
              await using var tx = cn.BeginTransaction();
              // The lock is taken on the transaction after the reads above and before any row is
              // written.
              await AppLockAsync(cn, tx, AppLockTurnosMasivo, AppLockTimeout);
              // turnos existentes por centro
              var turnosPorCentro = new Dictionary<int, List<TurnoCentroRow>>();
              foreach (var f in filas)
              {
                  // Every rejection adds a fixed text and continues; these texts are later grouped
                  // in the summary.
                  if (!empByExp.TryGetValue(f.ExpedienteId, out var em))
                  { errores.Add("Empleado no encontrado"); continue; }
                  if (alcance != null && (em.CentroId == null || !alcance.Contains(em.CentroId.Value)))
                  { errores.Add("Centro fuera de tu alcance"); continue; }

                  if (f.Nuevo != null)
                  {
                      // Crear turno
                      if (em.CentroId == null) { errores.Add("Expediente sin centro para crear turno"); continue; }
                      // Checked before creating anything, so no shift is created for a centre
                      // whose period is closed.
                      if (cerradosCache.GetValueOrDefault(em.CentroId.Value))
                      { errores.Add("Nómina cerrada en los días seleccionados"); continue; }
                      var n = f.Nuevo;
                      TimeSpan? ent = Ts(n.Entrada), sal = Ts(n.Salida);
                      var dias = DiasCSV(n.Dias); int com = n.Comida ?? 30;
                      // Meal time defaults to 30 and must be 0–120. Missing times, equal entry and
                      // exit, or unparseable days also reject the row.
                      if (ent == null || sal == null || ent == sal || dias == null || com < 0 || com > 120)
                      { errores.Add("Horario del turno inválido"); continue; }
                      if (!turnosPorCentro.TryGetValue(em.CentroId.Value, out var lista))
                          turnosPorCentro[em.CentroId.Value] = lista = await TurnosDelCentroAsync(cn, em.CentroId.Value, tx);
                      var nuevo = new NuevoTurnoDto
                      {
                          Nombre = (string.IsNullOrWhiteSpace(n.Nombre) ? null : n.Nombre!.Trim()),
                          Ent = ent.Value, Sal = sal.Value, Comida = com, Dias = dias
                      };
                      // A fresh empty set is passed on every call. The result is an existing
                      // match, a name for a new shift, or a conflict.
                      var (existente, nombre, conflicto) = ResolverHorario(lista, nuevo, new HashSet<string>());
                      if (conflicto != null)
                      { errores.Add("Conflicto con un horario del centro"); continue; }
                      int nid = existente?.Id ?? 0;
                      if (nid == 0)
                      {
                          // The new shift is added to the cached list and to the shift index. A
                          // second row with the same schedule in that centre then reuses it, and
                          // `creados` counts only real creations.
                          nid = await CrearTurnoHorarioAsync(cn, tx, em.CentroId.Value, nombre, nuevo);
                          creados++;
                          lista.Add(new TurnoCentroRow { Id = nid, Nombre = nombre, CentroTrabajoId = em.CentroId,
                              HoraEntrada = nuevo.Ent, HoraSalida = nuevo.Sal, ComidaMin = nuevo.Comida, ToleranciaMin = 5, Dias = nuevo.Dias, Activo = true });
                          centroPorTurno[nid] = em.CentroId;
                      }
                      // The resolved ID replaces the row's `TurnoId`, so the shared checks below
                      // apply to new and existing shifts alike.
                      f.TurnoId = nid;
                  }
                  if (!centroPorTurno.TryGetValue(f.TurnoId, out var turnoCentroId))
                  { errores.Add("Turno no encontrado"); continue; }
                  // A shift whose centre is null passes for any employee.
                  if (turnoCentroId != null && turnoCentroId != em.CentroId)
                  { errores.Add("El turno no corresponde al centro del expediente"); continue; }
                  // Repeats the closed-period check for rows that named an existing shift.
                  if (em.CentroId != null && cerradosCache.GetValueOrDefault(em.CentroId.Value))
                  { errores.Add("Nómina cerrada en los días seleccionados"); continue; }
                  // `true` counts as changed and `false` as unchanged.
                  var res = await CambiarTurnoAsync(cn, tx, em.Id, em.TurnoId, em.FechaIngreso, f.TurnoId, desde, motivo, nomCerrada);
                  if (res) asignados++; else omitidos++;
              }
              // Nothing commits until every row is processed. An exception earlier leaves the
              // transaction uncommitted when it is disposed.
              tx.Commit();
              _log.LogInformation("[TURNOS-MASIVO] user={Usuario} asignados={Asignados} desde={Desde:yyyy-MM-dd}", Usuario, asignados, desde);
              // Identical texts are merged, so three "Turno no encontrado" become "Turno no
              // encontrado (x3)".
              var erroresResumidos = errores.GroupBy(x => x).Select(g => g.Key + (g.Count() > 1 ? $" (x{g.Count()})" : "")).ToList();
              // The start date appears only when it is in the future and at least one row was
              // assigned.
              string resultadoCampos = string.Concat(
                  creados > 0 ? $"{creados} turno(s) creados al vuelo. " : "",
                  $"{asignados} expedientes con turno",
                  desde > hoy && asignados > 0 ? $" desde el {desde:yyyy-MM-dd}" : "",
                  ".",
                  omitidos > 0 ? $" {omitidos} sin cambio." : "",
                  errores.Count > 0 ? $" {errores.Count} fila(s) con error: " + string.Join("; ", erroresResumidos) + "." : "");
              // In the response, `iguales` holds the unchanged count and `omitidos` holds the
              // error count.
              return Ok(new { ok = true, cambiados = asignados, iguales = omitidos, omitidos = errores.Count, mensaje = resultadoCampos });
            }
            catch (Exception ex)
            {
                // Details go only to the log; the client gets a generic 500 message.
                _log.LogError(ex, "[TURNOS-MASIVO] Error al aplicar la asignación masiva");
                return StatusCode(500, new { mensaje = "No se pudo aplicar la asignación masiva." });
            }
        }
    }
}
