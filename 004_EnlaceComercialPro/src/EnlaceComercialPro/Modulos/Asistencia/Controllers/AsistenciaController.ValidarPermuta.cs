/*
 * Validates a proposed schedule swap between two employees and, on success, builds one DiaPermuta
 * per calendar day pairing both employees' shifts. Checks that need no query run first, then
 * employee status and workplace, access scope, closed records and locks. Shift data is then loaded
 * once and resolved day by day. The first failing check returns its message along with whichever
 * employees were already loaded, and a null error means the day list is complete.
 */
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// excluirPermuta is used only in the lock lookup.
    /// </summary>
    private async Task<(string? Error, List<DiaPermuta> Dias, EmpPerm? EmpA, EmpPerm? EmpB)> ValidarPermutaAsync(
        SqlConnection db, int idA, int idB, DateTime desde, DateTime hasta, int? excluirPermuta)
    {
        // The list is returned on every path, so a failure inside the loop still returns the days
        // validated before it.
        var dias = new List<DiaPermuta>();

        // ====== Validaciones (datos antes que personal) ======
        if (idA <= 0 || idB <= 0 || idA == idB) return ("Selecciona a dos empleados distintos para intercambiar sus horarios.", dias, null, null);

        if (hasta < desde) return ("El rango de fechas está invertido: la fecha final no puede ser anterior a la inicial.", dias, null, null);
        // A difference of exactly 90 days passes, so up to 91 days can be listed.
        if ((hasta - desde).TotalDays > 90) return ("El rango máximo para una permuta es de 90 días.", dias, null, null);
        // Only the start date is checked against the 31-day window.
        if (desde < DateTime.Today.AddDays(-31)) return ("No se pueden modificar horarios de hace más de 31 días.", dias, null, null);

        var empMap = await ObtenerEmpPermAsync(db, new[] { idA, idB });
        var empA = empMap.FirstOrDefault(e => e.Id == idA);
        var empB = empMap.FirstOrDefault(e => e.Id == idB);
        if (empA == null || empB == null) return ("No se encontró alguno de los empleados seleccionados.", dias, empA, empB);
        if (Sql.Eq(empA!.Estatus, "baja") || Sql.Eq(empB!.Estatus, "baja")) return ("No se pueden intercambiar horarios con empleados dados de baja.", dias, empA, empB);
        // A null workplace on A rejects even when B's is also null, which the inequality alone
        // would let through.
        if (empA.CentroTrabajoId == null || empA.CentroTrabajoId != empB.CentroTrabajoId) return ("Solo se pueden intercambiar horarios entre empleados del mismo centro de trabajo.", dias, empA, empB);

        // Because of short-circuiting, B is not checked when A is already out of scope.
        if (await FueraDeAlcanceAsync(db, idA) || await FueraDeAlcanceAsync(db, idB)) return ("No puedes gestionar asistencia de alguno de los empleados seleccionados.", dias, empA, empB);

        if (await CerradoEnRangoAsync(db, desde, hasta, empA.CentroTrabajoId)) return ("Ya hay asistencia generada/cerrada en el rango solicitado. Cancela primero los registros y vuelve a intentarlo.", dias, empA, empB);

        var (bloqueados, mensaje) = await PeriodosEvaluacion.ObtenerLeyendaBloqueoAsync(db, idA, idB, desde, hasta, excluirPermuta);
        if (bloqueados > 0) return (mensaje + " No se puede intercambiar el rango.", dias, empA, empB);

        var turnos = await ObtenerTurnosAsync(db, null);
        var hist = await AsistenciaCalculo.HistorialPorPermutaManualAsync(db, new[] { idA, idB }, desde, hasta, true);
        var roles = await AsistenciaCalculo.RolDescansoPorEmpleadoAsync(db, new[] { idA, idB }, desde, hasta);

        // Reuses the shifts, history and rest roles loaded once above for every day in the range.
        AsistenciaCalculo.Turno? App(EmpPerm emp, DateTime dia) => TurnoDelDia(emp, dia, turnos, hist, roles);

        for (var te = desde.Date; te <= hasta.Date; te = te.AddDays(1))
        {
            var ea = App(empA, te);
            var eb = App(empB, te);
            // When both lack a shift, the message names A.
            if (ea == null || eb == null) return ($"{(ea == null ? empA.Nombre : empB.Nombre)} no tiene un horario vigente asignado el {te:dd/MM/yyyy}.", dias, empA, empB);
            if (!ea.Labora(te) || !eb.Labora(te)) return ($"{(!ea.Labora(te) ? empA.Nombre : empB.Nombre)} tiene día de descanso el {te:dd/MM/yyyy}. Los dos empleados deben tener jornada ese día.", dias, empA, empB);
            // Identical entry and exit times on any single day reject the whole range, even if
            // other days differ.
            if (ea.HoraEntrada == eb.HoraEntrada && ea.HoraSalida == eb.HoraSalida) return ($"El {te:dd/MM/yyyy} ambos empleados tienen el mismo horario ({Hor(ea)}); el intercambio no realiza ningún cambio.", dias, empA, empB);
            dias.Add(new DiaPermuta(te, ea, eb));
        }

        return (null, dias, empA, empB);
    }
}
