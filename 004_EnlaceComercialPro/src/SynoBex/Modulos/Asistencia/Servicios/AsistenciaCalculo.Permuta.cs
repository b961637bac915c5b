/*
 * Members of AsistenciaCalculo that the attendance controller's shift swap (AsistenciaController.ValidarPermuta.cs) calls and that
 * the class lacks, written from that caller: the shift history spans and the rest rosters of a few
 * employees over a range.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    /// <summary>
    /// Tramos del historial de turnos de cada empleado que tocan el rango. The last flag carries the
    /// caller's setting and does not change the read.
    /// </summary>
    public static async Task<Dictionary<int, List<(int TurnoId, DateTime Ini, DateTime? Fin, int? PatronTurnoId)>>>
        HistorialPorPermutaManualAsync(IDbConnection db, int[] ids, DateTime desde, DateTime hasta, bool manual)
    {
        var res = new Dictionary<int, List<(int TurnoId, DateTime Ini, DateTime? Fin, int? PatronTurnoId)>>();
        foreach (var id in ids.Distinct())
            res[id] = (await TurnoHistorialDatos.TramosAsync(db, id, null))
                .Where(t => t.Ini.Date <= hasta.Date && (t.Fin == null || t.Fin.Value.Date >= desde.Date)).ToList();
        return res;
    }

    public static Task<Dictionary<int, RolDescanso>> RolDescansoPorEmpleadoAsync(IDbConnection db, int[] ids, DateTime desde, DateTime hasta)
        => AsistenciaDescanso.CargarAsync(db, ids, desde, hasta);
}
