/*
 * Stores and reads an employee's rest-day changes in AsistenciaDescansoCambio, keyed by
 * ExpedienteCodigo. Each row records a date, whether the employee works that day, a reason, and
 * who captured it and when. This class only inserts and deletes rows and never updates them.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Cambios de día de descanso guardados por expediente.</summary>
public static class DescansosDatos
{
    /// <summary>Los cambios de un expediente a partir de <paramref name="desde"/>, en
    /// el orden en que aplican.</summary>
    public static async Task<List<object>> CambiosDesdeAsync(
        IDbConnection db, int expedienteId, DateTime desde) =>
        (await db.QueryAsync(
            @"SELECT Id, Fecha, Labora, Motivo, CapturadoPor, CapturadoEl
                FROM AsistenciaDescansoCambio
               WHERE ExpedienteCodigo = @expedienteId AND Fecha >= @desde
               ORDER BY Fecha, Id",
            new { expedienteId, desde })).ToList();

    /// <summary>
    /// Every call adds a new row, even for a date that already has a change. CambiosDesdeAsync then
    /// lists both, with the later Id after the earlier one. The capture time comes from the
    /// database clock.
    /// </summary>
    public static Task GuardarCambioAsync(
        IDbConnection db, int expedienteId, DateTime fecha, bool labora, string motivo, string usuario) =>
        db.ExecuteAsync(
            @"INSERT INTO AsistenciaDescansoCambio
                (ExpedienteCodigo, Fecha, Labora, Motivo, CapturadoPor, CapturadoEl)
              VALUES (@expedienteId, @f, @l, @m, @u, GETDATE())",
            new { expedienteId, f = fecha, l = labora, m = motivo, u = usuario });

    /// <summary>
    /// Returns the default tuple when no row has this Id, so Expediente and Id are both 0.
    /// </summary>
    public static Task<(int Expediente, int Id, DateTime Fecha, int? EmpresaId)> CambioAsync(
        IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, int, DateTime, int?)>(
            @"SELECT ExpedienteCodigo, Id, Fecha, EmpresaId FROM AsistenciaDescansoCambio WHERE Id = @id",
            new { id });

    /// <summary>
    /// Removes the row outright, unlike closings, which are only flagged as deleted.
    /// </summary>
    public static Task EliminarCambioAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("DELETE FROM AsistenciaDescansoCambio WHERE Id = @id", new { id });
}
