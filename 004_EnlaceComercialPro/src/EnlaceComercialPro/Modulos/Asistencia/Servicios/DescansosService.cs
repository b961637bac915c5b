/*
 * Per-day shift and rest-roster readers as the attendance controller names them, joined to the
 * module's shift history (AsistenciaTurnoHist) and rest roster (AsistenciaDescanso).
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class DescansosService
{
    /// <summary>Shift periods of each employee in the range (rotations and dated changes).</summary>
    public static Task<Dictionary<int, List<TurnoPeriodo>>> TurnoRotacionPorDiaAsync(IDbConnection db,
        IEnumerable<int> expedientes, DateTime desde, DateTime hasta, bool sinPermutas) =>
        AsistenciaTurnoHist.CargarAsync(db, expedientes, desde, hasta, sinPermutas);

    /// <summary>The shift the employee has on that day: the period's, else the assigned one.</summary>
    public static int? HasValue(this Dictionary<int, List<TurnoPeriodo>> periodos, int expedienteId, DateTime fecha, int? actual) =>
        AsistenciaTurnoHist.TurnoEn(periodos, expedienteId, fecha, actual);

    /// <summary>The rest roster of each employee (pattern, earlier rosters and day overrides).</summary>
    public static Task<Dictionary<int, RolDescanso>> RolPorEmpleadoOEfectivoAsync(IDbConnection db,
        IEnumerable<int> expedientes, DateTime desde, DateTime hasta) =>
        AsistenciaDescanso.CargarAsync(db, expedientes, desde, hasta);

    public static AsistenciaCalculo.Turno ConRolDescanso(AsistenciaCalculo.Turno t, Dictionary<int, RolDescanso> roles, int expedienteId) =>
        AsistenciaDescanso.Aplicar(t, roles, expedienteId);
}
