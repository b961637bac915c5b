/*
 * Shift-catalogue reads and writes the attendance controller calls under this name, written from its
 * callers. Each member hands the work to the data class that already does it (TurnosDatos,
 * PersonalDatos); the two reads with no such class run statements of AsistenciaDatosSql, whose
 * contents are not in the source.
 */
using System.Data;
using Dapper;
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static partial class AsistenciaDatos
{
    public static async Task<List<(int Id, string Nombre, string? Rotacion, int? CentroId)>> TurnosListarAsync(IDbConnection db)
        => (await db.QueryAsync<(int Id, string Nombre, string? Rotacion, int? CentroId)>(AsistenciaDatosSql.TurnosListar)).ToList();

    public static Task<List<AsistenciaCalculo.Turno>> TurnosActivosPorIdsAsync(IDbConnection db, List<int> ids)
        => TurnosDatos.PorIdsAsync(db, ids);

    public static Task<bool> CentroTrabajoExisteAsync(IDbConnection db, int centroId)
        => PersonalDatos.CentroExisteAsync(db, centroId);

    /// <summary>Un turno general puede quedar sin centro de trabajo.</summary>
    public static Task<bool> TurnoEsCentroDefaultAsync(IDbConnection db, int turnoId)
        => TurnosDatos.EsGeneralAsync(db, turnoId);

    public static Task<int> TurnoTieneExpedientesFueraDeCentroAsync(IDbConnection db, int turnoId, int centroId)
        => PersonalDatos.ActivosConTurnoDeOtroCentroAsync(db, turnoId, centroId);

    public static Task<bool> TurnoNombreDuplicadoAsync(IDbConnection db, int centroId, string nombre, int idExcluir)
        => TurnosDatos.NombreRepetidoAsync(db, centroId, nombre, idExcluir);

    public static Task<int> TurnoGuardarAsync(IDbConnection db, int id, TurnosDatos.TurnoGuardar t)
        => TurnosDatos.ActualizarAsync(db, id, t);

    public static Task TurnoGuardarAsync(IDbConnection db, TurnosDatos.TurnoGuardar t)
        => TurnosDatos.InsertarAsync(db, t);

    public static Task<IEnumerable<(int Id, DateTime Desde, DateTime? Hasta, string? Turno, string? Entrada, string? Salida, string? Motivo, string? Usuario, DateTime Fecha)>>
        HistorialEmpleadoAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync<(int Id, DateTime Desde, DateTime? Hasta, string? Turno, string? Entrada, string? Salida, string? Motivo, string? Usuario, DateTime Fecha)>(
            AsistenciaDatosSql.HistorialEmpleado, new { expedienteId });
}
