/*
 * Thin data-access helpers that the attendance controller uses for shift history, rest-day changes
 * and cancelling incidences. Most pass straight through to a data class (TurnoHistorialDatos,
 * DescansosDatos) or run an IncidenciasSql statement through Dapper. The shift-history writers
 * take the caller's transaction, so they commit or roll back together with it.
 * HistorialTurnosAsync sorts the periods by start, strips the time of day and numbers them from 1.
 * The incidence helpers run without a transaction, and deleting a payroll movement uses its own
 * connection built from a separate connection string.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

// Members of the controller written from their callers in the CambiosExpediente piece (shift change with its
// history, rest-day change, incidence cancel).
public partial class AsistenciaController
{
    // The employee's shift periods in order; Id is the period's position (1-based), 0 = none.
    private static async Task<List<(int Id, DateTime Desde, int? Turno)>> HistorialTurnosAsync(IDbConnection db, int expedienteId, IDbTransaction tx) =>
        (await TurnoHistorialDatos.TramosAsync(db, expedienteId, tx))
            .OrderBy(t => t.Ini)
            .Select((t, i) => (i + 1, t.Ini.Date, (int?)t.TurnoId))
            .ToList();

    private static Task InsertarTramoTurnoAsync(IDbConnection db, int expedienteId, int? turnoId, DateTime ini, DateTime fin, IDbTransaction tx) =>
        TurnoHistorialDatos.InsertarTramoAnteriorAsync(db, expedienteId, turnoId, ini, fin, tx);

    private static Task RegistrarCambioTurnoAsync(IDbConnection db, int expedienteId, DateTime desde, int? turnoId, string? motivo, string usuario, IDbTransaction tx) =>
        TurnoHistorialDatos.ReemplazarDesdeAsync(db, expedienteId, desde, turnoId, motivo, usuario, tx);

    /// <summary>
    /// Writes turnoId exactly as given, so a null clears the employee's current shift.
    /// </summary>
    private static Task ActualizarTurnoEmpleadoAsync(IDbConnection db, int expedienteId, int? turnoId, string usuario, IDbTransaction tx) =>
        db.ExecuteAsync("UPDATE ECP_EmpleadoExpediente SET TurnoId=@t WHERE Id=@id", new { t = turnoId, id = expedienteId }, tx);

    /// <summary>
    /// Yields true only when OBJECT_ID finds dbo.AsistenciaDescansoCambio; the CASE turns a null
    /// lookup into 0.
    /// </summary>
    private static async Task<bool> TablaCambiosDescansoAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(N'dbo.AsistenciaDescansoCambio') IS NULL THEN 0 ELSE 1 END") == 1;

    // Id 0 when the file does not exist; EmpresaId is the employee's work centre.
    private static Task<(int Id, int? EmpresaId)> DatosExpedienteAsync(IDbConnection db, int expedienteId) =>
        db.QueryFirstOrDefaultAsync<(int, int?)>("SELECT Id, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id = expedienteId });

    private static Task GuardarCambioDescansoAsync(IDbConnection db, int expedienteId, DateTime fecha, bool labora, string? motivo, string usuario) =>
        DescansosDatos.GuardarCambioAsync(db, expedienteId, fecha, labora, motivo!, usuario);

    /// <summary>
    /// When no row matches, Dapper returns the default tuple, so Id is 0 and Estado and Solicitante
    /// are null.
    /// </summary>
    private static Task<(int Id, string Estado, DateTime Desde, DateTime Hasta, int? EmpresaId, string Solicitante)> SolicitudIncidenciaAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, string, DateTime, DateTime, int?, string)>(IncidenciasSql.Solicitud, new { id });

    private static Task<bool> TablaVinculoNominaAsync(IDbConnection db) => IncidenciasSql.TablaVinculo(db);

    private static Task<(int? MovimientoId, bool? Aplicado, string Base)> VinculoNominaAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int?, bool?, string)>(IncidenciasSql.Vinculo, new { id });

    private static async Task<bool> EliminarMovimientoNominaAsync(string conexionNomina, int movimientoId)
    {
        // This connection targets the payroll database named by conexionNomina, not the attendance
        // one, and is disposed when the method returns.
        await using var db = new SqlConnection(conexionNomina);
        // True when the delete affected at least one row, false when no movement matched the id.
        return await db.ExecuteAsync(IncidenciasSql.EliminarMovimiento, new { id = movimientoId }) > 0;
    }

    private static Task DesvincularNominaAsync(IDbConnection db, int id) => db.ExecuteAsync(IncidenciasSql.Desvincular, new { id });

    private static Task CancelarIncidenciaAsync(IDbConnection db, int id, string usuario, string nota) =>
        db.ExecuteAsync(IncidenciasSql.Cancelar, new { id, u = usuario, nota });

    private sealed partial class ContextoGestion
    {
        /// <summary>
        /// Authorizing for a centre needs exactly the same right as managing it, for any centre id
        /// including null.
        /// </summary>
        public bool PuedeAutorizar(int? centroId) => Gestiona(centroId);
    }
}
