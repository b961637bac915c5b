/*
 * Each period operation is a single Dapper call on a connection the caller supplies, and the SQL
 * text comes from nsj.dltz by a fixed number for each operation. Reads return rows mapped to the
 * caller's type T, a dynamic list, a tuple or a scalar, while writes return the affected-row count
 * from ExecuteAsync. Most methods take the caller's transaction, so commit and rollback belong to
 * the caller; ListaAsync and CentroUsadoAsync run outside any transaction. The class keeps no
 * state between calls.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

using System.Data;
using Dapper;

/// <summary>
/// Persiste las sesiones de centro de los expedientes: consulta, alta, cierre,
/// reapertura, cambio de centro, edición y borrado.
/// </summary>
public static class PeriodosDatos
{
    /// <summary>¿Existe la tabla de sesiones en esta base?</summary>
    public static async Task<bool> ExisteTablaAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // The scalar is read as int? so an empty result gives null instead of throwing; only an
        // exact 1 counts as present, so null or any other value yields false.
        int? existe = await db.ExecuteScalarAsync<int?>(nsj.dltz(19254), null, tx);
        return existe == 1;
    }

    /// <summary>
    /// A null expedienteId is bound as a database null; the result is the affected-row count.
    /// </summary>
    public static Task<int> SincronizarAsync(IDbConnection db, int? expedienteId = null, IDbTransaction? tx = null)
        => db.ExecuteAsync(nsj.dltz(20811), new { expedienteId }, tx);

    /// <summary>
    /// Dapper expands the ids sequence into a list parameter, one value per element.
    /// </summary>
    public static Task<IEnumerable<T>> ExpedientesAsync<T>(IDbConnection db, IDbTransaction tx, IEnumerable<int> ids)
        => db.QueryAsync<T>(nsj.dltz(20812), new { ids }, tx);

    /// <summary>
    /// Returns default(T), which is null for reference types, when no row comes back.
    /// </summary>
    public static Task<T?> ExpedienteAsync<T>(IDbConnection db, int id, IDbTransaction? tx = null)
        => db.QueryFirstOrDefaultAsync<T>(nsj.dltz(20813), new { id }, tx);

    public static Task<IEnumerable<T>> DeExpedienteAsync<T>(IDbConnection db, IDbTransaction tx, int expedienteId)
        => db.QueryAsync<T>(nsj.dltz(20814), new { id = expedienteId }, tx);

    /// <summary>
    /// Both the period id and the case-file id are bound; the result is default(T) when nothing
    /// comes back.
    /// </summary>
    public static Task<T?> ObtenerAsync<T>(IDbConnection db, IDbTransaction tx, int periodoId, int expedienteId)
        => db.QueryFirstOrDefaultAsync<T>(nsj.dltz(20815), new { pid = periodoId, exp = expedienteId }, tx);

    /// <summary>Lista de las sesiones de un expediente.</summary>
    public static Task<IEnumerable<dynamic>> ListaAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync(nsj.dltz(20816), new { expedienteId });

    /// <summary>
    /// Dapper maps the first two columns by position into the tuple; with no row the result is (0,
    /// null).
    /// </summary>
    public static Task<(int CIA, DateTime? BAJA)> ParaEliminarAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.QueryFirstOrDefaultAsync<(int CIA, DateTime? BAJA)>(nsj.dltz(20817), new { id }, tx);

    public static async Task<bool> SeEncimanAsync(IDbConnection db, IDbTransaction tx, int expedienteId, int? periodoId,
        DateTime inicio, DateTime hasta, DateTime infinito)
    {
        // Any positive count means an overlap, so 2 gives true and 0 gives false; a null periodoId
        // is sent as a database null.
        int contado = await db.ExecuteScalarAsync<int>(nsj.dltz(20830), new { exp = expedienteId, pid = periodoId, hasta, inf = infinito, inicio }, tx);
        return contado > 0;
    }

    /// <summary>
    /// baja chooses the statement: true runs 20819 and false runs 20818; both give null when no row
    /// comes back.
    /// </summary>
    public static Task<int?> CentroVigenteAsync(IDbConnection db, IDbTransaction tx, int expedienteId, bool baja)
        => db.ExecuteScalarAsync<int?>(baja ? nsj.dltz(20819) : nsj.dltz(20818), new { id = expedienteId }, tx);

    // ---- Altas / bajas / cambios ----

    public static async Task<bool> CentroUsadoAsync(IDbConnection db, int centro)
    {
        // Runs without a transaction; a count of 1 or more reports the centre as in use.
        int cuantos = await db.ExecuteScalarAsync<int>(nsj.dltz(20829), new { id = centro });
        return cuantos > 0;
    }

    /// <summary>
    /// Returns the affected-row count, so 0 means no row changed for periodoId.
    /// </summary>
    public static Task<int> CambiarPlantaAsync(IDbConnection db, IDbTransaction tx, int periodoId, int centro, string usuario)
        => db.ExecuteAsync(nsj.dltz(20820), new { centro, u = usuario, pid = periodoId }, tx);

    public static Task<int> CorregirAbiertoAsync(IDbConnection db, IDbTransaction tx, int periodoId, int centro,
        string motivo, string usuario)
        => db.ExecuteAsync(nsj.dltz(20821), new { centro, motivo, u = usuario, pid = periodoId }, tx);

    public static Task<int> BorrarAsync(IDbConnection db, IDbTransaction tx, int periodoId)
        => db.ExecuteAsync(nsj.dltz(20822), new { pid = periodoId }, tx);

    public static Task<int> ReabrirAsync(IDbConnection db, IDbTransaction tx, int periodoId, string usuario)
        => db.ExecuteAsync(nsj.dltz(20823), new { u = usuario, pid = periodoId }, tx);

    public static Task<int> CerrarAsync(IDbConnection db, IDbTransaction tx, int periodoId, DateTime fin, string usuario)
        => db.ExecuteAsync(nsj.dltz(20824), new { fin, u = usuario, pid = periodoId }, tx);

    /// <summary>
    /// Keyed by the case-file id rather than a period id; returns the rows affected.
    /// </summary>
    public static Task<int> AbrirMovimientoAsync(IDbConnection db, IDbTransaction tx, int expedienteId, int centro,
        DateTime fecha, string motivo, string usuario)
        => db.ExecuteAsync(nsj.dltz(20825), new { id = expedienteId, centro, fecha, motivo, u = usuario }, tx);

    /// <summary>Editar sesión: centro, inicio, fin, motivo.</summary>
    public static Task<int> ActualizarAsync(IDbConnection db, IDbTransaction tx, int periodoId, int centro, DateTime inicio,
        DateTime? fin, string motivo, string usuario)
        => db.ExecuteAsync(nsj.dltz(20826), new { c = centro, inicio, fin, motivo, u = usuario, pid = periodoId }, tx);

    /// <summary>Sesión manual directa.</summary>
    public static Task<int> InsertarManualAsync(IDbConnection db, IDbTransaction tx, int expedienteId, int centro,
        DateTime inicio, DateTime? fin, string motivo, string usuario)
        => db.ExecuteAsync(nsj.dltz(20827), new { exp = expedienteId, c = centro, inicio, fin, motivo, u = usuario }, tx);

    /// <summary>
    /// Returns the affected-row count; 0 means nothing matched id.
    /// </summary>
    public static Task<int> EliminarAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteAsync(nsj.dltz(20828), new { id }, tx);
}
