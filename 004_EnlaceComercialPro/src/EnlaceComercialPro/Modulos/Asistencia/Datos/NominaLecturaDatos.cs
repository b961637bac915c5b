/*
 * Reads payroll data from the cpq tables through Dapper on a PostgreSQL connection; each method is
 * a standalone static query with no shared state and no required call order. Methods that rely on
 * tables which may be absent first probe them with to_regclass, which returns NULL instead of
 * raising an error, and then return false or an empty list rather than failing. Most table names
 * come from ModeloBritevex.T, but a few queries name their tables literally. The two "already
 * sent" counters read from either a live table or a historic one, depending on an afectado flag
 * like the one PeriodoAfectadoAsync yields.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Consultas de solo lectura sobre las tablas cpq_* (réplica de Lorlerel): empleados, turnos,
/// periodos, tarjetas de asistencia, conceptos, incidencias y registros patronales.
/// Las consultas que dependen de tablas o columnas opcionales comprueban antes que existan.
/// </summary>
public static class NominaLecturaDatos
{
    /// <summary>
    /// True only when the employee table name resolves to an existing relation; the query yields 1
    /// or 0, so it never throws on a missing table.
    /// </summary>
    public static async Task<bool> HayEmpleadosBritevexAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int>(
            $"SELECT CASE WHEN to_regclass('{ModeloBritevex.T(ModeloBritevex.cpqEmpleados)}') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>
    /// Lists each salary zone with the number of rows it has, or an empty list when the probed
    /// relation does not resolve.
    /// </summary>
    public static async Task<List<(string Zona, int Tramos)>> ZonasSalarioAsync(IDbConnection db)
    {
        // The probe uses the literal name cpqZonasEconomicas, while the data query below takes its
        // name from ModeloBritevex.T.
        bool hay = await db.ExecuteScalarAsync<int>(
            $"SELECT CASE WHEN to_regclass('cpqZonasEconomicas') IS NULL THEN 0 ELSE 1 END") == 1;
        // Returning early keeps the GROUP BY query from running against a relation that is not
        // there.
        if (!hay)
            return new List<(string, int)>();
        // COUNT(*) per Zona becomes Tramos. For example, a zone with three rows maps to (Zona, 3),
        // and ORDER BY Zona keeps the list sorted by zone.
        var filas = await db.QueryAsync<(string Zona, int Tramos)>(
            $@"SELECT Zona, COUNT(*) AS Tramos FROM {ModeloBritevex.T(ModeloBritevex.cpqZonasEconomicas)}
               GROUP BY Zona ORDER BY Zona");
        return filas.ToList();
    }

    /// <summary>
    /// Both the employee table and the shift configuration table must exist for this to return
    /// true. The optional transaction lets the caller run the check inside its own unit of work.
    /// </summary>
    public static async Task<bool> HayTurnosAsync(IDbConnection db, IDbTransaction? tx = null) =>
        await db.ExecuteScalarAsync<int>(
            $@"SELECT CASE WHEN to_regclass('{ModeloBritevex.T(ModeloBritevex.cpqEmpleados)}') IS NOT NULL
                        AND to_regclass('{ModeloBritevex.T(ModeloBritevex.cpqConfiguracionjornadastrabajo)}') IS NOT NULL
                      THEN 1 ELSE 0 END",
            transaction: tx) == 1;

    /// <summary>
    /// Returns every shift in the configuration table, ordered by CVEJORNADA, with a periodicity
    /// name attached when that lookup table exists.
    /// </summary>
    public static async Task<List<TurnoCpq>> CatalogoTurnosAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // cpqiXPeriodicidad is optional, so its presence decides which of the two SQL tails below
        // is used.
        bool hayPeriodicidad = await db.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN to_regclass('cpqiXPeriodicidad') IS NULL THEN 0 ELSE 1 END",
            transaction: tx) == 1;
        // pp holds the resolved shift table name, used as alias j in both variants.
        string pp = ModeloBritevex.T(ModeloBritevex.cpqConfiguracionjornadastrabajo);
        // Both variants end with a PeriodicidadNombre column, so TurnoCpq maps the same way either
        // way. The LEFT JOIN keeps shifts whose IDPERIODICIDAD has no match, leaving the name
        // NULL.
        string origen = hayPeriodicidad
            ? $@"p.Nombre AS PeriodicidadNombre
               FROM {pp} j
               LEFT JOIN cpqiXPeriodicidad p ON p.iPeriodo = j.IDPERIODICIDAD"
            : $@"NULL AS PeriodicidadNombre
               FROM {pp} j";
        // origen carries its own FROM clause, so the statement is built by prefixing "SELECT j.*,
        // " and appending the ORDER BY.
        return (await db.QueryAsync<TurnoCpq>(
            "SELECT j.*, " + origen + " ORDER BY j.CVEJORNADA",
            transaction: tx)).ToList();
    }

    /// <summary>Asignación de turno de cada empleado por periodicidad
    /// (cpq_configuracionjornadastrabajodetalle + la jornada de catálogo).</summary>
    public static async Task<List<EmpCpqTurno>> EmpleadosConTurnoAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // det is the per-employee detail table and jor the shift catalog; both names are resolved
        // through ModeloBritevex.T.
        string det = ModeloBritevex.T(ModeloBritevex.cpqConfiguraciontrabajodetalle);
        string jor = ModeloBritevex.T(ModeloBritevex.cpqConfiguracionjornadastrabajo);
        // The first branch keeps detail rows whose CVEJORNADA, cut at the first ' - ' and trimmed,
        // matches a catalog key with the same periodicity. For example, 'A1 - Matutino' matches
        // catalog key 'A1' and returns 'A1'. The UNION ALL branch returns every detail row with
        // its raw value. The outer query keeps three columns and one row per employee and
        // periodicity, preferring the matched row (lower Ord) over the raw one.
        return (await db.QueryAsync<EmpCpqTurno>(
            $@"SELECT DISTINCT ON (IDEmpleado, IDPeriodicidad) IDEmpleado, CVEJornada, IDPeriodicidad FROM (
                 SELECT d.IDEmpleado, j.CVEJORNADA AS CVEJornada, j.IDPERIODICIDAD AS IDPeriodicidad, 0 AS Ord
                 FROM {det} d JOIN {jor} j
                   ON j.CVEJORNADA = TRIM(SPLIT_PART(d.CVEJORNADA, ' - ', 1)) AND j.IDPERIODICIDAD = d.IDPERIODICIDAD
                 UNION ALL
                 SELECT IDEmpleado, CVEJORNADA, IDPERIODICIDAD, 1 FROM {det}
               ) q
               ORDER BY IDEmpleado, IDPeriodicidad, Ord",
            transaction: tx))
            .ToList();
    }

    /// <summary>Tipos de periodo; el tipo de fila lo decide el llamador con <c>T</c>.</summary>
    public static async Task<List<T>> TiposPeriodoAsync<T>(IDbConnection ndb) =>
        (await ndb.QueryAsync<T>($"SELECT IDTipoPeriodo, Nombre, Estatus FROM {ModeloBritevex.T(ModeloBritevex.cpqTiposperiodo)} ORDER BY Nombre")).ToList();

    /// <summary>Periodo de un tipo que incluye una fecha (el más reciente si hay varios).</summary>
    public static Task<T?> PeriodoQueIncluyeAsync<T>(IDbConnection ndb, int idTipo, string nombreTipo, DateTime f) =>
        ndb.QueryFirstOrDefaultAsync<T>(
            $@"SELECT IDPeriodo, idtipoperiodo AS IDTipoPeriodo, Ejercicio, FechaInicio, FechaFin
               FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)}
               WHERE (@t = 0 OR TipoPeriodo = @nombre) AND FechaInicio <= @f AND FechaFin >= @f
               ORDER BY FechaInicio DESC LIMIT 1",
            new { t = idTipo, nombre = nombreTipo, f = f.Date });

    /// <summary>Periodos que se traslapan con el rango [d0, d1].</summary>
    public static Task<IEnumerable<(string Tipo, int Ejercicio, int IDPeriodo, DateTime FechaInicio, DateTime FechaFin)>> PeriodosDeRangoAsync(
        IDbConnection ndb, DateTime d0, DateTime d1) =>
        ndb.QueryAsync<(string, int, int, DateTime, DateTime)>(
            $@"SELECT TipoPeriodo, Ejercicio, IDPeriodo, FechaInicio, FechaFin FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)}
               WHERE FechaInicio <= @d1 AND FechaFin >= @d0",
            new { d0, d1 });

    /// <summary>Periodo de un tipo que incluye una fecha (el más reciente si hay varios).</summary>
    public static Task<T?> PeriodoPorFechaAsync<T>(IDbConnection ndb, int idTipo, DateTime f) =>
        ndb.QueryFirstOrDefaultAsync<T>(
            $@"SELECT IDPeriodo, idtipoperiodo AS IDTipoPeriodo, Ejercicio, FechaInicio AS Ini, FechaFin AS Fin, TipoPeriodo AS Tipo
               FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)}
               WHERE idtipoperiodo = @t AND FechaInicio <= @f AND FechaFin >= @f
               ORDER BY FechaInicio DESC LIMIT 1",
            new { t = idTipo, f = f.Date });

    /// <summary>Periodos que se traslapan con el rango: tipo, número, ejercicio, inicio y fin.</summary>
    public static async Task<List<(string, int, int, DateTime, DateTime)>> PeriodosEnRangoAsync(IDbConnection ndb, DateTime d0, DateTime d1) =>
        (await PeriodosDeRangoAsync(ndb, d0, d1)).Select(p => (p.Tipo, p.IDPeriodo, p.Ejercicio, p.FechaInicio, p.FechaFin)).ToList();

    /// <summary>Periodos de un tipo con su estatus. Con fecha, los que llegan hasta ese día;
    /// sin fecha, ordenados con el periodo en curso primero.</summary>
    public static async Task<List<T>> PeriodosParaListaAsync<T>(IDbConnection ndb, int idTipo, DateTime? fecha, DateTime hoy, int n)
    {
        // When fecha has a value, the query returns periods of the chosen type that start on or
        // before fecha and end no earlier than n−1 days before it. With n = 7, that is periods
        // ending within the six days before fecha or later. LIMIT is max(n,1) × max(distinct
        // period types, 4); for n = 7 and 3 types, that gives 28 rows. Without fecha, there is no
        // range or limit, and each type's period covering hoy sorts first, because a true boolean
        // sorts first under DESC, followed by later FechaFin. With idTipo 0, only types 1, 3, 4
        // and 9 are listed. Status columns come from a LEFT JOIN and are NULL when the period has
        // no status row. Actual is 1 when a delivery-date row marks the period with PeriodoActual
        // = 1.
        return (await ndb.QueryAsync<T>(
            fecha.HasValue
                ? $@"SELECT p.IDPeriodo, p.FechaInicio, p.FechaFin, p.Ejercicio, p.TipoPeriodo,
                            p.IDTipoPeriodo, p.TipoNomina,
                            CASE WHEN p.FechaInicio <= @f AND p.FechaFin >= @f THEN 1 ELSE 0 END AS VigenteEn,
                            e.Estatus, e.Finiquito, e.Afectado, e.Sindicalizado, e.Pagado, e.Timbrado, e.Impreso, e.Dispersion,
                            CASE WHEN EXISTS (SELECT 1 FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosFechaEntrega)} f
                                  WHERE f.IDTipoPeriodo = p.IDTipoPeriodo AND f.IDPeriodo = p.IDPeriodo AND f.PeriodoActual = 1) THEN 1 ELSE 0 END AS Actual
                     FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)} p
                     LEFT JOIN {ModeloBritevex.T(ModeloBritevex.cpqPeriodosEstatus)} e
                       ON e.IDTipoPeriodo = p.IDTipoPeriodo AND e.IDPeriodo = p.IDPeriodo
                     WHERE ((@t = 0 AND p.IDTipoPeriodo IN (1,3,4,9))
                         OR (@t > 0 AND p.IDTipoPeriodo = @t))
                       AND (p.IDTipoPeriodo NOT IN (2,5) OR @f BETWEEN DATE_TRUNC('month', @f) AND (DATE_TRUNC('month', @f) + INTERVAL '1 month - 1 day'))
                       AND p.FechaInicio <= @f AND p.FechaFin >= (@f - (@n - 1) * INTERVAL '1 day')
                     ORDER BY p.IDTipoPeriodo, p.FechaInicio DESC
                     LIMIT (GREATEST(@n,1) * GREATEST((SELECT COUNT(DISTINCT IDTipoPeriodo) FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)}), 4))"
                : $@"SELECT p.IDPeriodo, p.FechaInicio, p.FechaFin, p.Ejercicio, p.TipoPeriodo,
                            p.IDTipoPeriodo, p.TipoNomina,
                            CASE WHEN p.FechaInicio <= @hoy AND p.FechaFin >= @hoy THEN 1 ELSE 0 END AS VigenteEn,
                            e.Estatus, e.Finiquito, e.Afectado, e.Sindicalizado, e.Pagado, e.Timbrado, e.Impreso, e.Dispersion,
                            CASE WHEN EXISTS (SELECT 1 FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosFechaEntrega)} f
                                  WHERE f.IDTipoPeriodo = p.IDTipoPeriodo AND f.IDPeriodo = p.IDPeriodo AND f.PeriodoActual = 1) THEN 1 ELSE 0 END AS Actual
                     FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)} p
                     LEFT JOIN {ModeloBritevex.T(ModeloBritevex.cpqPeriodosEstatus)} e
                       ON e.IDTipoPeriodo = p.IDTipoPeriodo AND e.IDPeriodo = p.IDPeriodo
                     WHERE ((@t = 0 AND p.IDTipoPeriodo IN (1,3,4,9))
                         OR (@t > 0 AND p.IDTipoPeriodo = @t))
                       AND (p.IDTipoPeriodo NOT IN (2,5) OR @hoy BETWEEN DATE_TRUNC('month', @hoy) AND (DATE_TRUNC('month', @hoy) + INTERVAL '1 month - 1 day'))
                     ORDER BY p.IDTipoPeriodo,
                              (p.FechaInicio <= @hoy AND p.FechaFin >= @hoy) DESC, p.FechaFin DESC",
            new { t = idTipo, f = (fecha ?? hoy).Date, hoy, n })).ToList();
    }

    /// <summary>Días de la rejilla de incidencias: por número de empleado, los días con
    /// su tarjeta de asistencia.</summary>
    public static async Task<List<(int N, string Tarjeta, DateTime Fecha)>> DiasDeTarjetasAsync(IDbConnection ndb, DateTime desde, DateTime hasta1)
    {
        // The range is half-open, so hasta1 itself is excluded. Days with Tarjeta 0 are skipped,
        // and Tarjeta is cast to text to fit the string field of the tuple.
        return (await ndb.QueryAsync<(int, string, DateTime)>(
            $@"SELECT NumeroEmpleado, Tarjeta::text, Fecha FROM {ModeloBritevex.T(ModeloBritevex.cpqAsistenciadiaria)}
               WHERE Fecha >= @desde AND Fecha < @hasta1 AND Tarjeta != 0",
            new { desde, hasta1 })).ToList();
    }

    /// <summary>Número y código de todos los empleados del catálogo.</summary>
    public static async Task<List<(int N, string Codigo)>> CodigosEmpleadoAsync(IDbConnection ndb) =>
        (await ndb.QueryAsync<(int, string)>($"SELECT NumeroEmpleado, CodigoEmpleado FROM {ModeloBritevex.T(ModeloBritevex.cpqEmpleados)}")).ToList();

    /// <summary>"Empl. Desde" y estatus de alta de un empleado por su código.</summary>
    public static Task<T?> EstadoEmpleadoAsync<T>(IDbConnection ndb, string codigo) =>
        ndb.QueryFirstOrDefaultAsync<T>(
            $@"SELECT e.EmplDesde, COALESCE(cfg.IDStatus, 0) AS ElaboroAlta
               FROM {ModeloBritevex.T(ModeloBritevex.cpqEmpleados)} e
               LEFT JOIN {ModeloBritevex.T(ModeloBritevex.cpqConfiguracionaltas)} cfg ON cfg.IDEmpleado = e.NumeroEmpleado
               WHERE COALESCE(e.CodigoEmpleado, '') = @c", new { c = codigo });

    /// <summary>¿Existe una percepción con ese número de concepto?</summary>
    public static async Task<bool> ExistePercepcionAsync(IDbConnection ndb, int? numero) =>
        await ndb.ExecuteScalarAsync<int>(
            $"SELECT COUNT(*) FROM {ModeloBritevex.T(ModeloBritevex.cpqConceptos)} WHERE NumeroConcepto = @con AND IDTipoConcepto = 1",
            new { con = numero }) > 0;

    /// <summary>¿Existe un concepto no opcional cuyo código coincide exactamente con el mnemónico?</summary>
    public static async Task<bool> ExisteIncidenciaPorHorasAsync(IDbConnection ndb, string mnemonico) =>
        await ndb.ExecuteScalarAsync<int>(
            $"SELECT COUNT(*) FROM {ModeloBritevex.T(ModeloBritevex.cpqConceptos)} WHERE isOpcional = 0 AND TRIM(COALESCE(Concepto,'')) = @cl",
            new { cl = mnemonico }) > 0;

    /// <summary>
    /// Aggregates over every status row with this IDPeriodo, whatever its period type. The result
    /// is true if any row is affected, and null when no row exists, because MAX over zero rows
    /// returns NULL.
    /// </summary>
    public static async Task<bool?> PeriodoAfectadoAsync(IDbConnection ndb, int idPeriodo) =>
        await ndb.QueryFirstOrDefaultAsync<bool?>(
            $"SELECT MAX(Afectado::int)::boolean FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosEstatus)} WHERE IDPeriodo = @per",
            new { per = idPeriodo });

    /// <summary>IDs de incidencia de un lote de códigos, en una sola consulta.</summary>
    public static async Task<List<int>> IdsPorCodigosAsync(IDbConnection ndb, List<string> codigos) =>
        (await ndb.QueryAsync<int>(
            $@"SELECT IDIncidencia FROM {ModeloBritevex.T(ModeloBritevex.cpqIncidencias)} WHERE Mnemonico = ANY(@cods)",
            new { cods = codigos })).ToList();

    /// <summary>Cuántas incidencias hay ya en nómina para el periodo y los empleados dados;
    /// si el periodo está afectado se leen del histórico.</summary>
    public static Task<int> IncidenciasEnviadasAsync(IDbConnection ndb, int idPeriodo, List<int> ids, bool afectado)
    {
        // An affected period is read from the historic table and an unaffected one from the live
        // table; both names are literal here rather than resolved through ModeloBritevex.T.
        string tabla = afectado ? "cpq_incidenciasmovhistorico" : "cpq_incidenciasmov";
        // The cancellation filter applies only to the live table, and a NULL Cancelado counts as
        // not cancelled.
        string filtro = afectado ? "" : " AND COALESCE(Cancelado, 0) = 0";
        // ids is bound as an array for ANY. An empty list matches nothing, so the count is 0.
        return ndb.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM " + tabla + " WHERE IDPeriodo = @per AND IDEmpleado = ANY(@ids)" + filtro,
            new { per = idPeriodo, ids });
    }

    /// <summary>IDs de concepto de las percepciones con esos números.</summary>
    public static async Task<List<int>> IdsPercepcionesAsync(IDbConnection ndb, List<int> numeros) =>
        (await ndb.QueryAsync<int>(
            $"SELECT IDConcepto FROM {ModeloBritevex.T(ModeloBritevex.cpqConceptos)} WHERE NumeroConcepto = ANY(@conceptos) AND IDTipoConcepto = 1",
            new { conceptos = numeros })).ToList();

    /// <summary>Número e importe total de los movimientos ya en nómina para el periodo,
    /// los empleados y los conceptos dados; si el periodo está afectado se leen del histórico.</summary>
    public static Task<(int Cantidad, decimal Importe)> MovimientosEnviadosAsync(IDbConnection ndb, int idPeriodo, List<int> ids, List<int> idConceptos, bool afectado)
    {
        // Chooses the historic or live payroll movement table from the afectado flag, in the same
        // way the incident count does.
        string tabla = afectado ? "cpq_movimientosnominahistorico" : "cpq_movimientosnomina";
        // COUNT and COALESCE(SUM, 0) always yield exactly one row, so QueryFirstAsync gets (0, 0)
        // rather than an exception when nothing matches. Only rows matching the period, one of the
        // employees and one of the concept IDs are counted.
        return ndb.QueryFirstAsync<(int, decimal)>(
            "SELECT COUNT(*), COALESCE(SUM(Importe), 0) FROM " + tabla
            + " WHERE IDPeriodo = @per AND IDEmpleado = ANY(@ids) AND IDConcepto = ANY(@idc)",
            new { per = idPeriodo, ids, idc = idConceptos });
    }

    /// <summary>Catálogo de tipos de incidencia (mnemónico y descripción).</summary>
    public static async Task<List<(string Mnemonico, string Descripcion)>> TiposIncidenciaAsync(IDbConnection ndb) =>
        (await ndb.QueryAsync<(string, string)>(
            $"SELECT Mnemonico, Descripcion FROM {ModeloBritevex.T(ModeloBritevex.cpqIncidencias)} ORDER BY Mnemonico")).ToList();

    /// <summary>Números de concepto de todas las percepciones.</summary>
    public static async Task<List<int>> PercepcionesAsync(IDbConnection ndb) =>
        (await ndb.QueryAsync<int>(
            $"SELECT NumeroConcepto FROM {ModeloBritevex.T(ModeloBritevex.cpqConceptos)} WHERE IDTipoConcepto = 1 ORDER BY NumeroConcepto")).ToList();

    /// <summary>Periodo semanal que incluye el día dado.</summary>
    public static Task<(int IDPeriodo, int IDTipoPeriodo, int Ejercicio, string TipoPeriodo, DateTime FechaInicio, DateTime FechaFin)> PeriodoSemanalAsync(IDbConnection ndb, DateTime dia) =>
        ndb.QueryFirstOrDefaultAsync<(int, int, int, string, DateTime, DateTime)>(
            $@"SELECT IDPeriodo, IDTipoPeriodo, Ejercicio, TipoPeriodo, FechaInicio, FechaFin
               FROM {ModeloBritevex.T(ModeloBritevex.cpqPeriodosmov)}
               WHERE FechaInicio <= @lunes AND FechaFin >= @lunes AND (FechaFin::date - FechaInicio::date) = 6
               ORDER BY FechaInicio DESC LIMIT 1",
            new { lunes = dia });

    /// <summary>Registros patronales; lista vacía si la tabla o sus columnas aún no existen.</summary>
    public static async Task<List<(string Registro, string RazonSocial, int Id)>> RegistrosPatronalesAsync(IDbConnection db)
    {
        // All three conditions must hold: the table resolves, and information_schema lists both
        // the RegistroPatronal and RazonSocial columns. ILIKE makes the name checks
        // case-insensitive, and table_name is not restricted to a schema.
        bool hay = await db.ExecuteScalarAsync<int>(
            @"SELECT CASE WHEN to_regclass('cpqRegistroPatronal') IS NOT NULL
                        AND EXISTS (SELECT 1 FROM information_schema.columns
                                    WHERE table_name ILIKE 'cpqRegistroPatronal' AND column_name ILIKE 'RegistroPatronal')
                        AND EXISTS (SELECT 1 FROM information_schema.columns
                                    WHERE table_name ILIKE 'cpqRegistroPatronal' AND column_name ILIKE 'RazonSocial')
                      THEN 1 ELSE 0 END") == 1;
        // Returning early avoids querying columns that the check could not find.
        if (!hay)
            return new List<(string, string, int)>();
        // Each tuple is (registry number, business name, ID), ordered by registry number.
        return (await db.QueryAsync<(string, string, int)>(
            @"SELECT RegistroPatronal, RazonSocial, IDRegistroPatronal FROM cpqRegistroPatronal
              ORDER BY RegistroPatronal")).ToList();
    }
}
