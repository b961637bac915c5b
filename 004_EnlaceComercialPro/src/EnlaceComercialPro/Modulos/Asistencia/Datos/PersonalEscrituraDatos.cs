/*
 * Writes attendance settings onto an employee record (expediente): badge token, shift, rest-day
 * pattern, PIN hash and work centre, plus centre history and periods. Every method loads a named
 * SQL text through SqlLoader and runs it with Dapper or the Ejecutar extension, binding parameters
 * from an anonymous object. Methods that require an IDbTransaction must be called inside the
 * caller's open transaction, while a nullable one accepts null. PonerDescansoDesdeAsync is the
 * only multi-step path: it reads two periods and then writes, all in one transaction.
 * CrearCentroAsync returns a centre Id that the other centre methods take as centroId.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

// Escrituras SQL de Asistencia sobre el personal (Dapper).
public static class PersonalEscrituraDatos
{
    /// <summary>
    /// Binds the new token as t and the user as u, and returns whatever count Ejecutar reports.
    /// </summary>
    public static Task<int> ReponerGafeteAsync(IDbConnection db, int expedienteId, string token, string usuario)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalReponerGafete"),
            new { t = token, u = usuario, expedienteId });

    /// <summary>
    /// A null turnoId is bound unchanged as turno, and the write joins the caller's transaction.
    /// </summary>
    public static Task PonerTurnoAsync(IDbConnection db, int expedienteId, int? turnoId, string usuario, IDbTransaction tx)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalPonerTurno"),
            new { turno = turnoId, id = expedienteId, u = usuario }, tx);

    // Fija el patron de descanso y su inicio.
    public static Task<int> PonerDescansoAsync(IDbConnection db, int expedienteId, string patron,
        DateTime? inicio, string usuario)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalPonerDescanso"),
            new { p = patron, ini = inicio, u = usuario, expedienteId });

    // true solo si la consulta del historial de descanso devuelve 1.
    public static async Task<bool> HistorialDescansoAsync(IDbConnection db)
        => await db.ExecuteScalarAsync<int?>(SqlLoader.Cargar("Asistencia.HistorialDescansoCandidatos")) == 1;

    // Cierra el tramo vigente el dia ANTERIOR a `desde` (el tramo nuevo arranca ese dia
    // exacto) y fija el patron nuevo que rige DESDE `desde`. Sin tramo vigente devuelve 0.
    public static async Task<int> PonerDescansoDesdeAsync(IDbConnection db, IDbTransaction? tx,
        int expedienteId, string patron, DateTime? inicio, DateTime desde, string usuario)
    {
        // If no row comes back, Dapper yields the default tuple, so Id is 0. The tx is passed so
        // the read runs within the caller's transaction.
        var vigente = await db.QueryFirstOrDefaultAsync<(int Id, string Patron, DateTime? Ini)>(SqlLoader.Cargar("Asistencia.PersonalTramoVigente"), new { expedienteId }, tx);
        // An Id of 0 means there is no current period, so nothing is written.
        if (vigente.Id == 0) return 0;
        // Dropping the time means a desde of day D at 14:30 gives an ingreso of D at midnight and
        // a hasta of D minus one day.
        var ingreso = desde.Date;
        var hasta = ingreso.AddDays(-1);
        // Looks for a period that matches the day before, again getting Id 0 when none is found.
        var tramo = await db.QueryFirstOrDefaultAsync<(int Id, string? Patron, DateTime? Ini)>(SqlLoader.Cargar("Asistencia.PersonalDescansoTramoCoincidente"), new { expedienteId, hasta }, tx);
        // Prefers the matching period's pattern and start and falls back to the current period's,
        // so p0 and i0 are never taken from an empty tuple.
        var pref = tramo.Id == 0 ? vigente.Patron : tramo.Patron; var inifil = tramo.Id == 0 ? vigente.Ini : tramo.Ini;
        // A single statement receives both the closing values (hasta, p0, i0) and the new pattern
        // and start (p, ini).
        await db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalPonerDescansoDesde"), new { expedienteId, hasta, p0 = pref, i0 = inifil, p = patron, ini = inicio, u = usuario }, tx);
        // Returns 1 whatever count the write reports.
        return 1;
    }

    // Sobreescribe el hash del PIN en el expediente (por ExpedienteId).
    public static Task PonerPinAsync(IDbConnection db, int expedienteId, string hash, IDbTransaction tx)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalPonerPin"),
            new { h = hash, id = expedienteId }, tx);

    // Limpia el PIN del expediente.
    public static Task<int> QuitarPinAsync(IDbConnection db, int expedienteId)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalQuitarPin"), new { id = expedienteId });

    // Crea un centro nuevo y devuelve su Id. Tx opcional.
    public static Task<int> CrearCentroAsync(IDbConnection db, string nombre, string usuario, IDbTransaction? tx)
        => db.ExecuteScalarAsync<int>(SqlLoader.Cargar("Asistencia.PersonalCrearCentro"), new { n = nombre, u = usuario }, tx);

    // Asigna el centro al expediente si todavia no tiene uno. Tx opcional.
    public static Task<int> AsignarCentroSiNoTieneAsync(IDbConnection db, int expedienteId, int centroId, string usuario, IDbTransaction? tx)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.PersonalAsignarCentroSiNoTiene"),
            new { mid = centroId, id = expedienteId, u = usuario }, tx);

    // Anota el movimiento en el historial de centros.
    public static Task HistorialCentroAsync(IDbConnection db, int expedienteId, int centroId,
        string usuario, string motivo, DateTime fecha, bool conFechaEfectiva, IDbTransaction? tx)
        => db.Ejecutar(
            SqlLoader.Cargar(conFechaEfectiva ? "Historial.CentroMovimientoFecha" : "Historial.CentroMovimiento"),
            new { id = expedienteId, mid = centroId, u = usuario, m = motivo, f = fecha },
            tx);

    // Abre el periodo vigente de centro del expediente.
    public static Task AbrirPeriodoCentroAsync(IDbConnection db, int expedienteId, int centroId,
        DateTime inicio, string motivo, string usuario, IDbTransaction tx)
        => db.Ejecutar(
            SqlLoader.Cargar("Historial.CentroPeriodoAbrir"),
            new { id = expedienteId, mid = centroId, ini = inicio, m = motivo, u = usuario }, tx);
}
