/*
 * Loads, over one SQL Server connection, the figures the tax engine needs for one employee and one
 * payroll period, and returns them as a single DatosFiscalesPeriodo. CargarPeriodo runs its
 * queries one after another on that connection. It uses the Escalar helper for single-value reads
 * and its own readers for multi-column and per-code results. Where a period row or scalar result
 * is missing, the value falls back to zero or false.
 */
using QuareNo.Motor.Fiscal;
using Microsoft.Data.SqlClient;

namespace QuareNo.Motor.Datos;

/// <summary>
/// Immutable result of one CargarPeriodo call; every property is required, so an initializer that
/// leaves one out does not compile.
/// </summary>
public sealed record DatosFiscalesPeriodo
{
    public required decimal Sbc { get; init; }
    public required decimal Uma { get; init; }
    public required decimal GravablePeriodo { get; init; }
    public required decimal DiasPeriodo { get; init; }
    public required bool FinMes { get; init; }
    public required decimal DiasCotizadas { get; init; }
    public required decimal DiasAusencia { get; init; }
    public required decimal DiasIncapacidad { get; init; }
    /// <summary>
    /// Keyed by deduction code, each value is the summed amount of that code on the receipt; codes
    /// without rows are absent.
    /// </summary>
    public required IReadOnlyDictionary<int, decimal> ReciboDeducciones { get; init; }
}

public sealed class SqlNominaDataReader : INominaDataReader
{
    private readonly string connectionString;

    public SqlNominaDataReader(string connectionString) => this.connectionString = connectionString;

    /// <summary>
    /// Each call opens and disposes its own connection, so calls share no state; every reader block
    /// is closed before the next command runs on it.
    /// </summary>
    public DatosFiscalesPeriodo CargarPeriodo(int idEmpleado, int idPeriodo)
    {
        using var cn = new SqlConnection(connectionString);
        cn.Open();

        // Without TOP, ExecuteScalar still returns only the first row, so the descending order
        // picks the newest salary record at or before the period; with records for periods 3 and 7
        // and idPeriodo 5, period 3's SDI is returned.
        var sbc = Escalar(cn,
            @"SELECT ISNULL(SDI, 0) FROM EmpleadosSBC
               WHERE idEmpleado = @IdEmpleado AND idPeriodo <= @IdPeriodo
               ORDER BY idPeriodo DESC",
            idEmpleado, idPeriodo);

        // Takes the value with the greatest anio regardless of the requested period; Escalar binds
        // no parameters here.
        var umaDaria = Escalar(cn,
            @"SELECT TOP 1 Valor FROM TiposUMA ORDER BY anio DESC");

        decimal diasPeriodo = 0;
        bool finMes = false;
        int idTipoPeriodo = 0;
        using (var cmd = cn.CreateCommand())
        {
            cmd.CommandText = @"SELECT pn.dias_periodo, tp.fin_mes, tp.idTipoPeriodo
                                  FROM PeriodosDeNomina pn
                                  JOIN TiposPeriodo tp ON tp.idTipoPeriodo = pn.idTipoPeriodo
                                 WHERE pn.idPeriodo = @IdPeriodo";
            cmd.Parameters.AddWithValue("@IdPeriodo", idPeriodo);
            using var rd = cmd.ExecuteReader();
            // If the period is not found, diasPeriodo stays 0 and finMes stays false.
            if (rd.Read())
            {
                diasPeriodo = Convert.ToDecimal(rd.GetValue(0));
                finMes      = Convert.ToBoolean(rd.GetValue(1));
                idTipoPeriodo = Convert.ToInt32(rd.GetValue(2));
            }
        }

        var gravablePeriodo = Escalar(cn,
            @"SELECT ISNULL(SUM(gravable), 0) FROM NominaEncabezado
               WHERE idEmpleado = @IdEmpleado AND idPeriodo = @IdPeriodo",
            idEmpleado, idPeriodo);

        decimal diasCot = 0, diasAus = 0, diasInc = 0;
        using (var cmd = cn.CreateCommand())
        {
            // Turns the three day-count concept codes into one row, adding each line's importe to
            // its own code's column and 0 to the other two.
            cmd.CommandText =
                @"SELECT
                    ISNULL(SUM(CASE WHEN cp.codigo_concepto = 'DIAS_COT' THEN ne.importe ELSE 0 END), 0),
                    ISNULL(SUM(CASE WHEN cp.codigo_concepto = 'DIAS_AUS' THEN ne.importe ELSE 0 END), 0),
                    ISNULL(SUM(CASE WHEN cp.codigo_concepto = 'DIAS_INC' THEN ne.importe ELSE 0 END), 0)
                  FROM NominaEncabezado ne
                  JOIN ConceptosPercepcion cp ON cp.idConceptoPercepcion = ne.idConceptoPercepcion AND cp.idProducto = 2
                 WHERE ne.idEmpleado = @IdEmpleado AND ne.idPeriodo = @IdPeriodo";
            cmd.Parameters.AddWithValue("@IdEmpleado", idEmpleado);
            cmd.Parameters.AddWithValue("@IdPeriodo", idPeriodo);
            cmd.Parameters.AddWithValue("@IdTipoPeriodo", idTipoPeriodo);
            using var rd = cmd.ExecuteReader();
            if (rd.Read())
            {
                diasCot = Convert.ToDecimal(rd.GetValue(0));
                diasAus = Convert.ToDecimal(rd.GetValue(1));
                diasInc = Convert.ToDecimal(rd.GetValue(2));
            }
        }

        var deducciones = new Dictionary<int, decimal>();
        using (var cmd = cn.CreateCommand())
        {
            cmd.CommandText =
                @"SELECT clave_deduccion, SUM(importe) FROM DeduccionesRecibo
                   WHERE idEmpleado = @IdEmpleado AND idPeriodo = @IdPeriodo
                   GROUP BY clave_deduccion";
            cmd.Parameters.AddWithValue("@IdEmpleado", idEmpleado);
            cmd.Parameters.AddWithValue("@IdPeriodo", idPeriodo);
            using var rd = cmd.ExecuteReader();
            while (rd.Read())
            {
                // GROUP BY yields each code once, so the indexer never overwrites an earlier
                // entry.
                deducciones[Convert.ToInt32(rd.GetValue(0))] = Convert.ToDecimal(rd.GetValue(1));
            }
        }

        return new DatosFiscalesPeriodo
        {
            Sbc = sbc,
            Uma = umaDaria,
            GravablePeriodo = gravablePeriodo,
            DiasPeriodo = diasPeriodo,
            FinMes = finMes,
            DiasCotizadas = diasCot,
            DiasAusencia = diasAus,
            DiasIncapacidad = diasInc,
            ReciboDeducciones = deducciones
        };
    }

    private static decimal Escalar(SqlConnection cn, string sql, int? e = null, int? p = null)
    {
        using var cmd = cn.CreateCommand();
        cmd.CommandText = sql;
        if (e.HasValue) cmd.Parameters.AddWithValue("@IdEmpleado", e.Value);
        if (p.HasValue) cmd.Parameters.AddWithValue("@IdPeriodo", p.Value);

        var v = cmd.ExecuteScalar();
        // No row gives null and a NULL column gives DBNull; both become 0.
        return v is null || v is DBNull ? 0m : Convert.ToDecimal(v);
    }
}
