/*
 * Records location changes for hiring records in ECP_UbicacionBitacora and reads them back.
 * AnotarAsync writes one row, where a null record id means an action on the whole roulette.
 * AnotarAsignadosLugarAsync writes one row for every record currently assigned to a workplace and
 * returns how many it wrote. Both keep only the first 500 characters of the action text. DeAsync
 * reads the newest rows for one record.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Acceso a <c>ECP_UbicacionBitacora</c>.
/// </summary>
public static class UbicacionBitacoraDatos
{
    /// <summary>¿Existe la tabla?</summary>
    public static Task<bool> TablaAsync(IDbConnection db) =>
        db.ExisteTablaAsync("ECP_UbicacionBitacora");

    /// <summary>
    /// Anota un movimiento. <paramref name="expedienteId"/> null = acción sobre la ruleta completa.
    /// </summary>
    public static Task AnotarAsync(IDbConnection db, int? expedienteId, string accion, string usuario) =>
        db.ExecuteAsync(@"
INSERT INTO ECP_UbicacionBitacora (IdExpediente, Accion, Usuario, Fecha)
SELECT @expedienteId, @accion, @usuario, GETDATE();",
            new
            {
                expedienteId,
                accion = accion.Length > 500 ? accion[..500] : accion,
                usuario,
            });

    /// <summary>
    /// Anota un cambio que afectó a VARIOS expedientes a la vez: los que tenían este lugar
    /// asignado. Sin esto, cambiar la descripción común de un lugar renombraba 30 vacantes
    /// sin dejar rastro en ninguna de ellas.
    /// </summary>
    public static Task<int> AnotarAsignadosLugarAsync(IDbConnection db, int lugarId, string accion, string usuario) =>
        db.ExecuteAsync(@"
INSERT INTO ECP_UbicacionBitacora (IdExpediente, Accion, Usuario, Fecha)
SELECT e.IdExpediente, @accion, @usuario, GETDATE()
FROM ECP_ExpedienteContratacion e
WHERE e.IdLugarTrabajo = @lugarId;",
            new
            {
                lugarId,
                accion = accion.Length > 500 ? accion[..500] : accion,
                usuario,
            });

    /// <summary>
    /// Últimos movimientos de una vacante, o vacío si la tabla aún no existe.
    /// Devuelve (acción, usuario, fecha) ya tipados.
    /// </summary>
    public static async Task<List<(string Accion, string Usuario, DateTime Fecha)>> DeAsync(
        IDbConnection db, int expedienteId, int max = 20)
    {
        // When the table is missing, this returns an empty list instead of letting the query fail,
        // so callers need not call TablaAsync first.
        if (!await TablaAsync(db)) return [];

        // Rows come newest first, and IdBitacora breaks ties when two rows of this record share
        // the same Fecha. With the default max of 20, at most twenty rows come back.
        var filas = await db.QueryAsync<(string Accion, string Usuario, DateTime Fecha)>(@"
SELECT TOP(@max) Accion, Usuario, Fecha
FROM ECP_UbicacionBitacora
WHERE IdExpediente = @expedienteId
ORDER BY Fecha DESC, IdBitacora DESC;",
            new { expedienteId, max });

        // The rows are copied into a List to match the declared return type.
        return filas.ToList();
    }
}
