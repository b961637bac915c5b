/*
 * Period state checks and incidence maintenance. The methods count a period's incidences and
 * stamped receipts, and copy or clear incidences between nom10009 and nom10010. The optional
 * IDbTransaction parameters let a caller run the copy, the delete and the counts inside one
 * transaction, so each sees the others' changes. The writing methods run T-SQL batches with their
 * own TRY/CATCH.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class PeriodoNominaDatos
{
    /// <summary>
    /// Counts the period's nom10009 incidence rows, where 0 means none. When tx is given, it must
    /// be the transaction open on db.
    /// </summary>
    public static Task<int> AfectadoAsync(IDbConnection db, int idPeriodo, IDbTransaction? tx = null)
    {
        var sql = @"SELECT COUNT(*) FROM nom10009 WITH (NOLOCK) WHERE idPeriodo = @idPeriodo";
        return db.ExecuteScalarAsync<int>(sql, new { idPeriodo }, transaction: tx);
    }

    public static Task<int> CandadoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo)
    {
        var sql = @"
            DECLARE @q NVARCHAR(MAX) = N'SELECT CHECKSUM_AGG(BINARY_CHECKSUM(a.* )) FROM dbo.nom10001 a WITH (NOLOCK) WHERE satatus = 1 AND codigo IN (SELECT codigo FROM ' + @res + N')';
            EXEC sp_executesql @q;";
        return db.ExecuteScalarAsync<int>(sql, new { res = $"nom10002 WITH (NOLOCK) WHERE periodoInicio = {idPeriodo}" }, transaction: tx);
    }

    /// <summary>
    /// Counts the period's receipts whose employee code has an incidence row for the same
    /// ejercicio, period number and type with both status flags at 1. The code comparison uses an
    /// accent- and case-insensitive collation. Every matching receipt row counts, so one employee
    /// with two receipt rows adds 2. MAXDOP 4 caps the parallel workers.
    /// </summary>
    public static Task<int> RecibosTimbradosAsync(IDbConnection db, int idPeriodo)
    {
        var sql = @"
            SELECT COUNT(*) 
            FROM nom10008 m WITH (NOLOCK)
            WHERE m.periodoInicio = @idPeriodo 
              AND m.codigo COLLATE SQL_Latin1_General_CP1_CI_AI IN (
                  SELECT m2.codigo 
                  FROM nom10008 m2 WITH (NOLOCK)
                  INNER JOIN nom10009 i WITH (NOLOCK) ON (m2.codigo = i.numeroEmpleado) 
                      AND (m2.ejercicio = i.ejercicio) AND (m2.numeroPeriodo = i.numeroPeriodo) 
                      AND (m2.idTipoPeriodo = i.idTipoPeriodo)
                  WHERE m2.periodoInicio = @idPeriodo 
                    AND i.statusNivelCalculo = 1 
                    AND i.statusPayroll = 1
              )
            OPTION (MAXDOP 4);";
        return db.ExecuteScalarAsync<int>(sql, new { idPeriodo });
    }

    /// <summary>
    /// Inserts into nom10010 those of the period's nom10009 rows not already present under an
    /// eight-column key. statusInicial and statusPayroll are not part of that key, so an existing
    /// row is never updated, and a second run inserts nothing.
    /// </summary>
    public static Task<int> CopiarIncidenciasAVigenteAsync(IDbConnection db, int idPeriodo, IDbTransaction? tx = null)
    {
        var sql = @"
            BEGIN TRY
                INSERT INTO nom10010 (
                       idNivel, ejercicio, numeroPeriodo, idTipoPeriodo,
                       numeroEmpleado, campoIncidencia, codigo, statusInicial, statusNivelCalculo, statusPayroll
                )
                SELECT p.idNivel, p.ejercicio, p.numeroPeriodo, p.idTipoPeriodo,
                       p.numeroEmpleado, p.campoIncidencia, p.codigo, p.statusInicial, p.statusNivelCalculo, p.statusPayroll
                FROM  nom10009 p
                WHERE p.idPeriodo = @idPeriodo
                  AND NOT EXISTS (
                        SELECT 1 FROM nom10010 v
                        WHERE v.idNivel           = p.idNivel
                          AND v.ejercicio         = p.ejercicio
                          AND v.numeroPeriodo     = p.numeroPeriodo
                          AND v.idTipoPeriodo     = p.idTipoPeriodo
                          AND v.numeroEmpleado    = p.numeroEmpleado
                          AND v.campoIncidencia   = p.campoIncidencia
                          AND v.codigo            = p.codigo
                          AND v.statusNivelCalculo = p.statusNivelCalculo
                  );

                SELECT @@ROWCOUNT;
            END TRY
            BEGIN CATCH
                SELECT -16 AS ret, CAST(ERROR_NUMBER() AS VARCHAR)+': '+ERROR_MESSAGE() AS msg;
            END CATCH;
            SELECT 0 AS ret, 'OK' AS msg;";
        // ExecuteAsync returns the affected-row count, not the SELECTed values. An error caught by
        // the CATCH block comes back as a result set rather than as an exception.
        return db.ExecuteAsync(sql, new { idPeriodo }, tx);
    }

    /// <summary>
    /// Removes only the period's rows with codigo 'NOM10009' for the four exemption fields. Other
    /// incidences stay, and the return value works as in the copy method.
    /// </summary>
    public static Task<int> BorrarIncidenciasNom10009Async(IDbConnection db, int idPeriodo, IDbTransaction? tx = null)
    {
        var sql = @"
            BEGIN TRY
                DELETE FROM nom10009 where idPeriodo = @idPeriodo and codigo = 'NOM10009' AND campoIncidencia in ('NOM10009_EXENCION_EIMSS','NOM10009_EXENCION_EISR','NOM10009_EXENCION_INFONAVIT','NOM10009_EXENCION_SUBSIDIO');
                SELECT @@ROWCOUNT;
            END TRY
            BEGIN CATCH
                SELECT -16 AS ret, CAST(ERROR_NUMBER() AS VARCHAR)+': '+ERROR_MESSAGE() AS msg;
            END CATCH;
            SELECT 0 AS ret, 'OK' AS msg;";
        return db.ExecuteAsync(sql, new { idPeriodo }, tx);
    }
}
