/*
 * The bulk PIN issue of the attendance controller (activo/pin) and the centre's punch points,
 * written from their callers and joined to what the module already has: the salt, new PINs and
 * their hash come from AsistenciaPin, PINs held by others from PersonalDatos, the points from
 * ChecadasDatos. The candidate read and the PIN write are new, parameterised, over the table the
 * kiosk reads PINs from (ECP_EmpleadoExpediente.PinHash).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaPines
{
    /// <summary>¿La base ya tiene la columna de PIN de los expedientes?</summary>
    public static async Task<bool> DisponibleAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN COL_LENGTH('ECP_EmpleadoExpediente', 'PinHash') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>Candado de aplicación ligado a la transacción; true si se obtuvo.</summary>
    public static async Task<bool> BloquearAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs) =>
        await db.ExecuteScalarAsync<int>(
            "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @recurso, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = @esperaMs; SELECT @r;",
            new { recurso, esperaMs }, tx) >= 0;

    public static Task<string> SalAsync(IDbConnection db, IDbTransaction tx) => AsistenciaPin.SalAsync(db, tx);

    /// <summary>Activos a los que se les emite PIN (todos si no se dan expedientes), con su centro y celular.</summary>
    public static async Task<List<(int, string, string, string?)>> PinCandidatosAsync(IDbConnection db, List<int>? expedientes, bool soloSinPin, IDbTransaction tx)
    {
        var todos = expedientes == null || expedientes.Count == 0;
        return (await db.QueryAsync<(int, string, string, string?)>(
            @"SELECT e.Id, ISNULL(e.NombreCompleto, ''), ISNULL(c.Nombre, ''), e.Celular
              FROM ECP_EmpleadoExpediente e LEFT JOIN ECP_CentroTrabajo c ON c.Id = e.CentroTrabajoId
              WHERE e.Estatus = 'ACTIVO' AND (@todos = 1 OR e.Id IN @ids) AND (@solo = 0 OR e.PinHash IS NULL)",
            new { todos = todos ? 1 : 0, ids = todos ? new List<int> { 0 } : expedientes, solo = soloSinPin ? 1 : 0 }, tx)).ToList();
    }

    /// <summary>PINs guardados de los demás expedientes (los candidatos reciben uno nuevo).</summary>
    public static Task<HashSet<string>> PinesEnUsoAsync(IDbConnection db, IEnumerable<int> candidatos, IDbTransaction tx) =>
        PersonalDatos.PinesDeOtrosAsync(db, candidatos, tx);

    public static string PinNuevo() => AsistenciaPin.Nuevo();

    public static string PinAlmacenado(string sal, string pin) => AsistenciaPin.Hash(sal, pin);

    public static Task<int> AsignarPinAsync(IDbConnection db, int expedienteId, string pinHash, IDbTransaction tx) =>
        db.ExecuteAsync("UPDATE ECP_EmpleadoExpediente SET PinHash = @pinHash WHERE Id = @expedienteId", new { expedienteId, pinHash }, tx);

    public static Task<IEnumerable<(decimal Lat, decimal Lng, int? Prec, string Canal, DateTime Cuando)>> PuntosCentroAsync(IDbConnection db, int centroId, DateTime desde) =>
        ChecadasDatos.UbicacionesCentroAsync(db, centroId, desde);
}
