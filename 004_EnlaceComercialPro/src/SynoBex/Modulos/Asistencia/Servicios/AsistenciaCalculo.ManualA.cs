/*
 * Members of AsistenciaCalculo that the employee app's week and log (SynoBex AsistenciaController.AppEmpleado.cs)
 * call, written from that caller over the module's own helpers: whether a table exists, the employee
 * file and centre of an app employee, and today in the centre's time zone.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    public static Task<bool> ExisteTablaAsync(IDbConnection db, string tabla, IDbTransaction? tx)
        => db.ExisteTablaAsync(tabla, tx);

    /// <summary>Id y centro del expediente del empleado; Id 0 si no se encontró.</summary>
    public static Task<(int Id, int? CentroId)> ResolverEmpleadoAsync(IDbConnection db, int expedienteId)
        => PersonalDatos.IdYCentroAsync(db, expedienteId);

    /// <summary>Fecha y hora actuales en el huso del centro (si no, el de la empresa).</summary>
    public static async Task<DateTime> HoyCentroAsync(IDbConnection db, int? centroId)
        => (await RelojAsistencia.MapaAsync(db)).Ahora(centroId);
}
