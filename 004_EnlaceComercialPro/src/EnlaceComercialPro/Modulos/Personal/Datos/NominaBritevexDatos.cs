/*
 * Reads employee data from a payroll database. EsNominaAsync tests whether dbo.empleado has a CURP
 * or NSS column, and EmpleadosAsync then returns employees with those values aliased to fixed
 * column names.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos
{
    public static partial class NominaBritevexDatos
    {
        /// <summary>
        /// TOP 1 1 yields 1 when at least one column matches and null otherwise, so a missing table
        /// gives false.
        /// </summary>
        public static async Task<bool> EsNominaAsync(IDbConnection db) =>
            (await db.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.empleado') AND name IN ('CURP','NSS')")) == 1;

        /// <summary>
        /// Left joins keep employees with no company, worker type or workday. Style 120 cut to
        /// char(10) gives yyyy-MM-dd text. EsBaja is 1 when FechaBaja is set. Rows with a null or
        /// blank CURP are skipped.
        /// </summary>
        public static Task<IEnumerable<T>> EmpleadosAsync<T>(IDbConnection db) => db.QueryAsync<T>(@"
            SELECT e.idempleado AS IdTrabajador, e.codigoempleado AS CLAVE_TRABAJADOR,
                   CONCAT(e.Nombres, ' ', e.Apellidos) AS NOMBRE, e.nss AS NSS, e.curp AS CURP,
                   e.BaseSalarialCotizacion AS SALARIO_DIARIO_INTEGRADO, c.rfc AS CONTRATANTE,
                   t.tipotrabajador AS TIPO_TRABAJADOR, j.AbrJornadaLaboral AS JORNADA,
                   e.TipoSalario AS TIPO_SALARIO, e.causabaja AS CAUSA_BAJA,
                   CONVERT(char(10), e.FechaAlta, 120) AS FECHA_ALTA,
                   CONVERT(char(10), e.FechaBaja, 120) AS FECHA_BAJA,
                   CAST(CASE WHEN e.FechaBaja IS NULL THEN 0 ELSE 1 END AS bit) AS EsBaja
            FROM empleado e
            LEFT JOIN Empresa c ON c.IdEmpresa = e.idempresa
            LEFT JOIN TipoTrabajador t ON t.IdTipoTrabajador = e.idtipotrabajador
            LEFT JOIN JornadaLaboral j ON j.IdJornadaLaboral = e.IdJornadaLaboral
            WHERE e.curp IS NOT NULL AND LTRIM(RTRIM(e.curp)) <> ''
            ORDER BY e.FechaAlta");
    }
}
