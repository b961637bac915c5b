/*
 * Readers of a work centre for the attendance screens, written from their callers
 * (AsistenciaController.TurnosCentro.cs, AsistenciaController.TurnosDepto.cs): the centre's name and its active employees with department, shift and hire date.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaPermisos
{
    /// <summary>The function a centre is read for by the payroll side of attendance.</summary>
    public const string PermisoNomina = "nomina";

    /// <summary>The centre's name; <paramref name="permiso"/> names the function it is read for.</summary>
    public static Task<string?> EmpArea(IDbConnection db, int centroId, string permiso) =>
        PersonalDatos.NombreCentroAsync(db, centroId);

    public static async Task<List<EmpDepto>> EmpleadosDeCentro(IDbConnection db, int centroId, IDbTransaction? tx = null) =>
        (await db.QueryAsync<EmpDepto>(
            @"SELECT e.Id, e.NombreCompleto AS Nombre, e.Codigo, d.Nombre AS Departamento, e.TurnoId, e.IngresoFecha AS FechaIngreso
              FROM ECP_EmpleadoExpediente e LEFT JOIN ECP_DepartamentoTrabajo d ON d.Id = e.DepartamentoId
              WHERE e.CentroTrabajoId = @c AND e.Estatus = 'ACTIVO' ORDER BY e.NombreCompleto",
            new { c = centroId }, tx)).ToList();
}
