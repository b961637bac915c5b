/*
 * Typed payroll queries for the employee screens, receipt screens and the dashboard. Each query
 * maps rows by column name onto the Modelos classes, so the column aliases in the SQL must match
 * the property names. Employee data comes from emp10002 with catalog joins, or from dbo tables.
 * Receipt lines are keyed by employee code plus ejercicio, numeroPeriodo and idTipoPeriodo.
 * TableroAsync sends one batch with several result sets and reads them in order over a single
 * round trip. The caller supplies and owns the connection.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class NominaReciboDatos
{
    /// <summary>
    /// A null estado turns the filter off and returns every employee. Otherwise only exact matches
    /// come back, ordered by apellidoPaterno and then nombre.
    /// </summary>
    public static Task<IEnumerable<NominaEmpleado>> EmpleadosAsync(
        IDbConnection cn,
        string? estado)
    {
        const string sql =
        @"
            SELECT *
            FROM dbo.Empleados
            WHERE 1=1
              AND (
                    @estado IS NULL
                 OR estado = @estado
              )
            ORDER BY apellidoPaterno, nombre;
        ";

        return cn.QueryAsync<NominaEmpleado>(sql, new
        {
            estado
        });
    }

    /// <summary>
    /// The LEFT JOINs keep an employee whose catalog ids are missing, leaving those names empty.
    /// The aliases shape the row for NominaEmpleadoDetalle: email fills both email and
    /// emailGeneral, activo is 1 only when estatus is 1 (NULL gives 0), and columnaExtra is always
    /// a typed NULL. puestoDepartamento joins both names with " / ", so an employee with no puesto
    /// and department "Ventas" gets " / Ventas". Returns null when the code matches no employee.
    /// </summary>
    public static Task<NominaEmpleadoDetalle?> EmpleadoDetalleAsync(
        IDbConnection cn,
        string codigo)
    {
        const string sql =
        @"
            SELECT
                e.claveEmpleado,
                CONCAT(e.nombres,' ',e.apellidoPaterno,' ',ISNULL(e.apellidoMaterno,'')) AS nombreCompleto,
                e.fechaAlta,
                e.fechaBaja,
                e.fechaReIngreso,
                e.fechaAntiguedad,
                e.email,
                e.movil,
                e.email as emailGeneral,
                e.telefono2,
                e.telefono as telefono1,
                e.telefono3,
                e.telefono4 as emergencia,
                e.situacion AS estatus,
                CASE WHEN e.estatus = 1 THEN 1 ELSE 0 END AS activo,
                CONCAT ( cat10096.nombre, ' / ', cat10097.nombre) AS puestoDepartamento,
                cat10091.nombre AS empresa,
                cat10102.nombre AS unidadNegocio,
                cat10000.nombre AS regimenLaboral,
                CAST(NULL AS VARCHAR(120)) AS columnaExtra
            FROM emp10002 e WITH(NOLOCK)
            LEFT JOIN cat10096 ON cat10096.id = e.idPuesto
            LEFT JOIN cat10097 ON cat10097.id = e.idDepartamento
            LEFT JOIN cat10091 ON cat10091.id = e.idUnidad
            LEFT JOIN cat10102 ON cat10102.id = e.idSucursal
            LEFT JOIN cat10000 ON cat10000.id =  e.idRegimenLaboral
            WHERE e.claveEmpleado = @codigo;
        ";
        return cn.QueryFirstOrDefaultAsync<NominaEmpleadoDetalle>(sql, new
        {
            codigo,
        });
    }

    /// <summary>
    /// Returns the newest periods first, sorted by ejercicio and then numeroPeriodo.
    /// </summary>
    public static Task<IEnumerable<NominaPeriodo>> PeriodosAsync(
        IDbConnection cn)
    {
        const string sql =
        @"
            SELECT *
            FROM dbo.PeriodosNomina
            ORDER BY ejercicio DESC, numeroPeriodo DESC;
        ";

        return cn.QueryAsync<NominaPeriodo>(sql);
    }

    /// <summary>
    /// The four filters form the same key that links nom10007 lines to their receipt header in the
    /// consulta queries. One call therefore returns one receipt's lines, in clave then movimiento
    /// order.
    /// </summary>
    public static Task<IEnumerable<NominaReciboLinea>> ReciboLineasAsync(
        IDbConnection cn,
        string codigo,
        int ejercicio,
        int numeroPeriodo,
        int idTipoPeriodo)
    {
        const string sql =
        @"
            SELECT *
            FROM dbo.ReciboNominaLineas
            WHERE codigo = @codigo
              AND ejercicio = @ejercicio
              AND numeroPeriodo = @numeroPeriodo
              AND idTipoPeriodo = @idTipoPeriodo
            ORDER BY clave, movimiento;
        ";

        return cn.QueryAsync<NominaReciboLinea>(sql, new
        {
            codigo,
            ejercicio,
            numeroPeriodo,
            idTipoPeriodo
        });
    }

    /// <summary>
    /// ExecuteScalarAsync returns the first column of the first row, so an unknown code gives null.
    /// A known employee with NULL name parts still gets a string containing spaces.
    /// </summary>
    public static Task<string?> NombreEmpleadoAsync(
        IDbConnection cn,
        string codigo)
    {
        const string sql =
        @"
            SELECT
                CONCAT(e.nombres,' ',e.apellidoPaterno,' ',ISNULL(e.apellidoMaterno,'')) AS nombreCompleto
            FROM emp10002 e
            WHERE e.claveEmpleado = @codigo;
        ";

        return cn.ExecuteScalarAsync<string?>(sql, new
        {
            codigo
        });
    }

    /// <summary>
    /// The result sets must be read in the same order as the SELECTs in the batch: KPIs, department
    /// counts, history, then current period. Reordering the SQL without changing the reads would
    /// map rows onto the wrong model.
    /// </summary>
    public static async Task<(
        NominaDashKpis? Kpis,
        List<NominaDeptoConteo> Deptos,
        List<NominaPeriodoTotales> Historico,
        NominaPeriodoTotales? PeriodoActual)>
    TableroAsync(
        IDbConnection cn)
    {
        // The department set counts only ACTIVO employees per department. Its LEFT JOIN labels ids
        // with no department row 'Sin departamento' with a null id, and the set is ordered by
        // headcount. The history set takes the 12 highest ids and re-sorts them by inicio, so ids
        // 1 to 20 yield 9 to 20 in start-date order. The last set holds the period with the latest
        // inicio.
        const string sql =
        @"
            EXEC enlace.proYosoy @debug = 0,@enlace = 1;

            SELECT
                empTotales AS totalEmpleados,
                empActivos AS activos,
                empBajas AS bajas,
                departamentos,
                sueldoDiarioPromedio,
                periodoActualLabel,
                periodoActualId,
                periodoActualTotalNeto
            FROM enlace.syst10000;

            SELECT
                ISNULL(d.nombre,'Sin departamento') AS departamento,
                d.id AS idDepartamento,
                c.cnt AS empleados
            FROM
            (
                SELECT
                    e.idDepartamento,
                    COUNT(*) AS cnt
                FROM dbo.Empleados e
                WHERE e.estado = 'ACTIVO'
                GROUP BY e.idDepartamento
            ) c
            LEFT JOIN dbo.Departamentos d
                ON d.idDepartamento = c.idDepartamento
            ORDER BY empleados DESC;

            SELECT *
            FROM (
                SELECT TOP 12 *
                FROM dbo.PeriodosNomina
                ORDER BY id desc
            ) Q
            ORDER BY Q.inicio;

            SELECT TOP 1 *
            FROM dbo.PeriodosNomina
            ORDER BY inicio DESC;
        ";

        // The reader stays open until every set is read and is disposed when the method returns.
        using var multi = await cn.QueryMultipleAsync(sql);

        // ReadFirstAsync throws when the KPI set has no row, so enlace.syst10000 must hold at
        // least one row.
        var kpis =
            await multi.ReadFirstAsync<NominaDashKpis>();

        var deptos =
            (await multi.ReadAsync<NominaDeptoConteo>())
            .ToList();

        var historico =
            (await multi.ReadAsync<NominaPeriodoTotales>())
            .ToList();

        // FirstOrDefault gives null when dbo.PeriodosNomina is empty.
        var periodoActual =
            (await multi.ReadAsync<NominaPeriodoTotales>())
            .FirstOrDefault();

        return (
            kpis,
            deptos,
            historico,
            periodoActual
        );
    }
}
