/*
 * Read-only payroll queries that fill lists and detail views. Each method builds one SQL
 * statement, runs it through Dapper on a connection the caller supplies and owns, and returns
 * untyped dynamic rows or a scalar. Most methods return Dapper's task directly, so the query runs
 * when the caller awaits it. Only the withholding check awaits internally, because it must turn a
 * row into a bool. Periods are identified by the nom10006 id, which the other queries match
 * against periodoInicio or split up arithmetically. Most reads use NOLOCK, so they can see
 * uncommitted rows.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class NominaConsultaDatos
{
    /// <summary>
    /// Builds one display label per period, shaped like "Ejer.&lt;ejercicio&gt;
    /// P.&lt;numeroPeriodo&gt; Del. dd/mm/yyyy al dd/mm/yyyy • Vigente". Style 103 gives the
    /// dd/mm/yyyy date format. Types 2 and 3 also get a bracketed catalog suffix from enlace.fnCat,
    /// and type 1 gets none. The highest ids come first.
    /// </summary>
    public static Task<IEnumerable<dynamic>> PeriodosAsync(IDbConnection db)
    {
        var sql = @"
            SELECT id, CONCAT('Ejer.', CAST(ejercicio AS SMALLINT), ' P.', CAST(numeroPeriodo AS SMALLINT), ' Del.', ' ',
	                CONVERT(NVARCHAR(12), inicio, 103), ' al ', CONVERT(NVARCHAR(12), fin, 103), ' • ', 
	                CASE WHEN activo = 1 THEN 'Vigente' ELSE 'No vigente' END)+ CASE WHEN idTipoPeriodo IN (2,3) 
	                THEN ' ['+[enlace].[fnCat](idTipoPeriodo,-8)+']' ELSE '' END AS nombre
            FROM nom10006
            WHERE idTipoPeriodo IN (1,2,3)
            ORDER BY id DESC;";
        return db.QueryAsync(sql);
    }

    /// <summary>
    /// The LEFT JOIN keeps receipts whose code has no emp10002 row. CONCAT treats the missing names
    /// as empty, so empleado comes back as two spaces instead of NULL.
    /// </summary>
    public static Task<IEnumerable<dynamic>> RecibosPeriodoAsync(IDbConnection db, int idPeriodo)
    {
        var sql = @"
            SELECT m.codigo, CONCAT(e.nombres,' ',e.apellidoPaterno,' ',ISNULL(e.apellidoMaterno,'')) AS empleado, m.folioImpreso
            FROM nom10008 m WITH(NOLOCK)
            LEFT JOIN emp10002 e WITH(NOLOCK) ON e.claveEmpleado = m.codigo
            WHERE m.periodoInicio = @idPeriodo ORDER BY m.codigo";
        return db.QueryAsync(sql, new { idPeriodo });
    }

    /// <summary>
    /// The inner join on codigo, ejercicio, numeroPeriodo and idTipoPeriodo pairs the receipt
    /// header only with its own lines, so a receipt with no lines yields no rows. SELECT * returns
    /// the columns of both tables. The ordering puts non-zero amounts first: lines (clave 1,
    /// importe 0) and (clave 9, importe 50) come back as 9, then 1.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ReciboEmpleadoAsync(IDbConnection db, int idPeriodo, string codigo)
    {
        var sql = @"
            SELECT * FROM nom10008 m WITH(NOLOCK)
            INNER JOIN nom10007 l WITH(NOLOCK) ON l.codigo = m.codigo AND l.ejercicio = m.ejercicio AND l.numeroPeriodo = m.numeroPeriodo AND l.idTipoPeriodo = m.idTipoPeriodo
            WHERE m.periodoInicio = @idPeriodo AND m.codigo = @codigo
            ORDER BY CASE WHEN l.importe = 0 THEN 1 ELSE 0 END, l.clave, l.movimiento";
        return db.QueryAsync(sql, new { idPeriodo, codigo });
    }

    /// <summary>
    /// Returns true when at least one nom10011 row with both status flags at 1 belongs to the
    /// period and enlace.fnNom10020 gives a negative result for it.
    /// </summary>
    public static async Task<bool> TieneIsrRetenidoAsync(IDbConnection db, int idPeriodo)
    {
        // OBJ splits the period id using integer division: 15340507 gives ejercicio 1534,
        // numeroPeriodo 5 and idTipoPeriodo 15. NORM remaps a type through WHEN branches tested in
        // order, so values above 31 never reach the second branch. For example, 5 becomes 7-5+2 =
        // 4, 8 becomes 100+(31-8) = 123, 15 becomes 30-15+10 = 25, and 1 passes through. TC takes
        // the text before the first ';' of PARAM as idNivel, and both feed enlace.fnNom10020.
        var sql = @"
            SELECT TOP 1 1
            FROM nom10011 c WITH (NOLOCK)
            CROSS APPLY (
                SELECT TRY_CAST(LEFT(c.PARAM, CHARINDEX(';', c.PARAM) - 1) AS INT) AS idNivel
            ) TC
            CROSS APPLY (
                SELECT TRY_CAST(LEFT(c.EJERPER, 4) AS TINYINT) AS ejercicio,
                       TRY_CAST(SUBSTRING(c.EJERPER, 5, 2) AS TINYINT) AS numeroPeriodo,
                       @idPeriodo / 1000000 AS idTipoPeriodo
            ) BN
            CROSS APPLY (
                SELECT TRY_CAST(@idPeriodo / 10000 AS SMALLINT) AS ejercicio,
                       TRY_CAST((@idPeriodo % 10000) / 100 AS TINYINT) AS numeroPeriodo,
                       @idPeriodo / 1000000 AS idTipoPeriodo
            ) OBJ
            CROSS APPLY (
                SELECT CASE
                        WHEN BN.idTipoPeriodo > 31 THEN BN.idTipoPeriodo - 100
                        WHEN BN.idTipoPeriodo > 10 AND BN.idTipoPeriodo < 40 THEN 30 - BN.idTipoPeriodo + 10
                        WHEN BN.idTipoPeriodo > 7 THEN 100 + (31 - BN.idTipoPeriodo)
                        WHEN BN.idTipoPeriodo > 1 THEN 7 - BN.idTipoPeriodo + 2
                        ELSE BN.idTipoPeriodo
                    END AS idNumPeriodoBN,
                    CASE
                        WHEN OBJ.idTipoPeriodo > 31 THEN OBJ.idTipoPeriodo - 100
                        WHEN OBJ.idTipoPeriodo > 10 AND OBJ.idTipoPeriodo < 40 THEN 30 - OBJ.idTipoPeriodo + 10
                        WHEN OBJ.idTipoPeriodo > 7 THEN 100 + (31 - OBJ.idTipoPeriodo)
                        WHEN OBJ.idTipoPeriodo > 1 THEN 7 - OBJ.idTipoPeriodo + 2
                        ELSE OBJ.idTipoPeriodo
                    END AS idNumPeriodoOBJ
            ) NORM
            WHERE c.statusNivelCalculo = 1 AND c.statusPayroll = 1
              AND (c.ejercicio * 100000 + (c.ID % 100000)) = @idPeriodo
              AND enlace.fnNom10020 (c.codigo, 10, c.statusNivelCalculo, TC.idNivel, 0, OBJ.ejercicio, OBJ.numeroPeriodo, NORM.idNumPeriodoOBJ, OBJ.idTipoPeriodo, 1) < 0";
        // The query selects the constant 1 for the first match, so n is either 1 or the default 0
        // when nothing matched.
        int n = await db.QueryFirstOrDefaultAsync<int>(sql, new { idPeriodo });
        return n > 0;
    }

    /// <summary>
    /// The department filter is added only for a non-empty array, so null or empty returns every
    /// employee and no empty IN list is ever written. Only the fixed fragment goes into the
    /// interpolated string. The ids travel as the deptos parameter, which Dapper expands into one
    /// parameter per element for IN. The inner joins drop codes that have no employee row or no
    /// lines.
    /// </summary>
    public static Task<IEnumerable<dynamic>> MovimientosPeriodoAsync(IDbConnection db, int idPeriodo, int[]? deptos)
    {
        string filtroEmpleado = deptos is { Length: > 0 }
            ? "AND e.idDepartamento IN @deptos"
            : "";
        var sql = $@"
            SELECT m.codigo,
                   CONCAT(e.nombres,' ',e.apellidoPaterno,' ',ISNULL(e.apellidoMaterno,'')) AS empleado,
                   l.clave, l.movimiento, l.importe
            FROM nom10002 m WITH(NOLOCK)
            INNER JOIN emp10002 e WITH(NOLOCK)  ON e.claveEmpleado = m.codigo
            INNER JOIN nom10007 l WITH(NOLOCK)  ON l.codigo = m.codigo
                                               AND l.ejercicio = m.ejercicio AND l.numeroPeriodo = m.numeroPeriodo
                                               AND l.idTipoPeriodo = m.idTipoPeriodo
            WHERE m.periodoInicio = @idPeriodo {filtroEmpleado}
            ORDER BY m.codigo, l.clave, l.movimiento";
        return db.QueryAsync(sql, new { idPeriodo, deptos });
    }

    /// <summary>
    /// A period's departments are those with at least one emp10055 row in status 2 or 8. NULL or 0
    /// department ids count as department 1: 0 becomes NULL through NULLIF, then 1 through ISNULL.
    /// </summary>
    public static Task<IEnumerable<dynamic>> DepartamentosPeriodoAsync(IDbConnection db, int idPeriodo)
    {
        var sql = @"SELECT id, nombre FROM emp10060 WITH(NOLOCK)
                    WHERE id IN (SELECT DISTINCT ISNULL(NULLIF(idDepartamento,0),1) FROM emp10055 WITH(NOLOCK)
                                WHERE idPeriodo = @idPeriodo AND ([status] = 2 OR [status] = 8))
                    ORDER BY id";
        return db.QueryAsync(sql, new { idPeriodo });
    }

    /// <summary>
    /// Returns one period row, or null when the id does not exist.
    /// </summary>
    public static Task<dynamic?> PeriodoAsync(IDbConnection db, int idPeriodo)
    {
        var sql = @"
            SELECT id, ejercicio, numeroPeriodo, inicio, fin, pago, sabadoPagar,
                   activo, finalizado, diasPeriodo, idTipoPeriodo
            FROM nom10006
            WHERE id = @idPeriodo";
        return db.QueryFirstOrDefaultAsync(sql, new { idPeriodo });
    }

    /// <summary>
    /// Returns the company short name from the row with idEnlace 1 and efectoDatos 1, or null when
    /// no such row exists.
    /// </summary>
    public static Task<string?> NombreEmpresaAsync(IDbConnection db)
    {
        var sql = @"SELECT nombreCorto FROM enlace.sys01068 WITH(NOLOCK) WHERE idEnlace = 1 AND efectoDatos = 1;";
        return db.QueryFirstOrDefaultAsync<string>(sql);
    }

}
