/*
 * The period reads ContextoPeriodo.CargarPeriodoAsync (MotorPrenomina.CargaPeriodo.cs) calls on PeriodoNomina,
 * written from those calls over the period table the module's own SQL reads (WC_Tperiodos:
 * IDPERIODO, WC_ID_T_PERIODO, WC_TIPO, EJERCICIO, NUMERO, WC_DESDE, WC_HASTA).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static partial class PeriodoNomina
{
    /// <summary>Clave del tipo de nómina del periodo; null si el periodo no existe.</summary>
    internal static Task<int?> ObtenerClaveTipoNominaAsync(SqlConnection db, int idPeriodo) =>
        db.QueryFirstOrDefaultAsync<int?>("SELECT WC_TIPO FROM WC_Tperiodos WHERE IDPERIODO = @p", new { p = idPeriodo });

    /// <summary>Periodos del ejercicio del periodo dado (del tipo indicado, o de todos).</summary>
    internal static Task<IEnumerable<int>> ListarPorAnioAsync(SqlConnection db, int idPeriodo, int? idTipo) =>
        db.QueryAsync<int>("""
            SELECT t.IDPERIODO FROM WC_Tperiodos t
            WHERE t.EJERCICIO = (SELECT p.EJERCICIO FROM WC_Tperiodos p WHERE p.IDPERIODO = @p)
              AND (@tipo IS NULL OR t.WC_ID_T_PERIODO = @tipo)
            ORDER BY t.NUMERO
            """, new { p = idPeriodo, tipo = idTipo });

    /// <summary>Tipo, número, ejercicio, fechas y mes del periodo; null si no existe.</summary>
    internal static Task<dynamic?> ConsultarAsync(SqlConnection db, int idPeriodo) =>
        db.QueryFirstOrDefaultAsync<dynamic?>("""
            SELECT WC_ID_T_PERIODO AS IdTipoNomina, NUMERO AS NumeroPeriodo, EJERCICIO AS Anio,
                   WC_DESDE AS FechaInicio, WC_HASTA AS FechaFin, CAST(NULL AS int) AS Mes
            FROM WC_Tperiodos WHERE IDPERIODO = @p
            """, new { p = idPeriodo });

    internal static Task<int?> ObtenerIdPeriodoAsync(SqlConnection db, int idTipo, int ejercicio, int numero) =>
        MotorPrenominaDatos.PeriodoAnteriorAsync(db, idTipo, ejercicio, numero);
}
