/*
 * Applies one shift change to up to 500 employee records. It cleans the id list and validates the
 * target shift and start date. It then loads each employee's current shift and group and marks
 * those with a closed period in range. Inside one transaction that holds an exclusive application
 * lock, it skips closed and other-group employees, applies the change to the rest, commits, and
 * returns counts with a readable notice. A helper checks a record against hire date, status and
 * payroll and returns a rejection message or null. Another helper takes an exclusive shift lock
 * inside a given transaction.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models;
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// Cambio masivo de turno de varios empleados en una sola transacción, con el
    /// mismo flujo de `Empleados` / `Turnos`.
    [HttpPost("personal/cambiar-turno-masivo")]
    public async Task<IActionResult> CambiarTurnoMasivo([FromBody] AsignarTurnoDto d)
    {
        // Deduplicar y quitar ceros/negativos — cada fila es un ExpedienteId.
        var expedientes = (d?.Expedientes ?? new List<int>())
            .Where(x => x > 0).Distinct().Take(500).ToList();
        // Empty covers a null body, a null list, or only zero or negative ids, so d is never null
        // past this check; the 500 cap applies after deduplication, and extra ids are dropped
        // without notice.
        if (expedientes.Count == 0)
            return BadRequest(new { mensaje = "Seleccione al menos un empleado." });

        // A zero or negative TurnoId becomes null; that null is passed to each change and turns
        // off both the existence check and the group filter.
        var turnoId       = (d.TurnoId is > 0)  ? d.TurnoId : null;
        // Taken from the server's local clock, so every date rule below counts from the server's
        // calendar day.
        var hoy           = DateTime.Now.Date;
        // Vigencia desde hoy por defecto; nunca en el pasado.
        var desde = (d.Desde ?? hoy).Date;
        // Accepted range is today through today plus 180 days, inclusive; e.g. with today 1 March,
        // 28 August passes and 29 August is rejected.
        if (desde < hoy)                           return BadRequest(new { mensaje = "La vigencia no puede iniciar antes de hoy: no se rechecan días ya transcurridos." });
        if (desde > hoy.AddDays(180))              return BadRequest(new { mensaje = "La vigencia no puede posponerse más de 6 meses." });

        var motivo = (d.Motivo ?? "").Trim();
        // An over-long reason is cut to its first 400 characters rather than rejected; a null
        // reason becomes an empty string.
        if (motivo.Length > 400) motivo = motivo[..400];

        try
        {
            using var db = Db();
            await db.OpenAsync();

            // Validaciones previas al cambio.
            if (turnoId != null && !await TurnosDatos.ExisteActivoAsync(db, turnoId.Value))
                return BadRequest(new { mensaje = "El turno elegido no existe o está inactivo." });

            // Checked once and passed unchanged to every per-employee change.
            bool horariosCompletos = await Modulos.Plataforma.Datos.EsquemaDatos.ExisteColumnaAsync(db, "TurnoHorarios", "HorariosCompletos");
            // Only records returned here are processed or counted; ids it does not return vanish
            // from every total.
            List<(int ExpedienteId, string? Nombre, int? TurnoActual, int? GrupoId, DateTime? DesdeActual)> empleados =
                await PersonalDatos.ParaAsignarTurnoAsync(db, expedientes);
            var omitidos = new List<string>();
            int aplicados = 0, sinCambio = 0;

            // Se excluyen los que ya tienen un cierre en el rango de la vigencia.
            var cerrados = new HashSet<int>();
            // One query per employee runs before the transaction opens; it only records ids, and
            // the skip happens in the loop below.
            foreach (var exp in empleados)
            {
                // Re-consulta fresca: el snapshot de la lista puede estar viejo.
                if (await CerradoEnRangoAsync(db, desde, hoy, exp.GrupoId)) cerrados.Add(exp.ExpedienteId);
            }

            // Null when no shift was chosen, so no employee is filtered by group.
            int? grupoTurno = turnoId != null ? await TurnosDatos.CentroDeAsync(db, turnoId.Value) : null;
            var fueraDeGrupo = new List<string>();

            // If an exception leaves the try before commit, disposing this transaction rolls back
            // every change made so far.
            using var tx = db.BeginTransaction();
            // The lock belongs to the transaction, so commit or rollback releases it; concurrent
            // bulk changes wait up to 10 seconds for each other.
            var bloqueo = await db.ExecuteScalarAsync<int>("DECLARE @r int; EXEC @r = sp_getapplock @Resource = 'Asistencia.CambioTurnoMasivo', @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 10000; SELECT @r;",
                transaction: tx, commandTimeout: 30);
            if (bloqueo < 0) { tx.Rollback(); return Conflict(new { mensaje = "Otro cambio masivo de turno está en curso; intente de nuevo." }); }
            foreach (var exp in empleados)
            {
                // The closed check runs first, so an employee who is both closed and outside the
                // group counts only as closed; a missing name shows as "#42" for id 42.
                if (cerrados.Contains(exp.ExpedienteId)) { omitidos.Add(exp.Nombre ?? $"#{exp.ExpedienteId}"); continue; }
                if (grupoTurno != null && exp.GrupoId != grupoTurno) { fueraDeGrupo.Add(exp.Nombre ?? $"#{exp.ExpedienteId}"); continue; }
                if (await CambiarTurnoAsync(db, tx, exp.ExpedienteId, exp.TurnoActual, exp.DesdeActual, turnoId, desde, motivo, horariosCompletos)) aplicados++;
                else sinCambio++;
            }
            // The call fails only when every loaded employee was outside the group; e.g. 3 outside
            // and 1 applied still commits, and an empty load commits with "No hubo cambios."
            if (aplicados == 0 && sinCambio == 0 && omitidos.Count == 0 && fueraDeGrupo.Count > 0) { tx.Rollback(); return BadRequest(new { mensaje = "No se encontró ningún empleado elegible."}); }

            tx.Commit();
            _log.LogInformation("Cambio masivo de turno: expediente {Exp} desde {Desde} → {Aplicados} empleados por {Usuario}", turnoId, desde, aplicados, Usuario);
            // E.g. 3 applied yields "3 empleados con turno aplicado."
            var aviso = aplicados == 0 ? "No hubo cambios." : aplicados == 1 ? "Turno actualizado." : aplicados + " empleados con turno aplicado.";
            if (desde > hoy && aplicados > 0) aviso += $" Rige desde {desde:dd/MM/yyyy}.";
            if (sinCambio > 0) aviso += $" {sinCambio} sin cambio efectivo (ya tenían ese mismo horario).";
            // At most five names are shown, followed by an ellipsis when there are more; e.g. 7
            // closed give five names and "…".
            if (omitidos.Count > 0) aviso += " Omitidos: " + string.Join(", ", omitidos.Take(5)) + (omitidos.Count > 5 ? "…" : "") + " (periodo ya cerrado).";
            if (fueraDeGrupo.Count > 0) aviso += " Omitidos: " + string.Join(", ", fueraDeGrupo.Take(5)) + (fueraDeGrupo.Count > 5 ? "…" : "") + " (el turno no corresponde a su grupo).";
            // The omitted count in the response adds both kinds of skip.
            return Ok(new { ok = true, mensaje = aviso, cambiados = aplicados, iguales = sinCambio, omitidos = omitidos.Count + fueraDeGrupo.Count });
        }
        catch (Exception ex) { _log.LogError(ex, "Error en cambio masivo de turno."); return StatusCode(500, new { mensaje = "No se pudieron cambiar los turnos." }); }
    }

    /// <summary>
    /// Returns null when the record passes or cannot be checked; otherwise it returns a message for
    /// the first rule that fails.
    /// </summary>
    private async Task<string?> ValidarExpedienteAsync(SqlConnection db, int expedienteId, DateTime fecha, IDbTransaction? tx = null)
    {
        var dia = fecha.Date;
        var ficha = await PersonalDatos.ParaBajaAsync<FichaPersonal>(db, expedienteId, tx);
        if (ficha == null) return null;
        var nombre = string.IsNullOrWhiteSpace(ficha.Nombre) ? "(sin nombre)" : ficha.Nombre.Trim();
        if (ficha.FechaIngreso is DateTime ingreso && dia < ingreso.Date)
            return $"{nombre} no inicia nómina hasta {ingreso:dd/MM/yyyy}; no aplica al {dia:dd/MM/yyyy}.";
        // A status other than Activo, compared trimmed and case-insensitively, still passes on or
        // before the recorded end date; e.g. an end date of 10 May passes for 10 May and fails for
        // 11 May.
        if (!string.Equals((ficha.Estatus ?? "").Trim(), "Activo", StringComparison.OrdinalIgnoreCase)
            && !(ficha.FechaBaja is DateTime bajaFicha && dia <= bajaFicha.Date))
            return nombre + " ya no está activo en la nómina" + (ficha.FechaBaja is DateTime fb ? $", dado de baja el {fb:dd/MM/yyyy}" : "") + ".";

        // No payroll check is possible without a code.
        if (string.IsNullOrWhiteSpace(ficha.Codigo)) return null; // sin código no se puede contrastar contra nómina
        try
        {
            // Any failure while reaching payroll is logged as a warning and the check passes.
            var ctx = await NominaAsync();
            if (ctx == null || !ctx.Resolved) return null;
            using var nomDb = new SqlConnection(ctx.ConnectionString);
            var empleadoNomina = await Datos.NominaLecturaDatos.EstadoEmpleadoAsync<EstadoNomina>(nomDb, ficha.Codigo);
            if (empleadoNomina != null)
            {
                // Fails only for an exact "Baja" state with an end date after 1900 that falls
                // before the day being checked.
                if ((empleadoNomina.Estado ?? "").Trim() == "Baja" && empleadoNomina.Baja is DateTime baja && baja.Year > 1900 && dia > baja.Date)
                    return $"Nómina: {nombre} ya no está vigente (baja {baja:dd/MM/yyyy}).";
            }
        }
        catch (Exception e) { _log.LogWarning(e, "ExpedienteId {Expediente}: no se pudo contrastar contra la tabla de personal de nómina.", expedienteId); }
        return null;
    }

    /// <summary>
    /// True when sp_getapplock returns zero or more, meaning the lock was granted; negative codes
    /// mean timeout, cancellation or error.
    /// </summary>
    private static async Task<bool> BloquearTurnosAsync(IDbConnection db, IDbTransaction tx)
    {
        return await db.ExecuteScalarAsync<int>("DECLARE @r int; EXEC @r = sp_getapplock @Resource = 'Asistencia.Turnos', @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 10000; SELECT @r;",
            transaction: tx, commandTimeout: 30) >= 0;
    }

    private sealed record FichaPersonal(string Nombre, DateTime? FechaIngreso, string? Estatus, DateTime? FechaBaja, string? Codigo);
    private sealed record EstadoNomina(string? Estado, DateTime? Baja);
}
