/*
 * What SynoBex's AsistenciaController.EstadoTurnosCpq.cs (the payroll-shift bridge status) calls, joined to the
 * module's readers: the payroll shift catalogue and assignments (NominaLecturaDatos), the local
 * shifts (TurnosDatos). Staff and payroll employees are matched by code (the staff Codigo is the
 * payroll CodigoEmpleado, as the kiosk's number lookup uses it); an assignment names its shift by
 * key and periodicity, which finds the catalogue row. No payroll reader gives an employee's state,
 * so EstadoCpq stays empty. The name limit and the current-state list are chosen.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private const int MaxNombres = 50;
    private static readonly string[] EstadosVigentesCpq = { "A", "ALTA", "ACTIVO" };

    private static string NomTurnoCpq(string? nombre) => (nombre ?? "").Trim();

    private static Task<bool> HayCpqAsync(IDbConnection db, IDbTransaction? tx) => NominaLecturaDatos.HayTurnosAsync(db, tx);
    private static Task<List<TurnoCpq>> CatalogoTurnosCpqAsync(IDbConnection db, IDbTransaction? tx) => NominaLecturaDatos.CatalogoTurnosAsync(db, tx);
    private static Task<List<TurnoEnlace>> TurnosEnlaceAsync(IDbConnection db) => TurnosDatos.ActivosResumenAsync(db);
    private static Task<List<TurnoCentroRow>> LeerTurnosCentroAsync(IDbConnection db, int centroId, IDbTransaction? tx) => TurnosDatos.DelCentroAsync(db, centroId, tx);

    /// <summary>Personal activo con el turno que la nómina le asigna (IdTurnoCpq, null sin asignación).</summary>
    private static async Task<List<EmpCpqTurno>> EmpleadosTurnoCpqAsync(IDbConnection db, IDbTransaction? tx)
    {
        var catalogo = await NominaLecturaDatos.CatalogoTurnosAsync(db, tx);
        var asignados = await NominaLecturaDatos.EmpleadosConTurnoAsync(db, tx);
        var numeros = (await NominaLecturaDatos.CodigosEmpleadoAsync(db))
            .GroupBy(x => (x.Codigo ?? "").Trim()).ToDictionary(g => g.Key, g => g.First().N);
        var centros = (await PersonalDatos.CentrosActivosAsync(db)).ToDictionary(x => x.Id, x => x.Nombre);
        var personal = (await db.QueryAsync<EmpCpqTurno>(
            "SELECT Id, NombreCompleto AS Nombre, CentroTrabajoId AS CentroId, Codigo FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO'",
            transaction: tx)).ToList();
        foreach (var e in personal)
        {
            e.Centro = e.CentroId is int c && centros.TryGetValue(c, out var n) ? n : null;
            if (string.IsNullOrWhiteSpace(e.Codigo) || !numeros.TryGetValue(e.Codigo.Trim(), out var num)) continue;
            e.IdTurnoCpq = asignados.Where(a => a.IDEmpleado == num)
                .Select(a => catalogo.FirstOrDefault(t => t.CVEJornada == a.CVEJornada && t.IDPeriodicidad == a.IDPeriodicidad))
                .FirstOrDefault(t => t != null)?.IdTurno;
        }
        return personal;
    }
}
