/*
 * Reads the payroll data behind the annual benefit figures, with every method sending one Dapper
 * query and returning its rows unchanged. The two schema probes return 1 when the named column
 * exists and null when it does not, because ExecuteScalar yields null when the query returns no
 * row. Callers can use these results to decide which queries to run. Receipt queries only consider
 * rows with TimbradoCorrecto = 1. Each method uses only the connection it is given, so the methods
 * share no state and can be called in any order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    /// <summary>
    /// Acceso a datos del módulo de Prestaciones: recibos timbrados (iEmpleadosRecibosCFDI) cruzados con sus percepciones
    /// y los días trabajados por periodo. Solo lectura; toda la agregación ocurre en memoria.
    /// </summary>
    public static class PrestacionesDatos
    {
        /// <summary>Existe iEmpleadosExpedientes.FechaIngreso, base para idEmpleado / antigüedad.</summary>
        public static Task<int?> HayExpedientesAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int?>(
                "SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='iEmpleadosExpedientes' AND COLUMN_NAME='FechaIngreso';");

        /// <summary>Expedientes mínimos (CURP↔empleado) y su fecha de ingreso.</summary>
        public static Task<IEnumerable<PrestacionExpedienteFila>> ExpedientesAsync(IDbConnection db) =>
            db.QueryAsync<PrestacionExpedienteFila>(
                "SELECT IDEmpleado, CURP, FechaIngreso FROM iEmpleadosExpedientes;");

        /// <summary>¿Están las columnas SAT (ClaveMetodoPago/UUID) en iEmpleadosRecibosCFDI?</summary>
        public static Task<int?> HayRecibosCfdiAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int?>(
                "SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='iEmpleadosRecibosCFDI' AND COLUMN_NAME='ClaveMetodoPago';");

        /// <summary>
        /// Percepciones por recibo (TimbradoCorrecto = 1) con la fecha de pago PagoDesde y, solo si
        /// <paramref name="conSat"/>, el MontoPeriodico y el PaymentMethod.
        /// </summary>
        public static Task<IEnumerable<PrestacionPercepcionFila>> PercepcionesAsync(IDbConnection db, bool conSat)
        {
            // The {0} placeholder sits right after TotalGravado so that the optional columns
            // extend the select list. The inner join keeps only receipt lines of the one
            // percepcion type in the filter. A receipt with no such line yields no row, and a
            // receipt with several such lines yields one row per line.
            const string baseSql = @"SELECT R.ID, R.IDEmpleado, R.Ejercicio, R.PagoDesde, L.TotalExento, L.TotalGravado{0}
                        FROM iEmpleadosRecibosCFDI R
                        JOIN iEmpleadosCFDIPercepciones_Completo L ON L.ReciboID = R.ID AND L.SATTipoPercepcion = '045'
                        WHERE R.TimbradoCorrecto = 1;";
            // The fragment starts with a comma so it can follow TotalGravado directly. With conSat
            // true the select list ends in "L.TotalGravado, L.MontoPeriodico, R.PaymentMethod".
            // With false it ends at TotalGravado, and Dapper leaves the two extra properties at
            // their default values. Passing true against a schema without those columns makes SQL
            // Server reject the query.
            var extra = conSat
                ? ", L.MontoPeriodico, R.PaymentMethod"
                : "";
            // Only one of two fixed fragments is placed into the text, so the statement has
            // exactly two shapes. The timeout is 120 seconds because the join reads every stamped
            // receipt and no filter narrows it.
            return db.QueryAsync<PrestacionPercepcionFila>(
                string.Format(baseSql, extra), commandTimeout: 120);
        }

        /// <summary>Último recibo por CURP (CURP, PagoHasta) — la "UltimaNomina" del trabajador para el enriquecimiento.</summary>
        public static Task<IEnumerable<(string Curp, DateTime PagoHasta)>> UltimoReciboPorCurpAsync(IDbConnection db) =>
            db.QueryAsync<(string Curp, DateTime PagoHasta)>(
                "SELECT R.CURP, MAX(R.PagoHasta) AS PagoHasta FROM iEmpleadosRecibosCFDI R WHERE R.TimbradoCorrecto = 1 GROUP BY R.CURP;");

        /// <summary>Fecha de descarga más reciente (cabecera del informe).</summary>
        public static Task<DateTime?> UltimaDescargaAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<DateTime?>(
                "SELECT MAX(FechaDescarga) FROM iEmpleadosRecibosCFDI WHERE TimbradoCorrecto = 1;");

        /// <summary>¿Tiene el detalle de percepciones las columnas MontoPeriodico y PaymentMethod que PercepcionesAsync(conSat: true) lee?</summary>
        public static async Task<bool> NominaTieneTipoNominaAsync(IDbConnection db) =>
            await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS
                  WHERE (TABLE_NAME='iEmpleadosCFDIPercepciones_Completo' AND COLUMN_NAME='MontoPeriodico')
                     OR (TABLE_NAME='iEmpleadosRecibosCFDI' AND COLUMN_NAME='PaymentMethod');") == 2;

        /// <summary>
        /// Movimientos IMSS de las constancias enviadas. Los lee el módulo Personal
        /// (MovimientosImssService.MovimientosDeConstanciasAsync), que aún no está en el build: hasta
        /// entonces falla y PrestacionesService toma los periodos de la fecha de ingreso.
        /// </summary>
        public static Task<List<EnlaceComercialPro.Modulos.Personal.Servicios.MovimientoConstancia>> MovimientosAsync(IDbConnection db) =>
            throw new NotSupportedException("Los movimientos de constancias IMSS (módulo Personal) no están en el build.");

        /// <summary>Días pagados por periodo dentro de un rango de fechas.</summary>
        public static Task<IEnumerable<(string Codigo, DateTime Periodo, decimal DiasPagados)>> DiasPagadosAsync(IDbConnection db, DateTime y0, DateTime y1) =>
            db.QueryAsync<(string Codigo, DateTime Periodo, decimal DiasPagados)>(
                @"SELECT Codigo, Periodo, DiasPagados FROM iNominaTrabajadoresHorasDias WHERE Periodo >= @y0 AND Periodo <= @y1;",
                new { y0, y1 });
    }
}
