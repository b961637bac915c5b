/*
 * Reads and writes the AsistenciaCierre rows that mark attendance periods as closed. The closing
 * checks count a row as closed while Eliminado is 0 and Estatus is anything but 'Abierto', and
 * they match periods by date overlap. InsertarAsync writes an approved row and returns its Id, and
 * PonerTipoPeriodoAsync can then stamp its payroll period type inside the same transaction.
 * ReabrirAsync marks a row both open and deleted, so every lookup here except ArchivosAsync stops
 * seeing it.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Cierres de periodo de asistencia.</summary>
public static partial class CierresDatos
{
    /// <summary>
    /// CerradoEnRangoAsync and VigenteAsync call this first and return false or null instead of
    /// querying when the table is absent.
    /// </summary>
    public static Task<bool> TablaAsync(IDbConnection db) =>
        Plataforma.Datos.EsquemaDatos.ExisteTablaAsync(db, "AsistenciaCierre");

    /// <summary>
    /// Uses an overlap test. A closing covering days 1 to 7 counts for a range of days 7 to 10,
    /// since Del 1 &lt;= 10 and Al 7 &gt;= 7. Times are dropped from both ends first, and a null
    /// centroId matches closings of every work centre.
    /// </summary>
    public static async Task<bool> CerradoEnRangoAsync(
        IDbConnection db, DateTime ini, DateTime fin, int? centroId)
    {
        if (!await TablaAsync(db)) return false;
        return await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(1) FROM AsistenciaCierre
                   WHERE Eliminado = 0 AND Estatus <> N'Abierto'
                     AND Del <= @fin AND Al >= @ini
                     AND (@centroId IS NULL OR CentroTrabajo_Id = @centroId)",
            new { ini = ini.Date, fin = fin.Date, centroId }) > 0;
    }

    public static Task<bool> TieneTipoPeriodoAsync(IDbConnection db) =>
        Plataforma.Datos.EsquemaDatos.ExisteColumnaAsync(db, "AsistenciaCierre", "Tip_Per_Id");

    /// <summary>
    /// Finds the newest non-deleted closing whose period starts exactly on lunes, whatever its
    /// status, and returns its Id and Estatus or null. A null centro matches only rows without a
    /// centre, because both sides become 0. The Semanal filter is added only when that column
    /// exists. The Tip_Per_Id filter needs both the column and filtrarTipo.
    /// </summary>
    public static async Task<object?> VigenteAsync(
        IDbConnection db, DateTime lunes, int? centro, bool filtrarTipo, int? tipo, bool semanal)
    {
        bool tienePtId = await TieneTipoPeriodoAsync(db);
        if (!await TablaAsync(db)) return null;
        bool tieneSemanal = await Plataforma.Datos.EsquemaDatos.ExisteColumnaAsync(db, "AsistenciaCierre", "Semanal");
        return await db.QueryFirstOrDefaultAsync<dynamic?>(
            $@"SELECT TOP 1 Id, Estatus FROM AsistenciaCierre
                WHERE Eliminado = 0{(tieneSemanal ? " AND Semanal = @semanal" : "")}
                  AND Del = @lunes
                  AND ISNULL(CentroTrabajo_Id, 0) = ISNULL(@centro, 0){(tienePtId && filtrarTipo ? " AND Tip_Per_Id = @tipo" : "")}
                ORDER BY Id DESC",
            new { lunes, centro, tipo, semanal = semanal ? 1 : 0 });
    }

    /// <summary>
    /// Does the same overlap check as CerradoEnRangoAsync for the seven days from lunes to lunes
    /// plus 6, and can run inside the caller's transaction. A null centro matches every centre, and
    /// the Tip_Per_Id filter follows filtrarTipo alone.
    /// </summary>
    public static async Task<bool> YaCerradoAsync(
        IDbConnection db, DateTime lunes, int? centro, bool filtrarTipo, int? tipo, bool semanal,
        IDbTransaction? tx = null) =>
        await db.ExecuteScalarAsync<int>(
            $@"SELECT COUNT(1) FROM AsistenciaCierre
                WHERE Eliminado = 0 AND Estatus <> N'Abierto'
                  AND Del <= DATEADD(DAY, 6, @lunes) AND Al >= @lunes
                  AND (@centro IS NULL OR CentroTrabajo_Id = @centro){(filtrarTipo ? " AND Tip_Per_Id = @tipo" : "")}",
            new { lunes, centro, tipo, semanal = semanal ? 1 : 0 },
            tx) > 0;

    /// <summary>
    /// Stores the closing as already 'Aprobado', together with its payroll data and the hash and
    /// payload that EnvioAsync reads later. It returns the new Id from SCOPE_IDENTITY, which only
    /// sees the identity created in this statement's scope.
    /// </summary>
    public static Task<int> InsertarAsync(
        IDbConnection db, IDbTransaction tx, DateTime lunes, DateTime fin, int? centro, string nominaDb,
        int? ejercicio, int? periodo, string dh, string pd, string resumen, int empleados, string usuario) =>
        db.ExecuteScalarAsync<int>(
            @"INSERT INTO AsistenciaCierre
                (Del, Al, Estatus, CentroTrabajo_Id, Nomina_Cod,
                 Ejercicio, PeriodoNomina, DatosHash, PayloadDatos, Resumen, Empleados, UltimoUsuario)
              VALUES
                (@lunes, @dom, N'Aprobado', @centro, @ndb,
                 @ej, @per, @dh, @pd, @resumen, @n, @u);
              SELECT SCOPE_IDENTITY();",
            new { lunes, dom = fin, centro, ndb = nominaDb,
                  ej = ejercicio, per = periodo, dh, pd, resumen, n = empleados,
                  u = usuario }, tx);

    /// <summary>
    /// Sets both the period type Id and its name on one closing, within the caller's transaction.
    /// </summary>
    public static Task PonerTipoPeriodoAsync(IDbConnection db, IDbTransaction tx, int id, int idTipo, string nombreTipo) =>
        db.ExecuteAsync(
            "UPDATE AsistenciaCierre SET Tip_Per_Id = @t, TipoPeriodoNominaS3k = @n WHERE Id = @id",
            new { t = idTipo, n = nombreTipo, id }, tx);

    /// <summary>
    /// Reopening also sets Eliminado to 1, so the closing checks and lookups above no longer see
    /// the row. The reason is kept in Resumen after a 'Reabierto: ' prefix. The result is the
    /// number of rows changed, 0 when the Id does not exist.
    /// </summary>
    public static Task<int> ReabrirAsync(IDbConnection db, int id, string usuario, string motivo) =>
        db.ExecuteAsync(
            @"UPDATE AsistenciaCierre
                    SET Estatus = N'Abierto', Eliminado = 1,
                        UltimoUsuario = @u, FechaCapturaCierre = GETDATE(), Resumen = N'Reabierto: ' + @motivo
                  WHERE Id = @id",
            new { id, u = usuario, motivo });

    // La fila con la que se arma el reporte de firmas; null si no existe o no está aprobado.
    public static Task<T?> ParaFirmaAsync<T>(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<T?>(
            @"SELECT Id, Del AS Fi, Al AS Ff, CentroTrabajo_Id AS CentroId,
                     Nomina_Cod AS Nomina, PeriodoNomina AS PeriodoNom, Ejercicio AS Ejer,
                     UltimoUsuario AS Usuario,
                     FechaCaptura AS FechaHora
                FROM AsistenciaCierre
               WHERE Id = @id AND Estatus = N'Aprobado' AND Eliminado = 0",
            new { id });

    // El cierre que se envía: el registro y los datos guardados en el momento del aprobado.
    public static Task<T?> EnvioAsync<T>(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<T?>(
            @"SELECT Id, Del AS Fi, Al AS Ff, CentroTrabajo_Id AS CentroId, Nomina_Cod AS Nomina,
                     PeriodoNomina AS PeriodoNom, Ejercicio AS Ejer, Resumen,
                     DatosHash AS Hash, PayloadDatos AS Payload,
                     FechaCaptura AS Fecha, Empresa_Id AS EmpresaId, UltimoUsuario AS Usuario
                FROM AsistenciaCierre
               WHERE Id = @id AND Estatus = N'Aprobado' AND Eliminado = 0",
            new { id });

    /// <summary>
    /// Reads the corrections CSV, hash, company and schema name for any row, including deleted or
    /// reopened ones. When the Id is missing, Dapper returns the default tuple, with null strings
    /// and a null EmpresaId.
    /// </summary>
    public static Task<(string? CorreccionesCsv, string? Dh, int? EmpresaId, string Esquema)> ArchivosAsync(
        IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string?, string?, int?, string)>(
            @"SELECT CorreccionesCsv, DatosHash, Empresa_Id, SchemaName FROM AsistenciaCierre WHERE Id = @id",
            new { id });
}
