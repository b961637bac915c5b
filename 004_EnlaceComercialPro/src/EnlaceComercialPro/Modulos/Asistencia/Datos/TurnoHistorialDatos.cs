/*
 * Reads and rewrites an employee's shift-period history, with each method running a named SQL text
 * from SqlLoader through Dapper. Writes need the caller's transaction, and TramosAsync takes an
 * optional one so its read can share it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static class TurnoHistorialDatos
{
    /// <summary>
    /// Materialises every period with ToList. TurnoId and Ini are required, while Fin and
    /// PatronTurnoId are nullable.
    /// </summary>
    public static async Task<List<(int TurnoId, DateTime Ini, DateTime? Fin, int? PatronTurnoId)>> TramosAsync(
        IDbConnection db, int expedienteId, IDbTransaction? tx)
        => (await db.QueryAsync<(int TurnoId, DateTime Ini, DateTime? Fin, int? PatronTurnoId)>(SqlLoader.Cargar("Asistencia.TurnoHistorialTramos"), new { id = expedienteId }, tx)).ToList();

    /// <summary>
    /// A null turnoId is bound unchanged as t.
    /// </summary>
    public static Task InsertarTramoAnteriorAsync(IDbConnection db, int expedienteId, int? turnoId, DateTime ini, DateTime fin, IDbTransaction tx)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.TurnoHistorialInsertarTramoAnterior"), new { id = expedienteId, t = turnoId, ini, fin }, tx);

    /// <summary>
    /// Both turnoId and motivo may be null, and they are bound unchanged.
    /// </summary>
    public static Task ReemplazarDesdeAsync(IDbConnection db, int expedienteId, DateTime desde, int? turnoId, string? motivo, string usuario, IDbTransaction tx)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.TurnoHistorialReemplazarDesde"), new { id = expedienteId, desde, turno = turnoId, m = motivo, u = usuario }, tx);

    /// <summary>
    /// Returns Dapper's sequence directly, without ToList, and runs outside any transaction.
    /// </summary>
    public static Task<IEnumerable<(int Id, DateTime Inicio, DateTime? Fin, string? Turno, string? Centro, string Motivo, string Origen, string Usr, DateTime Fecha)>> HistorialAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync<(int Id, DateTime Inicio, DateTime? Fin, string? Turno, string? Centro, string Motivo, string Origen, string Usr, DateTime Fecha)>(SqlLoader.Cargar("Asistencia.TurnoHistorialHistorial"), new { expedienteId });
}
