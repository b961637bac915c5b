/*
 * Answers whether payroll period closures exist and whether they were sent, and reads closure
 * rows, payment concepts, incapacities and period movements with Dapper. Many queries first ask
 * SQL Server whether a table or column exists. Without the closure schema, a query gives false, an
 * empty result or fewer columns instead of an error. Several methods return early when
 * AsistenciaPerdida.HayCierresNopAsync is false. Generic methods let the caller's T fix the row
 * shape, so its properties must match the selected aliases.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Lecturas de infraestructura de Control de Asistencia: ¿Hay períodos
/// cerrados? y la traza de envío a Aspel.
/// </summary>
public static class AsistenciaLecturaDatos
{
    /// <summary>¿Hay al menos un período de nómina cerrado?</summary>
    public static async Task<bool> HayCierresAsync(IDbConnection ecp)
    {
        // OBJECT_ID is NULL for a missing table, so the query selects 0 rather than failing; a
        // null or 0 result both give false.
        int? n = await ecp.ExecuteScalarAsync<int?>(
            "IF OBJECT_ID('Nomina.Cierre','U') IS NULL SELECT 0 " +
            "ELSE SELECT CASE WHEN EXISTS (SELECT 1 FROM Nomina.Cierre) THEN 1 ELSE 0 END");
        return n == 1;
    }

    /// <summary>¿Hay al menos un cierre cuya traza es «Enviado»?</summary>
    public static async Task<bool> CierreConEnvioAsync(IDbConnection ecp)
    {
        // Both tables must exist, and true needs a closure with at least one trace whose Estado is
        // exactly Enviado.
        int? n = await ecp.ExecuteScalarAsync<int?>(
            "IF OBJECT_ID('Nomina.Cierre','U') IS NULL OR OBJECT_ID('Nomina.CierreTraza','U') IS NULL SELECT 0 " +
            "ELSE SELECT CASE WHEN EXISTS (SELECT 1 FROM Nomina.Cierre c WHERE EXISTS (SELECT 1 FROM Nomina.CierreTraza t WHERE t.IdCierre=c.Id AND t.Estado=N'Enviado')) THEN 1 ELSE 0 END");
        return n == 1;
    }

    /// <summary>Un cierre con su período (Ejercicio/Periodo) y el estado de su
    /// traza de envío a Aspel (<c>UltimoEstado</c> y <c>Altas</c>).</summary>
    public static async Task<T?> CierreAsync<T>(IDbConnection ecp, int id)
    {
        // When this is false the UltimoEstado and Altas columns are not selected, so T keeps its
        // defaults for them.
        bool hayCierresNop = await AsistenciaPerdida.HayCierresNopAsync(ecp);
        // COL_LENGTH is NULL for an absent column, which gives 0 and leaves IdTrabajador out of
        // the select.
        bool tieneIdTrab = await ecp.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('Nomina.Cierre','IdTrabajador') IS NULL THEN 0 ELSE 1 END") == 1;
        // The LEFT JOIN and OUTER APPLY keep the closure even without a period or trace, leaving
        // those fields null; an unknown id returns default(T).
        return await ecp.QueryFirstOrDefaultAsync<T>(
            string.Concat(
                "SELECT c.Id, c.FechaCierre, c.UsuarioCierre, c.IdTipoPeriodo, " +
                "       p.Ejercicio, p.Periodo",
                hayCierresNop ? ", t.Estado AS UltimoEstado, t.Altas" : "",
                tieneIdTrab ? ", c.IdTrabajador" : "",
                " FROM Nomina.Cierre c " +
                "LEFT JOIN Nomina.Periodo p ON p.Id = c.IdPeriodo " +
                "OUTER APPLY (SELECT TOP 1 x.Estado, x.Altas FROM Nomina.CierreTraza x WHERE x.IdCierre = c.Id " +
                "             ORDER BY CASE WHEN x.Estado = N'Enviado' THEN 0 ELSE 1 END) t " +
                "WHERE c.Id = @id"),
            new { id });
    }

    /// <summary>Cierres del mismo ejercicio y período con traza «Enviado»,
    /// distintos del cierre indicado y, cuando existe la columna, de su
    /// trabajador.</summary>
    public static async Task<IEnumerable<T>> CierresHermanosEnviadosAsync<T>(
        IDbConnection ecp, int id, string nominaDb, int? ejercicio, int? periodo,
        int? idTipoPeriodo = null)
    {
        if (!await AsistenciaPerdida.HayCierresNopAsync(ecp))
            return [];
        // The pattern is not > 0 also matches null, so ejercicio null or periodo 0 returns an
        // empty list without querying.
        if (ejercicio is not > 0 || periodo is not > 0)
            return [];
        // With the column present, closures of the same worker are dropped by comparing against
        // the reference closure's IdTrabajador, or -1 when it is null, so a null reference worker
        // lets every sibling through.
        bool tieneIdTrab = await ecp.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('Nomina.Cierre','IdTrabajador') IS NULL THEN 0 ELSE 1 END") == 1;
        return await ecp.QueryAsync<T>(
            string.Concat(
                "SELECT c.Id, c.FechaCierre, c.UsuarioCierre, c.IdTipoPeriodo, " +
                "       p.Ejercicio, p.Periodo, t.Estado AS UltimoEstado, t.Altas",
                tieneIdTrab ? ", c.IdTrabajador" : "",
                " FROM Nomina.Cierre c " +
                "JOIN Nomina.Periodo p ON p.Id = c.IdPeriodo " +
                "JOIN Nomina.CierreTraza t ON t.IdCierre = c.Id AND t.Estado = N'Enviado' " +
                "WHERE c.Id <> @id AND p.Ejercicio = @ej AND p.Periodo = @per " +
                "  AND (@tipo IS NULL OR c.IdTipoPeriodo = @tipo)",
                tieneIdTrab
                    ? " AND (c.IdTrabajador IS NULL OR c.IdTrabajador <> ISNULL((SELECT x.IdTrabajador FROM Nomina.Cierre x WHERE x.Id = @id), -1))"
                    : ""),
            new
            {
                id,
                db = nominaDb,
                ej = ejercicio,
                per = periodo,
                tipo = idTipoPeriodo
            });
    }

    /// <summary>Conceptos de pago activos para el selector: clave SAT y
    /// descripción para el trabajador.</summary>
    public static Task<IEnumerable<(string ClaveSat, string Descripcion)>> ConceptosPagoAsync(
        IDbConnection ecp)
    {
        // Keys and descriptions are trimmed, keys that are null or blank are dropped, keys 061 and
        // 065 are excluded, and the rest come sorted by key.
        return ecp.QueryAsync<(string ClaveSat, string Descripcion)>(
            "SELECT LTRIM(RTRIM(ClaveSat)) AS ClaveSat, " +
            "       LTRIM(RTRIM(DescripcionTrabajador)) AS Descripcion " +
            "FROM Nomina.MapeoConcepto " +
            "WHERE Activo=1 AND Origen=N'OhmConcepto' " +
            "  AND NULLIF(LTRIM(RTRIM(ClaveSat)),N'') IS NOT NULL " +
            "  AND ClaveSat NOT IN (N'061',N'065') " +
            "ORDER BY ClaveSat");
    }

    /// <summary>¿El período ya tiene movimientos en la base de Aspel?</summary>
    public static async Task<bool> PeriodoConEnvioAsync(IDbConnection ecp,
        string nominaDb, int idPeriodo)
    {
        if (!await AsistenciaPerdida.HayCierresNopAsync(ecp))
            return false;
        // A database name cannot be a parameter, so it is wrapped with QUOTENAME into dynamic SQL,
        // while the period id still goes to sp_executesql as a typed @p.
        return await ecp.ExecuteScalarAsync<int>(
            "DECLARE @sql nvarchar(max) = N'SELECT CASE WHEN EXISTS (SELECT 1 FROM ' + QUOTENAME(@db) + N'.dbo.nom10001 e " +
            "JOIN ' + QUOTENAME(@db) + N'.dbo.ctlPeriodos p ON p.Ejercicio=e.Ejercicio AND p.NumPeriodo=e.NumPeriodo AND p.IdTipoPeriodo=e.IdTipoPeriodo " +
            "WHERE p.IdPeriodoControlPeriodos=@p) THEN 1 ELSE 0 END'; " +
            "EXEC sp_executesql @sql, N'@p int', @p=@p",
            new { p = idPeriodo, db = nominaDb }) == 1;
    }

    public static Task<System.Collections.Generic.IEnumerable<T>> IncapacidadesConFolioAsync<T>(
        IDbConnection ecp, string[] tipos, DateTime inicio, DateTime fin,
        System.Collections.Generic.List<int> expedientes)
    {
        // Dapper expands each list after IN into one parameter per element. A row is kept when its
        // range overlaps inicio to fin: with inicio the 1st and fin the 15th, an incapacity from
        // the 10th with no end is kept.
        return ecp.QueryAsync<T>(
            "SELECT DISTINCT inc.IdRenglon, inc.Folio, inc.IdTipo " +
            "FROM Nomina.inc10004 inc " +
            "WHERE inc.IdRenglon IN @exps " +
            "  AND inc.IdTipo IN @tipos " +
            "  AND inc.FechaInicial <= @fin " +
            "  AND (inc.FechaFinal IS NULL OR inc.FechaFinal >= @ini)",
            new { tipos, ini = inicio, fin, exps = expedientes });
    }

    public static async Task<bool> JustificantesConTarjetaAsync(IDbConnection ecp)
    {
        // False when the Justificante table does not exist, otherwise true only if some row has a
        // non-null Tarjeta.
        int? n = await ecp.ExecuteScalarAsync<int?>(
            "IF OBJECT_ID('Nomina.Justificante','U') IS NULL SELECT 0 " +
            "ELSE SELECT CASE WHEN EXISTS (SELECT 1 FROM Nomina.Justificante WHERE Tarjeta IS NOT NULL) THEN 1 ELSE 0 END");
        return n == 1;
    }
}
