/*
 * Runs the reads and writes of the payroll pre-calculation for one period: period data,
 * minimum-wage and work-risk tariffs, payroll variables, concept formulas, accruals, the employee
 * base, incidents, standing deductions and credits, and then storage of calculated movements and
 * the worksheet. Every method is a static Dapper call on a connection the caller owns, so the
 * class holds no state. Many reads take the caller's transaction and use TABLOCK with XLOCK, which
 * keeps exclusive table locks until that transaction ends, so they must run inside it and block
 * other sessions meanwhile. MarcarCalculadoAsync flags the period once results are stored.
 */
using System.Data;
using Dapper;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Acceso a datos del cálculo de la prenómina (motor nativo de nómina):
/// periodo, fechas, salario mínimo, primas, parámetros, mapa de acumulados, base de empleados,
/// incidencias, incapacidades, permanentes de arrastre, créditos Infonavit/Fonacot y el RECIBO/HOJATRABAJO.
/// </summary>
public static class MotorPrenominaDatos
{
    /// <summary>
    /// Returns PP_DIAS of the period's type. The result is null both when the period does not exist
    /// and when its WC_ID_PP matches no type row, because the LEFT JOIN keeps the period with null
    /// type columns, so callers cannot tell these two cases apart.
    /// </summary>
    public static Task<int?> DiasTipoPeriodoAsync(IDbConnection db, int idPeriodo) =>
        db.QueryFirstOrDefaultAsync<int?>("""
            SELECT t.PP_DIAS FROM WC_Tperiodos p LEFT JOIN WC_Tperiodos_Tipo t ON t.PP_ID = p.WC_ID_PP
            WHERE p.IDPERIODO = @p
            """, new { p = idPeriodo });

    /// <summary>
    /// Reads one period with its type columns (alias x) and hierarchy columns (alias t). Both joins
    /// are LEFT, so PP_DIAS, PP_NO_FERIAS_PROP and AUTORIZADOTIPO may be null. WC_CALCULADO is
    /// coalesced to 0, so a period never flagged reads as not calculated. Returns null for an
    /// unknown IDPERIODO.
    /// </summary>
    public static Task<dynamic?> PeriodoAsync(IDbConnection db, int idPeriodo) =>
        db.QueryFirstOrDefaultAsync<dynamic>("""
            SELECT p.IDPERIODO, p.WC_ID_T_PERIODO, p.WC_DESDE, p.WC_HASTA, p.WC_DIAS_PAGADOS, p.WC_DIAS, p.WC_TIPO, ISNULL(p.WC_CALCULADO,0) AS WC_CALCULADO,
                   p.WC_DIAS_ACUMULADO, p.WC_SD_ADICIONAL, x.PP_DIAS, t.AUTORIZADOTIPO, x.PP_NO_FERIAS_PROP
            FROM WC_Tperiodos p LEFT JOIN WC_Tperiodos_Tipo x ON x.PP_ID = p.WC_ID_PP LEFT JOIN WC_Tperiodos_Tipo_Jerarquias t ON t.IDTIPOPERIODO = p.WC_ID_T_PERIODO
            WHERE p.IDPERIODO = @p
            """, new { p = idPeriodo });

    /// <summary>Días a calcular, su divisor y nóminas acumuladas de un periodo tipo 7.</summary>
    public static Task<(double Dias, int Divisor, string Acumuladas)> SeptimosTipoPeriodoAsync(IDbConnection db, int idPeriodo) =>
        db.QueryFirstOrDefaultAsync<(double, int, string)>("""
            SELECT t.PP_DIAS, t.PP_DIAS_DIVISOR, t.PP_ACUMULADAS FROM WC_Tperiodos p LEFT JOIN WC_Tperiodos_Tipo t ON t.PP_ID = p.WC_ID_PP
            WHERE p.IDPERIODO = @p
            """, new { p = idPeriodo });

    /// <summary>Idperiodo del periodo anterior (mismo tipo y ejercicio, con el número indicado).</summary>
    public static Task<int?> PeriodoAnteriorAsync(IDbConnection db, int idTipo, int ejercicio, int numeroAnterior) =>
        db.QueryFirstOrDefaultAsync<int?>("""
            SELECT MAX(t.IDPERIODO) FROM WC_Tperiodos t WHERE t.WC_ID_T_PERIODO = @t AND t.EJERCICIO = @e AND t.NUMERO = @n
            """, new { t = idTipo, e = ejercicio, n = numeroAnterior });

    /// <summary>
    /// Chooses the tariff row in force at fin: the one whose WC_VIGENTE_HASTA is the earliest value
    /// strictly later than fin. With rows ending on day 10 and day 40, a fin of day 9 gets the
    /// first row. A fin of day 10 skips it because of the strict comparison and gets the second.
    /// Returns null when no row ends after fin.
    /// </summary>
    public static Task<int?> RenglonSalarioMinimoAsync(IDbConnection db, DateTime fin) =>
        db.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 IDTARIFA FROM SALARIOS_MINIMOS WHERE WC_VIGENTE_HASTA > @f ORDER BY WC_VIGENTE_HASTA", new { f = fin });

    /// <summary>
    /// Returns every column and amount pair stored under the row id picked by
    /// RenglonSalarioMinimoAsync. There is no ORDER BY, so the pairs arrive in no guaranteed order
    /// and should be looked up by Columna. An unknown id gives an empty sequence.
    /// </summary>
    public static Task<IEnumerable<(int Columna, double Monto)>> ColumnasSalarioMinimoAsync(IDbConnection db, int renglon) =>
        db.QueryAsync<(int, double)>("SELECT WC_COLUMNA, WC_MONTO FROM SALARIOS_MINIMOS WHERE IDTARIFA = @r", new { r = renglon });

    /// <summary>
    /// Active geographic zones as id and WC_CADENA pairs; zones not flagged active are left out.
    /// </summary>
    public static Task<IEnumerable<(int Id, string Cadena)>> ZonasEmpleadosAsync(IDbConnection db) =>
        db.QueryAsync<(int, string)>("SELECT NOM_ZONASE2, WC_CADENA FROM WNOM_ZONASGEOG_C2 WHERE NOM_ZONASE2_ACTIVO = 1");

    /// <summary>
    /// Reads the fixed work-risk premium from Globales in the DALTERIA database, so the login also
    /// needs access to that database. Returns null when the table is empty or the value is null.
    /// With several rows, the one returned is unspecified.
    /// </summary>
    public static Task<decimal?> PrimaRiesgoFijaAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<decimal?>("SELECT PrimaRiesgoTrabajo FROM DALTERIA.dbo.Globales");

    /// <summary>
    /// Same selection rule as RenglonSalarioMinimoAsync, applied to PRIMA_RIESGO_TRABAJO: the
    /// earliest WC_VIGENTE_HASTA strictly after fin, or null when there is none.
    /// </summary>
    public static Task<int?> RenglonPrimaRiesgoAsync(IDbConnection db, DateTime fin) =>
        db.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 IDTARIFA FROM PRIMA_RIESGO_TRABAJO WHERE WC_VIGENTE_HASTA > @f ORDER BY WC_VIGENTE_HASTA", new { f = fin });

    /// <summary>
    /// Premium per column for the chosen row; unlike the minimum-wage columns, these come ordered
    /// by WC_COLUMNA ascending.
    /// </summary>
    public static Task<IEnumerable<(int Columna, double Prima)>> ColumnasPrimaRiesgoAsync(IDbConnection db, int renglon) =>
        db.QueryAsync<(int, double)>("SELECT WC_COLUMNA, WC_PRIMA FROM PRIMA_RIESGO_TRABAJO WHERE IDTARIFA = @r ORDER BY WC_COLUMNA", new { r = renglon });

    /// <summary>
    /// Active employer-registration columns as column number and NOM_PATRONAL_VALOREN pairs;
    /// inactive ones are skipped.
    /// </summary>
    public static Task<IEnumerable<(int Columna, string Valor)>> ColumnasRegistroPatronalAsync(IDbConnection db) =>
        db.QueryAsync<(int, string)>("SELECT NOM_PATRONAL_COLUMNA, NOM_PATRONAL_VALOREN FROM NOM_PATRONAL_C2 WHERE NOM_PATRONAL_ACTIVO = 1");

    /// <summary>
    /// Work-risk registration of every employee, with no filter. An employee with several rows in
    /// EMPLEADOS_RIESGO_TRABAJO appears several times, so a caller building a map by employee keeps
    /// only one of them.
    /// </summary>
    public static Task<IEnumerable<(int Empleado, string Registro)>> RegistroPatronalEmpleadosAsync(IDbConnection db) =>
        db.QueryAsync<(int, string)>("SELECT IDEMPLEADO, WC_REGISTRO FROM EMPLEADOS_RIESGO_TRABAJO");

    /// <summary>
    /// Text in WC_CAMPO4 of the RET_ISR_SAL_MIN variable, or null when the variable row is missing.
    /// If the variable is defined more than once, which row is read is unspecified.
    /// </summary>
    public static Task<string?> VariableRetIsrSalMinAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string>("SELECT WC_CAMPO4 FROM NOM_VALORES_VARIABLES WHERE WC_VARIABLE = 'RET_ISR_SAL_MIN'");

    /// <summary>
    /// Same lookup for INFONAVIT_SUSPENDE_NOM, returning its WC_CAMPO4 or null.
    /// </summary>
    public static Task<string?> VariableInfonavitSuspendeAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string>("SELECT WC_CAMPO4 FROM NOM_VALORES_VARIABLES WHERE WC_VARIABLE = 'INFONAVIT_SUSPENDE_NOM'");

    /// <summary>
    /// Reads WC_CAMPO1, not WC_CAMPO4, of OPCION_DIAS_DESCANSO through the caller's transaction.
    /// TABLOCK with XLOCK takes an exclusive lock on the whole NOM_VALORES_VARIABLES table that
    /// lasts until that transaction ends, so other sessions touching variables wait. The
    /// transaction must belong to db. ExecuteScalar yields null when the variable is missing.
    /// </summary>
    public static Task<string?> VariableOpcionDiasDescansoAsync(IDbConnection db, IDbTransaction tx) =>
        db.ExecuteScalarAsync<string>("SELECT WC_CAMPO1 FROM NOM_VALORES_VARIABLES WITH (TABLOCK, XLOCK) WHERE WC_VARIABLE = 'OPCION_DIAS_DESCANSO'", transaction: tx);

    /// <summary>Variables constantes de nómina (VARIABLE → CAMPO1) no prestadas para esta nómina.</summary>
    public static Task<IEnumerable<(string Variable, string Campo1)>> VariablesConstantesAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<(string, string)>("SELECT WC_VARIABLE, WC_CAMPO1 FROM NOM_VALORES_VARIABLES WITH (TABLOCK, XLOCK) WHERE WC_VARIABLE IN ('RET_EMP_INFONAVIT','RET_EMP_FONACOT','RET_EMP_PENSION_ALIMENTICIA','RET_EMP_PERM_ARRASTRE','RET_EMP_PRIMA_SEGURO') AND WC_NOM_PRESTAR_CAMPOS = 0", transaction: tx);

    /// <summary>Conceptos con ajuste anual de ISR (CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL) que no ejecutan formulas.</summary>
    public static Task<IEnumerable<int>> IsrAutomaticosAsync(IDbConnection db) =>
        db.QueryAsync<int>("SELECT CP_ID FROM WC_Catalogo_Conceptos WHERE CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL > 0 AND CP_NO_EJECUTAR_FORMULAS = 1");

    /// <summary>
    /// Reads ID_TIPO_CALCULO_MENSUAL_ANUAL from the first row of WC_Informacion_Timbrado, with no
    /// filter or ordering. Returns null when the table is empty or the value is null.
    /// </summary>
    public static Task<int?> TipoCalculoIsrAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<int?>("SELECT ID_TIPO_CALCULO_MENSUAL_ANUAL FROM WC_Informacion_Timbrado");

    // Diferenciador: percepciones cuyo gravado/sueldo diario depende del tipo de periodo (filtro de GRA_TIPOPERIODO por código de config).
    public static Task<IEnumerable<dynamic>> FormulasGravadoPercepcionesAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>("""
            SELECT DISTINCT h.CP_ID, x.WC_T_PERIODO AS GRA_TIPOPERIODO, t.CP_ISN,
                   p.CP_EJECUTAR, p.WC_EJECUTAR4, IIF(CP_TENER_SDI=1, p.CP_FORMULA_SDI, NULL) AS CP_FORMULA_SDI,
                   p.CP_FORMULA, p.WC_EJECUTAR, p.WC_EJECUTAR_CONDICION, p.CP_EJECUTAR_EXENTO, p.CP_EXENTO_LIMITE, p.CP_EXENTO_LIMITE_FORMULA,
                   1 AS CP_TODOS_PERIODOS, p.CP_EJECUTAR_TOTAL, p.CP_NO_CONSIDERA_INCIDENCIAS, p.CP_TENER_SDI, p.CP_PRECISION, p.CP_REDONDEO, p.CP_FORMULAEXT, p.CP_PARAMETROEXT,
                   t.CP_FORMULA_EDO_GRAVADO, t.CP_FORMULA_EDO_EXENTO, t.CP_EDO_EX_LIMITE, t.CP_EDO_EX_LIMITE_FORM, t.CP_NUMERO
            FROM WC_Catalogo_Conceptos h
            LEFT JOIN WC_Catalogo_Conceptos_Parametros p ON p.CP_ID = h.CP_ID AND p.CP_FILTRO = '@PR_IDTIPOPERIODO'
            LEFT JOIN WC_Catalogo_Conceptos_Formulas x ON x.CP_ID = h.CP_ID LEFT JOIN WC_Catalogo_Conceptos_Formulas_SAT t ON t.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Clasificacion a ON a.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Parametros l ON l.CP_ID = h.CP_ID AND l.CP_FILTRO = 'PR_ISP_FORM_GRAVADA' AND a.OIT_NUM = 19
            WHERE (p.CP_EJECUTAR_TOTAL = 0) AND h.CP_ID < 400
            UNION
            SELECT DISTINCT x.CP_ID, x.WC_T_PERIODO AS GRA_TIPOPERIODO, t.CP_ISN,
                   p.CP_EJECUTAR, p.WC_EJECUTAR4, p.CP_FORMULA_SDI, p.CP_FORMULA, p.WC_EJECUTAR, p.WC_EJECUTAR_CONDICION, p.CP_EJECUTAR_EXENTO, p.CP_EXENTO_LIMITE, p.CP_EXENTO_LIMITE_FORMULA,
                   1 AS CP_TODOS_PERIODOS, p.CP_EJECUTAR_TOTAL, p.CP_NO_CONSIDERA_INCIDENCIAS, p.CP_TENER_SDI, p.CP_PRECISION, p.CP_REDONDEO, p.CP_FORMULAEXT, p.CP_PARAMETROEXT,
                   t.CP_FORMULA_EDO_GRAVADO, t.CP_FORMULA_EDO_EXENTO, t.CP_EDO_EX_LIMITE, t.CP_EDO_EX_LIMITE_FORM, t.CP_NUMERO
            FROM WC_Catalogo_Conceptos h
            LEFT JOIN WC_Catalogo_Conceptos_Parametros p ON p.CP_ID = h.CP_ID AND p.CP_FILTRO = '@PR_TODOS_TIPOSPERIODO'
            LEFT JOIN WC_Catalogo_Conceptos_Formulas x ON x.CP_ID = h.CP_ID LEFT JOIN WC_Catalogo_Conceptos_Formulas_SAT t ON t.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Clasificacion a ON a.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Parametros l ON l.CP_ID = h.CP_ID AND l.CP_FILTRO = 'PR_ISP_FORM_GRAVADA' AND a.OIT_NUM = 19
            WHERE (p.CP_EJECUTAR_TOTAL = 0) AND h.CP_ID < 400
            """);

    /// <summary>Percepciones desde FormulasPercepciones que no tengan ya un Diferenciador para el periodo.</summary>
    public static Task<IEnumerable<dynamic>> FormulasPercepcionesAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<dynamic>("""
            SELECT h.WC_IDPERCEPCION AS CP_ID, x.WC_T_PERIODO AS GRA_TIPOPERIODO, t.CP_ISN, p.CP_EJECUTAR, p.WC_EJECUTAR4, p.CP_FORMULA_SDI,
                   CONVERT(varchar(MAX), p.CP_FORMULA) AS CP_FORMULA, p.WC_EJECUTAR, p.WC_EJECUTAR_CONDICION, p.CP_EJECUTAR_EXENTO, p.CP_EXENTO_LIMITE, p.CP_EXENTO_LIMITE_FORMULA,
                   p.CP_TODOS_PERIODOS, p.CP_EJECUTAR_TOTAL, p.CP_NO_CONSIDERA_INCIDENCIAS, p.CP_TENER_SDI, p.CP_PRECISION, p.CP_REDONDEO, p.CP_FORMULAEXT, p.CP_PARAMETROEXT,
                   t.CP_FORMULA_EDO_GRAVADO, t.CP_FORMULA_EDO_EXENTO, t.CP_EDO_EX_LIMITE, t.CP_EDO_EX_LIMITE_FORM, t.CP_NUMERO
            FROM WC_Catalogo_Conceptos h
            LEFT JOIN WC_Catalogo_Conceptos_Parametros p ON p.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Formulas x ON x.CP_ID = h.CP_ID LEFT JOIN WC_Catalogo_Conceptos_Formulas_SAT t ON t.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Clasificacion a ON a.CP_ID = h.CP_ID
            LEFT JOIN WC_Catalogo_Conceptos_Parametros l ON l.CP_ID = h.CP_ID AND l.CP_FILTRO = 'PR_ISP_FORM_GRAVADA' AND a.OIT_NUM = 19
            WHERE h.WC_IDPERCEPCION NOT IN (SELECT CP_ID FROM WC_Catalogo_Conceptos_Parametros WHERE CP_FILTRO IN ('@PR_TODOS_TIPOSPERIODO', '@PR_IDTIPOPERIODO'))
            """, transaction: tx);

    /// <summary>Descripción de cada concepto de nómina (para ERROR_DESCRIPCION en RECIBO).</summary>
    public static Task<IEnumerable<(int Id, string Descripcion)>> DescripcionConceptosAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<(int, string)>("SELECT WC_ID_CONCEPTO, CP_DESCRIPCION FROM WC_Catalogo_Conceptos WITH (TABLOCK, XLOCK) WHERE WC_TIPO_DE_INFORMACION = 1", transaction: tx);

    /// <summary>
    /// Returns the ids of concepts that are themselves listed as grid concepts in
    /// NOM_CONCEPTOS_HORAS_EXTRA, or whose annual ISR adjustment concept is listed there, so a
    /// concept is caught either directly or through its adjustment link. Both tables stay
    /// exclusively locked for the rest of the caller's transaction.
    /// </summary>
    public static Task<IEnumerable<int>> ConceptosHorasExtraAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<int>("""
            SELECT WC_ID_CONCEPTO FROM WC_Catalogo_Conceptos WITH (TABLOCK, XLOCK)
            WHERE WC_ID_CONCEPTO IN (SELECT WC_ID_CONCEPTO_GRID FROM NOM_CONCEPTOS_HORAS_EXTRA WITH (TABLOCK, XLOCK))
               OR CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL IN (SELECT WC_ID_CONCEPTO_GRID FROM NOM_CONCEPTOS_HORAS_EXTRA WITH (TABLOCK, XLOCK))
            """, transaction: tx);

    // Deducciones, impuestos y percepciones que se calculan en el total (CP_EJECUTAR_TOTAL = 1).
    public static Task<IEnumerable<dynamic>> FormulasTotalConceptosAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<dynamic>("""
            SELECT WC_ID_CONCEPTO AS CP_ID,
                   CONVERT(varchar(MAX), p.CP_FORMULAEXT) AS CP_FORMULAEXT, p.CP_PARAMETROEXT,
                   p.CP_EJECUTAR, p.WC_EJECUTAR4, p.CP_FORMULA_SDI, CONVERT(varchar(MAX), p.CP_FORMULA) AS CP_FORMULA,
                   p.WC_EJECUTAR, p.WC_EJECUTAR_CONDICION, p.CP_EJECUTAR_EXENTO, p.CP_EXENTO_LIMITE, p.CP_EXENTO_LIMITE_FORMULA,
                   p.CP_TODOS_PERIODOS, p.CP_EJECUTAR_TOTAL, p.CP_NO_CONSIDERA_INCIDENCIAS, p.CP_TENER_SDI, p.CP_PRECISION, p.CP_REDONDEO, x.WC_T_PERIODO AS GRA_TIPOPERIODO
            FROM WC_Catalogo_Conceptos c
            LEFT JOIN WC_Catalogo_Conceptos_Parametros p ON p.CP_ID = c.WC_ID_CONCEPTO
            LEFT JOIN WC_Catalogo_Conceptos_Formulas x ON x.CP_ID = c.WC_ID_CONCEPTO
            WHERE CP_EJECUTAR_TOTAL = 1
            """, transaction: tx);

    /// <summary>Mapa concepto-origen → acumulados calculados en la fórmula.</summary>
    public static Task<IEnumerable<dynamic>> MapaAcumuladosAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<dynamic>("""
            SELECT WC_ID_CONCEPTO_ORIGEN, WC_ACUMULADO1, WC_ACUMULADO2, WC_ACUMULADO3, WC_ACUMULADO4, WC_ACUMULADO5, WC_ACUMULADO6, WC_ACUMULADO7, WC_ACUMULADO8, WC_ACUMULADO9, WC_ACUMULADO10, WC_ACUMULADO11, WC_ACUMULADO12
            FROM WC_Catalogo_Acumulados_Conceptos WITH (TABLOCK, XLOCK) WHERE NOM_CALCULADO_EN_FORMULAS = 1
            UNION
            SELECT c.CP_ID AS WC_ID_CONCEPTO_ORIGEN, t.WC_ACUMULADO1, t.WC_ACUMULADO2, t.WC_ACUMULADO3, t.WC_ACUMULADO4, t.WC_ACUMULADO5, t.WC_ACUMULADO6, t.WC_ACUMULADO7, t.WC_ACUMULADO8, t.WC_ACUMULADO9, t.WC_ACUMULADO10, t.WC_ACUMULADO11, t.WC_ACUMULADO12
            FROM WC_Catalogo_Conceptos c INNER JOIN WC_Catalogo_Conceptos_Clasificacion x ON c.CP_ID = x.CP_ID
            INNER JOIN WC_Catalogo_SAT_Clasificacion t ON t.WC_OIT_NUM = x.OIT_NUM AND t.WC_CODIGO = x.CODIGO
            WHERE NOM_CALCULADO_EN_FORMULAS = 0
            """, transaction: tx);

    /// <summary>Acumulados anuales por empleado y tipo desde la WCFN_MOVIMIENTOS_ACUMULADOS.</summary>
    public static Task<IEnumerable<dynamic>> AcumuladosAnualesAsync(IDbConnection db, IDbTransaction tx, int ejercicio, List<int> tiposAcumulado, int mes)
    {
        // Builds the month columns the second UNPIVOT reads: mes 3 gives "ACUMULADO1, ACUMULADO2,
        // ACUMULADO3". Only ACUMULADO1 to ACUMULADO12 exist in the CTE, so mes is expected between
        // 1 and 12. The list is made from integers only and is the one piece of text joined into
        // the SQL; the year and the types still travel as parameters.
        var pivFunciones = string.Join(", ", Enumerable.Range(1, mes).Select(k => "ACUMULADO" + k));
        // The CTE reads, under exclusive lock, the year's rows for the requested accrual types.
        // The first branch unpivots the twelve month columns and sums them per employee and type;
        // UNPIVOT drops NULL month values. The second branch unpivots the same rows a second time
        // over the first mes columns, so each month value is paired with each of those columns,
        // and it adds both sums. Because the branches are joined with UNION rather than UNION ALL,
        // a row identical in employee, type and amount in both branches appears only once.
        var sql = """
            WITH Acumulados(IDEMPLEADO, ACUMULADOTIPO, ACUMULADO1, ACUMULADO2, ACUMULADO3, ACUMULADO4, ACUMULADO5, ACUMULADO6,ACUMULADO7,ACUMULADO8,ACUMULADO9,ACUMULADO10,ACUMULADO11,ACUMULADO12)
            AS (SELECT IDEMPLEADO, ACUMULADOTIPO, ACUMULADO1, ACUMULADO2, ACUMULADO3, ACUMULADO4, ACUMULADO5, ACUMULADO6,ACUMULADO7,ACUMULADO8,ACUMULADO9,ACUMULADO10,ACUMULADO11,ACUMULADO12 
            FROM WCFN_MOVIMIENTOS_ACUMULADOS WITH (TABLOCK, XLOCK) WHERE EJERCICIO = @e AND ACUMULADOTIPO
            IN @t)
            SELECT IDEMPLEADO, ACUMULADOTIPO,----SUMAMOS LOS MESES ACUMULADOS (@ultimoAcumulado es @numeroIteraciones en POS QuareNo 8.37)
            SUM(mesesTotales) AS MONTO FROM Acumulados UNPIVOT (mesesTotales FOR CONTADOR IN (ACUMULADO1, ACUMULADO2, ACUMULADO3, ACUMULADO4, ACUMULADO5, ACUMULADO6,ACUMULADO7,ACUMULADO8,ACUMULADO9,ACUMULADO10,ACUMULADO11,ACUMULADO12))m
            GROUP BY IDEMPLEADO, ACUMULADOTIPO
            UNION
            SELECT IDEMPLEADO, ACUMULADOTIPO,----SUMAMOS LOS MESES ACUMULADOS (@ultimoAcumulado es @numeroIteraciones en POS QuareNo 8.37)
            SUM(mesesTotales) + SUM(mesesAnteriores) AS MONTO FROM Acumulados UNPIVOT (mesesTotales FOR CONTADOR IN (ACUMULADO1, ACUMULADO2, ACUMULADO3, ACUMULADO4, ACUMULADO5, ACUMULADO6,ACUMULADO7,ACUMULADO8,ACUMULADO9,ACUMULADO10,ACUMULADO11,ACUMULADO12))m
            UNPIVOT(mesesAnteriores FOR FUTURO IN(
            """ + pivFunciones + """
            ))n GROUP BY IDEMPLEADO, ACUMULADOTIPO
            """;
        // Dapper expands the List<int> behind IN @t into one parameter per type, so the list
        // length sets the parameter count. An empty list produces a condition that matches no
        // rows. tx is passed positionally as the transaction argument.
        return db.QueryAsync<dynamic>(sql, new { e = ejercicio, t = tiposAcumulado }, tx);
    }

    /// <summary>Base de empleados no alterados → EMPLEADOS_CON_DATOS_IMSS (tipo 7 usa el periodo previo).</summary>
    public static Task<IEnumerable<dynamic>> BaseEmpleadosAsync(IDbConnection db, int idPrevio, int idPeriodo, DateTime ini, DateTime fin) =>
        db.QueryAsync<dynamic>("""
            ;WITH Vigentes1 AS (SELECT IDEMPLEADO ,maximo FROM WC_Tnomina_Empleados_Hist ---1
                                WHERE IDPERIODO =@prev and  MAXIMO>0 AND CONSIDERA_IMSS=1
                                AND ZONAS_PERCEPCIONES <> 50
                                AND ESTABCV_PERCEPCIONES <> 50),
            Vigentes2 AS ( SELECT IDEMPLEADO ,maximo FROM WC_Tnomina_Empleados_Hist ---1
                                WHERE IDPERIODO =@prev  and  MAXIMO>0 AND CONSIDERA_IMSS=1
                                AND (ZONAS_PERCEPCIONES <> 50 OR ESTABCV_PERCEPCIONES <> 50)
                                AND NO_CONSIDERADO_ESPECIAL = 0
                                ),
            Vigentes3 as ( SELECT IDEMPLEADO ,maximo FROM WC_Tnomina_Empleados_Hist ---1
                                WHERE IDPERIODO =@prev  and  MAXIMO>0 AND CONSIDERA_IMSS=1
                                AND (ZONAS_PERCEPCIONES <> 50 OR ESTABCV_PERCEPCIONES <> 50)
                                AND NO_CONSIDERADO_ESPECIAL > 0),
            AlteradosEntreFechas AS (SELECT  CF_IDEMPLEADO,CF_INTERVALOFALTAS1,CF_INTERVALOFALTAS2,CF_INTERVALOINCAP1,CF_INTERVALOINCAP2,CF_ESTADOQUINC FROM WC_Tnomina_Empleados s
                                        WHERE IDPERIODO =@prev and  CF_IDEMPLEADO NOT IN (SELECT IDEMPLEADO FROM WC_Trabajadores_Altas_Bajas) ---3
                                        AND CF_IDEMPLEADO NOT IN (SELECT IDEMPLEADO FROM WC_Tnomina_Empleados_DesIMSS WHERE IDPERIODO =@prev) ---4
                                        and CF_CONSIDERADO=1
                                        AND IDEMPLEADO NOT IN (SELECT IDEMPLEADO FROM WC_Nomina_Extemporanea WHERE IDPERIODO = @prev)
                                    ---5
                                ),
            AlteradosNoEntreFechas3 as (SELECT IDEMPLEADO FROM WC_Tnomina_Empleados_Hist WITH (TABLOCK, XLOCK)
                                WHERE IDPERIODO =@prev AND IDEMPLEADO NOT IN ( SELECT CF_IDEMPLEADO FROM WC_Tnomina_Empleados s WHERE IDPERIODO =@prev)
                                                                ),
            HISTORICO AS ( SELECT CF_IDEMPLEADO IDEMPLEADO, MAX(MAXIMO) MAXIMO FROM WC_Tnomina_Empleados_Movimientos v WITH (TABLOCK, XLOCK)
                                    WHERE (CP_EJECUTAR_EN = 2) AND IDPERIODO = @prev GROUP BY WCHISTORIA, CF_IDEMPLEADO)
            SELECT @cur, IDEMPLEADO EM,
            WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, IDEMPLEADO,  0) As [WC_DIAS_IMSS] ,
                WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, 0,  IDEMPLEADO) As [WC_DIAS_IMSS_DESSINDICALIZADOS] ,
                WC_Tperiodos_Tipo.PP_DIAS AS [WC_DIAS_TIPO_PERIODO],
                @ini AS WC_INICIAL, @fin AS  WC_FINAL, v.MAXIMO
                , 0  AS CF_DIASSEPTIMOS , 0 AS CF_OPCION_DIASDESCANSO ,
                '' AS CF_PREMIO_PUNTUALIDAD_ASISTENCIA, '' AS CF_CONFIGURACION_SALARIO, '' AS CF_PARAMETROS,'' AS CF_CONFIGURACION_PER, 0 CF_GENERADO, 0 AS CF_FIJO_MAX, ''  AS CF_CONCEPTOS, '' AS CF_CONFIGURACION_PART ,
                0 CF_CONFIGURACION_HORAS_EXTRA , 0 AS CF_CONDICIONAL_BASE_FONACOT, '' AS CF_CONFIGURACION_FONACOT , 0  AS CF_INCAPACIDAD1 , 0 AS CF_INCAPACIDAD2 , 0  AS CF_INCAPACIDAD3 , 0 AS CF_INCAPACIDAD4 ,1  AS CF_ORDEN,
                '' AS CF_MENSAJE_ERROR, 0 CF_ERROR, a.PRIMA , 0 AS CF_VARIABLE_CONSTANTE, 0  AS CF_SMG, 0 AS CF_POR_VUELTA_RESIDENCIA_S,
                dbo.fu_dl (w.IDEMPLEADO, '', 5, 0, 1, 0, -1) AS CF_POR_VUELTA_RESIDENCIA, CONVERT(BIT, 0) AS CF_INCAPACIDAD_CONFIGURACION, CONVERT(BIT, 0) AS CF_ERROR_CRITICO
                , 0 WC_DIAS_OPCION, '' AS WC_FALTAS_DETALLE
            FROM Vigentes1 w LEFT JOIN WC_Regimen_Trabajadores a ON w.IDEMPLEADO=a.EMP
            LEFT JOIN WC_Tperiodos_Tipo ON WC_Tperiodos_Tipo.PP_ID = @WC_ID_PP LEFT JOIN HISTORICO v ON v.IDEMPLEADO = w.IDEMPLEADO
            UNION
            SELECT @cur, IDEMPLEADO EM,
            WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, IDEMPLEADO,  0) As [WC_DIAS_IMSS] ,
                WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, 0,  IDEMPLEADO) As [WC_DIAS_IMSS_DESSINDICALIZADOS] ,
                WC_Tperiodos_Tipo.PP_DIAS AS [WC_DIAS_TIPO_PERIODO],
                @ini AS WC_INICIAL, @fin AS  WC_FINAL, v.MAXIMO
                , 0  AS CF_DIASSEPTIMOS , 0 AS CF_OPCION_DIASDESCANSO ,
                '' AS CF_PREMIO_PUNTUALIDAD_ASISTENCIA, '' AS CF_CONFIGURACION_SALARIO, '' AS CF_PARAMETROS, '' AS CF_CONFIGURACION_PER, 0 CF_GENERADO, 0 AS CF_FIJO_MAX, ''  AS CF_CONCEPTOS, '' AS CF_CONFIGURACION_PART ,
                0 CF_CONFIGURACION_HORAS_EXTRA , 0 AS CF_CONDICIONAL_BASE_FONACOT, '' AS CF_CONFIGURACION_FONACOT , 0  AS CF_INCAPACIDAD1 , 0 AS CF_INCAPACIDAD2 , 0  AS CF_INCAPACIDAD3 , 0 AS CF_INCAPACIDAD4 ,1  AS CF_ORDEN,
                '' AS CF_MENSAJE_ERROR, 0 CF_ERROR, a.PRIMA , 0 AS CF_VARIABLE_CONSTANTE, 0  AS CF_SMG, 0 AS CF_POR_VUELTA_RESIDENCIA_S,
                dbo.fu_dl (w.IDEMPLEADO, '', 5, 0, 1, 0, -1) AS CF_POR_VUELTA_RESIDENCIA, CONVERT(BIT, 0) AS CF_INCAPACIDAD_CONFIGURACION, CONVERT(BIT, 0) AS CF_ERROR_CRITICO
                , 0 WC_DIAS_OPCION, '' AS WC_FALTAS_DETALLE
            FROM Vigentes2 w LEFT JOIN WC_Regimen_Trabajadores a ON w.IDEMPLEADO=a.EMP
                LEFT JOIN WC_Tperiodos_Tipo ON WC_Tperiodos_Tipo.PP_ID = @WC_ID_PP LEFT JOIN HISTORICO v ON v.IDEMPLEADO = w.IDEMPLEADO
                WHERE w.IDEMPLEADO NOT IN (SELECT IDEMPLEADO FROM WC_Trabajadores_Altas_Bajas)
                AND w.IDEMPLEADO NOT IN (SELECT IDEMPLEADO FROM WC_Tnomina_Empleados_DesIMSS WHERE IDPERIODO =@prev) AND CF_INICIALNOMINA <= @fin AND @ini <= CF_FINALNOMINA
            UNION
            SELECT @cur, IDEMPLEADO EM,
            WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, IDEMPLEADO,  0) As [WC_DIAS_IMSS] ,
                WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, 0,  IDEMPLEADO) As [WC_DIAS_IMSS_DESSINDICALIZADOS] ,
                WC_Tperiodos_Tipo.PP_DIAS AS [WC_DIAS_TIPO_PERIODO],
                @ini AS WC_INICIAL, @fin AS  WC_FINAL, v.MAXIMO
                , 0  AS CF_DIASSEPTIMOS , 0 AS CF_OPCION_DIASDESCANSO ,
                '' AS CF_PREMIO_PUNTUALIDAD_ASISTENCIA, '' AS CF_CONFIGURACION_SALARIO, '' AS CF_PARAMETROS, '' AS CF_CONFIGURACION_PER, 0 CF_GENERADO, 0 AS CF_FIJO_MAX, ''  AS CF_CONCEPTOS, '' AS CF_CONFIGURACION_PART ,
                0 CF_CONFIGURACION_HORAS_EXTRA , 0 AS CF_CONDICIONAL_BASE_FONACOT, '' AS CF_CONFIGURACION_FONACOT , 0  AS CF_INCAPACIDAD1 , 0 AS CF_INCAPACIDAD2 , 0  AS CF_INCAPACIDAD3 , 0 AS CF_INCAPACIDAD4 ,1  AS CF_ORDEN,
                '' AS CF_MENSAJE_ERROR, 0 CF_ERROR, a.PRIMA , 0 AS CF_VARIABLE_CONSTANTE, 0  AS CF_SMG, 0 AS CF_POR_VUELTA_RESIDENCIA_S,
                dbo.fu_dl (w.IDEMPLEADO, '', 5, 0, 1, 0, -1) AS CF_POR_VUELTA_RESIDENCIA, CONVERT(BIT, 0) AS CF_INCAPACIDAD_CONFIGURACION, CONVERT(BIT, 0) AS CF_ERROR_CRITICO
                , 0 WC_DIAS_OPCION, '' AS WC_FALTAS_DETALLE
            FROM Vigentes3 w LEFT JOIN WC_Regimen_Trabajadores a ON w.IDEMPLEADO=a.EMP
                LEFT JOIN WC_Tperiodos_Tipo ON WC_Tperiodos_Tipo.PP_ID = @WC_ID_PP LEFT JOIN HISTORICO v ON v.IDEMPLEADO = w.IDEMPLEADO
            UNION
            SELECT @cur,IDEMPLEADO,
            WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, IDEMPLEADO,  0) As [WC_DIAS_IMSS] ,
                WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, 0,  IDEMPLEADO) As [WC_DIAS_IMSS_DESSINDICALIZADOS] ,
                WC_Tperiodos_Tipo.PP_DIAS AS [WC_DIAS_TIPO_PERIODO],
                @ini AS WC_INICIAL, @fin AS  WC_FINAL, v.MAXIMO
                , 0  AS CF_DIASSEPTIMOS , 0 AS CF_OPCION_DIASDESCANSO ,
                '' AS CF_PREMIO_PUNTUALIDAD_ASISTENCIA, '' AS CF_CONFIGURACION_SALARIO, '' AS CF_PARAMETROS, '' AS CF_CONFIGURACION_PER, 0 CF_GENERADO, 0 AS CF_FIJO_MAX, ''  AS CF_CONCEPTOS, '' AS CF_CONFIGURACION_PART ,
                0 CF_CONFIGURACION_HORAS_EXTRA , 0 AS CF_CONDICIONAL_BASE_FONACOT, '' AS CF_CONFIGURACION_FONACOT , 0  AS CF_INCAPACIDAD1 , 0 AS CF_INCAPACIDAD2 , 0  AS CF_INCAPACIDAD3 , 0 AS CF_INCAPACIDAD4 ,1  AS CF_ORDEN,
                '' AS CF_MENSAJE_ERROR, 0 CF_ERROR, a.PRIMA , 0 AS CF_VARIABLE_CONSTANTE, 0  AS CF_SMG, 0 AS CF_POR_VUELTA_RESIDENCIA_S,
                dbo.fu_dl (IDEMPLEADO, '', 5, 0, 1, 0, -1) AS CF_POR_VUELTA_RESIDENCIA, CONVERT(BIT, 0) AS CF_INCAPACIDAD_CONFIGURACION, CONVERT(BIT, 0) AS CF_ERROR_CRITICO
                , 0 WC_DIAS_OPCION, '' AS WC_FALTAS_DETALLE
            FROM AlteradosEntreFechas w LEFT JOIN WC_Regimen_Trabajadores a ON w.CF_IDEMPLEADO=a.EMP
            LEFT JOIN WC_Tperiodos_Tipo ON WC_Tperiodos_Tipo.PP_ID = @WC_ID_PP LEFT JOIN HISTORICO v ON v.IDEMPLEADO = w.CF_IDEMPLEADO
            WHERE (CF_INTERVALOFALTAS1 <= @fin AND @ini <= CF_INTERVALOFALTAS2) OR (CF_INTERVALOINCAP1 <= @fin AND @ini <= CF_INTERVALOINCAP2)
                OR (CF_ESTADOQUINC  in ( 7, 8))
            UNION
            SELECT @cur, IDEMPLEADO,
            WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, IDEMPLEADO,  0) As [WC_DIAS_IMSS] ,
                WC_Calcular_Dias_Imss (@anho, @mes, @ini, @fin, 0,  IDEMPLEADO) As [WC_DIAS_IMSS_DESSINDICALIZADOS] ,
                WC_Tperiodos_Tipo.PP_DIAS AS [WC_DIAS_TIPO_PERIODO],
                @ini AS WC_INICIAL, @fin AS  WC_FINAL, v.MAXIMO
                , 0  AS CF_DIASSEPTIMOS , 0 AS CF_OPCION_DIASDESCANSO ,
                '' AS CF_PREMIO_PUNTUALIDAD_ASISTENCIA, '' AS CF_CONFIGURACION_SALARIO, '' AS CF_PARAMETROS,  '' AS CF_CONFIGURACION_PER, 0 CF_GENERADO, 0 AS CF_FIJO_MAX, ''  AS CF_CONCEPTOS, '' AS CF_CONFIGURACION_PART ,
                0 CF_CONFIGURACION_HORAS_EXTRA , 0 AS CF_CONDICIONAL_BASE_FONACOT, '' AS CF_CONFIGURACION_FONACOT , 0  AS CF_INCAPACIDAD1 , 0 AS CF_INCAPACIDAD2 , 0  AS CF_INCAPACIDAD3 , 0 AS CF_INCAPACIDAD4 ,1  AS CF_ORDEN,
                '' AS CF_MENSAJE_ERROR, 0 CF_ERROR, a.PRIMA, 0 AS CF_VARIABLE_CONSTANTE, 0  AS CF_SMG, 0 AS CF_POR_VUELTA_RESIDENCIA_S,
                dbo.fu_dl (IDEMPLEADO, '', 5, 0, 1, 0, -1) AS CF_POR_VUELTA_RESIDENCIA, CONVERT(BIT, 0) AS CF_INCAPACIDAD_CONFIGURACION, CONVERT(BIT, 0) AS CF_ERROR_CRITICO
                , 0 WC_DIAS_OPCION, '' AS WC_FALTAS_DETALLE
            FROM AlteradosNoEntreFechas3 w LEFT JOIN WC_Regimen_Trabajadores a ON w.IDEMPLEADO=a.EMP
            LEFT JOIN WC_Tperiodos_Tipo ON WC_Tperiodos_Tipo.PP_ID = @WC_ID_PP LEFT JOIN HISTORICO v ON v.IDEMPLEADO = w.IDEMPLEADO
            ORDER BY EM
            """, new { prev = idPrevio, cur = idPeriodo, ini, fin });

    /// <summary>Lectura enriquecida de empleados (fecha de antigüedad IMSS y días de vacaciones de aguinaldo por ley vigente).</summary>
    public static Task<IEnumerable<dynamic>> FechasEmpleadosAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>("""
            SELECT M.IDEMPLEADO ,
            CASE WHEN M.FECHAANTIGUEDADIMSS1 IS NULL THEN '1900-01-01' ELSE ISNULL(DATEADD(DAY, DATEDIFF(day, 0, M.FECHAANTIGUEDADIMSS1), 0), '1900-01-01') END AS    FECHAANTIGUEDADIMSS1,
            (CASE WHEN ISNULL(M.FECHAANTIGUEDAD1, '1900-01-01') < ISNULL(M.FECHAALTAIMSS, '1900-01-01') AND ISNULL(M.FECHAALTAIMSS, '1900-01-01') > '1900-01-01' THEN M.FECHAALTAIMSS
                WHEN ISNULL(M.FECHAANTIGUEDAD1, '1900-01-01') > ISNULL(M.FECHAALTAIMSS, '1900-01-01') AND ISNULL(M.FECHAANTIGUEDAD1, '1900-01-01') > '1900-01-01' THEN M.FECHAANTIGUEDAD1
                ELSE ISNULL(M.FECHAALTAIMSS, M.FECHAANTIGUEDAD1) END) AS   FECHAANTIGUEDAD1, ISNULL(dbo.fu_Vacaciones_ventana(IDEMPLEADO, 2026), 0) [VENTANA_AGUINALDO]
            FROM WCNOM_EMPLEADOS_NOM_POSV8 M
            """);

    /// <summary>Datos de empresa/sucursal/patronal por empleado (para HOJATRABAJO).</summary>
    public static Task<IEnumerable<dynamic>> InfoEmpleadosAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>("""
            SELECT E.IDDATOSEMPRESA, E.IDEMPLEADO, E.CF_IDPATRONAL, E.CF_IDTURNO, MAX(F.NOM_PATRONAL_NOMBRE) AS PATRONAL, MAX(F.NOM_PATRONAL_SECTOR) AS SECTOR,
            MAX(B.SUCURSAL_NOMBRE) AS SUCURSAL, MAX(C.EMPRESA_NOMBRE) AS EMPRESA0
            FROM WC_Tnomina_Empleados E LEFT JOIN NOM_PATRONAL_C1 F ON E.CF_IDPATRONAL = F.NOM_PATRONAL_IDPATRONAL
            LEFT JOIN NOM_SUCURSAL_C3 B ON E.CF_IDSUCURSAL = B.SUCURSAL_IDSUCURSAL LEFT JOIN Defectos Z ON Z.Seccion = 'TREFACTIVO'
            LEFT JOIN DatosEmpresas C ON C.IdEmpresa=E.IDDATOSEMPRESA LEFT JOIN EMPRESA_C2 H ON CONVERT(VARCHAR(10), E.CF_IDSUCURSAL) = H.EMPRESA_REGISTRO
            GROUP BY E.IDDATOSEMPRESA, E.IDEMPLEADO, E.CF_IDPATRONAL, E.CF_IDTURNO
            """);

    /// <summary>Empleados que tienen datos CFDI en el periodo (la actualización de HOJATRABAJO se limita a ellos).</summary>
    public static Task<IEnumerable<dynamic>> EmpleadosConDatosAsync(IDbConnection db, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT IDEMPLEADO FROM WC_Tnomina_Empleados_Datos_CFDI WITH (TABLOCK, XLOCK)
            WHERE IDPERIODO = @p AND IDEMPLEADO IN (SELECT IDEMPLEADO FROM WC_Tnomina_Empleados WITH (TABLOCK, XLOCK) WHERE IDPERIODO = @p)
            """, new { p = idPeriodo });

    /// <summary>Numero de horas (cantidad con decimales) por empleado del periodo, para calcular sus horas extra tipadas.</summary>
    public static Task<IEnumerable<dynamic>> HorasTurnoAsync(IDbConnection db, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT NF_IDEMPLEADO, NF_NUMEROHORAS FROM WC_Asistencias5 WITH (TABLOCK, XLOCK)
            WHERE NF_IDTIPOINCIDENCIA = 43 AND IDPERIODO = @p
            """, new { p = idPeriodo });

    /// <summary>Tarjetas de incapacidad del rango.</summary>
    public static Task<IEnumerable<dynamic>> TarjetasIncapacidadAsync(IDbConnection db, DateTime ini, DateTime fin) =>
        db.QueryAsync<dynamic>("SELECT * FROM [dbo].[WC_Nomina_Extemporanea_Incapacidad] WHERE WC_CALCULADA = 0 AND IDESTADO IN (1, 2, 4, 222, 22, 223) AND (@ini <= FECHAFIN AND ini <= @fin)",
            new { ini, fin });

    /// <summary>Incidencias Asistencias de tipo 2 (falta/incapacidad) del periodo.</summary>
    public static Task<IEnumerable<dynamic>> IncidenciasPeriodoAsync(IDbConnection db, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT a.NF_IDEMPLEADO, a.NF_FECHA1, a.NF_IDTIPOINCIDENCIA FROM WC_Asistencias5 a INNER JOIN WC_Nomina_Horas_Calidad_Periodos y ON y.NOM_PUESTO_IDPUESTO = a.NOM_PUESTO_IDPUESTO
            INNER JOIN WC_Incidencias_Asistencias j ON a.NF_IDTIPOINCIDENCIA = j.NF_ID WHERE a.IDPERIODO = @p AND j.NF_TIPO = 2
            """, new { p = idPeriodo });

    /// <summary>Permanentes (TipoDescuento 2) activos en el instante del periodo anterior.</summary>
    public static Task<IEnumerable<dynamic>> PermanentesArrastreAsync(IDbConnection db, int idPrevio) =>
        db.QueryAsync<dynamic>("""
            SELECT D.IDEMPLEADO, D.IDEMPLEADOD, D.IDPERMANENTE FROM WC_Tnomina_Empleados_Movimientos v
            INNER JOIN WC_Permanentes_Percepciones r ON r.IDPERMANENTE = v.CF_IDPERMANENTE
            INNER JOIN WC_Permanentes_Descuentos D ON D.IDPERMANENTE = r.IDPERMANENTE AND D.TipoDescuento = 2
            LEFT JOIN FORMULAS_PERMANENTES x ON x.IDPERCEPCION = r.IDPERCEPCION AND x.IDPERMANENTE = r.IDPERMANENTE
            WHERE v.IDPERIODO = @prev AND r.WC_ACTIVO = 1 AND ((v.HORAPARCIAL1 = 0) OR (v.ALTA_BAJA = -1)) AND CF_SE_PAGA=1
            AND NOT (IDTIPOINCIDENCIA = 62 AND CP_ID = 201) AND (CASE WHEN NFECHA1 = NFECHA2 THEN NFECHA1 ELSE DATEADD(SECOND, -1, DATEADD(DAY, 1, NFECHA2)) END) BETWEEN NFECHA1 AND DATEADD(SECOND, -1, DATEADD(DAY, 1, NFECHA2))
            """, new { prev = idPrevio });

    /// <summary>Catálogo de permanentes (TipoDescuento 1), con y sin descuentos asignados.</summary>
    public static Task<IEnumerable<dynamic>> PermanentesCatalogoAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>("""
            SELECT v.IDPERMANENTE FROM WC_Permanentes_Descuentos v INNER JOIN WC_Permanentes_Percepciones t ON t.IDPERMANENTE = v.IDPERMANENTE WHERE v.TipoDescuento = 1 GROUP BY v.IDPERMANENTE
            UNION
            SELECT t.IDPERMANENTE FROM WC_Permanentes_Percepciones t LEFT JOIN WC_Permanentes_Descuentos v ON t.IDPERMANENTE = v.IDPERMANENTE WHERE v.IDPERMANENTE is null
            """);

    /// <summary>¿Existen créditos Infonavit activos en la nómina vigente? Detecta si hay que cargar EMPLEADOS_DESCUENTO (Descuentos 4).</summary>
    public static async Task<bool> HayCreditosInfonavitAsync(IDbConnection db)
    {
        // Builds a TOP 1 query that selects the constant 1 (string.Format only places that
        // literal) for any discount row with status 4, an amount above zero and GETDATE() between
        // DESDE and HASTA. ExecuteScalar returns that 1 when such a row exists and null when none
        // does. NOLOCK reads without taking shared locks, so uncommitted rows from other sessions
        // also count.
        var n = await db.ExecuteScalarAsync<int?>("DECLARE @FechaActual DATETIME = GETDATE()\n"
            + string.Format("SELECT TOP 1 {0} FROM dbo.EMPLEADOS_DESCUENTO WITH(NOLOCK)\n", 1)
            + "WHERE IDESTATUSDESCUENTO = 4 AND @FechaActual BETWEEN DESDE AND HASTA AND MONTO > 0");
        // True only when the query found a row; the null of an empty result is not equal to 1.
        return n == 1;
    }

    /// <summary>Créditos Infonavit con cuota fija al corte (descuento_fijo).</summary>
    public static Task<IEnumerable<(int IdEmpleado, double Cuota)>> CreditosCuotaFijaAsync(IDbConnection db, DateTime fin) =>
        db.QueryAsync<(int, double)>("""
            DECLARE @FechaActual DATETIME SET @FechaActual = @fin
            SELECT IDEMPLEADO, Monto FROM dbo.EMPLEADOS_DESCUENTO WITH(NOLOCK)
            WHERE IDESTATUSDESCUENTO = 4 AND @FechaActual BETWEEN DESDE AND DATEADD(DAY, -1, HASTA) AND MONTO > 0
            AND TipoDeDescuento = 'descuento_fijo'
            """, new { fin });

    /// <summary>
    /// Returns the Monto of one discount row with status 4, a positive amount and a positive
    /// periodicity, active on fin with HASTA inclusive. The query has no employee condition and no
    /// ORDER BY, so when several rows match, which Monto comes back is unspecified. Returns null
    /// when none match.
    /// </summary>
    public static Task<decimal?> SeguroViviendaAsync(IDbConnection db, DateTime fin) =>
        db.QueryFirstOrDefaultAsync<decimal?>("""
            DECLARE @FechaActual DATETIME SET @FechaActual = @f
            SELECT TOP 1 Monto FROM dbo.EMPLEADOS_DESCUENTO WITH(NOLOCK)
            WHERE IDESTATUSDESCUENTO = 4 AND @FechaActual BETWEEN DESDE AND HASTA AND MONTO > 0 AND IDPERIODICIDAD > 0
            """, new { f = fin });

    /// <summary>
    /// Employee ids with a status-4 positive discount active on fin, where the window ends the day
    /// before HASTA: with HASTA on day 20, a fin on day 19 matches and a fin on day 20 does not.
    /// There is no DISTINCT and no type filter, so an employee with two such rows is listed twice.
    /// </summary>
    public static Task<IEnumerable<int>> EmpleadosConCreditoAsync(IDbConnection db, DateTime fin) =>
        db.QueryAsync<int>("""
            DECLARE @FechaActual DATETIME SET @FechaActual = @fin
            SELECT IDEMPLEADO FROM dbo.EMPLEADOS_DESCUENTO WITH(NOLOCK)
            WHERE IDESTATUSDESCUENTO = 4 AND @FechaActual BETWEEN DESDE AND DATEADD(DAY, -1, HASTA) AND MONTO > 0
            """, new { fin });

    /// <summary>
    /// Distinct employees with a movement of concept idConceptoD14 in any period id at or above
    /// idPeriodo whose WC_DESDE falls in the half-open range starting at inicioBimestre and ending
    /// before ini. For example, with ini at the start of the second period of a bimester, only
    /// movements dated from the bimester start to the day before ini count.
    /// </summary>
    public static Task<IEnumerable<int>> SeguroViviendaCobradoAsync(IDbConnection db, int idConceptoD14, int idPeriodo, DateTime inicioBimestre, DateTime ini) =>
        db.QueryAsync<int>("SELECT DISTINCT CF_IDEMPLEADO FROM WC_Tnomina_Empleados_Movimientos WHERE CF_IDCONCEPTO = @c AND IDPERIODO >= @cur AND WC_DESDE >= @bim AND WC_DESDE < @ini",
            new { c = idConceptoD14, cur = idPeriodo, bim = inicioBimestre, ini });

    /// <summary>Pagos FONACOT del periodo (base condicional de deducibilidad).</summary>
    public static Task<IEnumerable<dynamic>> FonacotMovimientosAsync(IDbConnection db, int idPeriodo, int idConcepto) =>
        db.QueryAsync<dynamic>("""
            SELECT CF_IDEMPLEADO, CF_IMPORTE, (CP_DEDUCIBLE * CF_IMPORTE) CP_DEDUCIBLE, CP_ID
            FROM WC_Tnomina_Empleados_Movimientos x LEFT JOIN WC_Catalogo_Conceptos_Par_Fonacot c ON c.CP_ID = x.CF_IDCONCEPTO
            WHERE CF_IDCONCEPTO = @c AND x.IDPERIODO = @p
            """, new { p = idPeriodo, c = idConcepto });

    /// <summary>Créditos FONACOT (configuración) del concepto dado.</summary>
    public static Task<IEnumerable<dynamic>> FonacotCreditosAsync(IDbConnection db, int idConcepto) =>
        db.QueryAsync<dynamic>("SELECT * FROM WC_Catalogo_Conceptos_Par_Fonacot WHERE CP_ID = @c", new { c = idConcepto });

    // ─── Persistencia del cálculo ───

    public static Task<int> BorrarCalculadoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.ExecuteAsync("DELETE FROM WC_Tnomina_Empleados_Movimientos WHERE IDEMPRESA>0 AND IDPERIODO = @p AND CF_IDCONCEPTO BETWEEN 0 AND 399", new { p = idPeriodo }, tx);

    public static Task<int> BorrarConceptoDeEmpleadosAsync(IDbConnection db, IDbTransaction tx, int idPeriodo, int idConcepto, List<int> idsEmpleado) =>
        db.ExecuteAsync("DELETE FROM WC_Tnomina_Empleados_Movimientos WHERE IDEMPRESA>0 AND IDPERIODO IN (@p) AND CF_IDCONCEPTO = @c AND CF_IDEMPLEADO IN @ids",
            new { p = idPeriodo, c = idConcepto, ids = idsEmpleado }, tx);

    /// <summary>Movimientos calculados (ordenados) con la clave SAT y bandera de impuesto, para montar el RECIBO.</summary>
    public static Task<IEnumerable<dynamic>> MovimientosConClaveSatAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT q.CF_IDEMPLEADO, q.CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL, q.CP_ID, q.CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL_D, q.CF_IDCONCEPTO, q.CF_IMPORTE, q.CF_IMPORTE_GRAVADO, q.CP_ORDEN,
            y.CP_ID_SAT_DATA, z.ClaveSAT, p.P_NI, p.P_NJ, ISNULL(WC_IS_IMPUESTO, 0) WC_IS_IMPUESTO
            FROM WC_Tnomina_Empleados_Movimientos q LEFT JOIN WC_Catalogo_Conceptos_Formulas y ON y.CP_ID=q.CF_IDCONCEPTO
            LEFT JOIN [WC_Catalogo_SAT_Deducciones] z ON y.CP_ID_SAT_DATA=z.ClaveSAT
            LEFT JOIN WC_Catalogo_Conceptos_Clasificacion l ON y.CP_ID = l.CP_ID AND l.OIT_NUM IN (84, 19)
            LEFT JOIN WC_Catalogo_SAT_Codigo_Postales p ON p.P_ID = l.CODIGO WHERE q.IDPERIODO = @p ORDER BY CP_ORDEN
            """, new { p = idPeriodo }, tx);

    /// <summary>Todos los movimientos del periodo (para la HOJATRABAJO).</summary>
    public static Task<IEnumerable<dynamic>> MovimientosConTipoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT CF_IDEMPLEADO, CF_IDCONCEPTO, CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL, CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL_D, CP_NUMERO, CF_IMPORTE, CF_IMPORTE_GRAVADO
            FROM WC_Tnomina_Empleados_Movimientos q
            LEFT JOIN WC_Catalogo_Conceptos_Formulas z ON q.CF_IDCONCEPTO = z.CP_ID WHERE IDPERIODO = @p ORDER BY CP_ORDEN
            """, new { p = idPeriodo }, tx);

    /// <summary>
    /// Same movement rows as MovimientosConClaveSatAsync, without the postal-code joins. It adds
    /// CP_CLAVE and the two FECHA_BAJA flags coalesced to 0. Here WC_IS_IMPUESTO is not coalesced,
    /// so it can come back null. Rows are ordered by CP_ORDEN.
    /// </summary>
    public static Task<IEnumerable<dynamic>> MovimientosImportesAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.QueryAsync<dynamic>("""
            SELECT q.CF_IDEMPLEADO, q.CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL, q.CP_ID_CONCEPTO_AJUSTE_ISR_ANUAL_D, q.CF_IDCONCEPTO, q.CF_IMPORTE, q.CF_IMPORTE_GRAVADO, q.CP_ORDEN,
            y.CP_ID_SAT_DATA ,z.ClaveSAT, ISNULL(CP_CONSIDERAR_FECHA_BAJA, 0) CP_CONSIDERAR_FECHA_BAJA, ISNULL(CP_TIENE_FECHA_BAJA, 0) CP_TIENE_FECHA_BAJA, WC_IS_IMPUESTO, CP_CLAVE
            FROM WC_Tnomina_Empleados_Movimientos q LEFT JOIN WC_Catalogo_Conceptos_Formulas y ON y.CP_ID=q.CF_IDCONCEPTO
            LEFT JOIN [WC_Catalogo_SAT_Deducciones] z ON y.CP_ID_SAT_DATA=z.ClaveSAT WHERE q.IDPERIODO = @p ORDER BY CP_ORDEN
            """, new { p = idPeriodo }, tx);

    /// <summary>
    /// Inserts one calculated movement with IDEMPRESA fixed at 1; unlisted columns get their
    /// defaults or NULL. Because IDEMPRESA is positive, rows written here with a concept from 0 to
    /// 399 are removed again by BorrarCalculadoAsync on a recalculation, so a rerun does not double
    /// them.
    /// </summary>
    public static Task<int> InsertarCalculadoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, decimal importe, decimal gravado) =>
        db.ExecuteAsync("INSERT INTO WC_Tnomina_Empleados_Movimientos(IDEMPRESA, IDPERIODO, CF_IDEMPLEADO, CF_IDCONCEPTO, CF_IMPORTE, CF_IMPORTE_GRAVADO) VALUES (1, @p, @e, @c, @i, @g)",
            new { p = idPeriodo, e = idEmpleado, c = idConcepto, i = importe, g = gravado }, tx);

    /// <summary>Inserta el bloque de movimientos de horas extra (tipado por SAT) de un empleado.</summary>
    public static Task<int> InsertarHorasExtraAsync(IDbConnection db, IDbTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, ResultadoHorasExtra he) =>
        db.ExecuteAsync("INSERT INTO WC_Tnomina_Empleados_Movimientos(IDEMPRESA, IDPERIODO, CF_IDEMPLEADO, CF_IDCONCEPTO, CF_IMPORTE, CF_SALARIOHEEXTRAORIGINAL, CF_IMPORTE_GRAVADO, CF_IMPORTE_EXENTO, CF_IMPORTE_EXENTOACM, CF_IMPORTE_GRAVADOACM) VALUES (1, @p, @e, @c, @i, @v, @g, @x, @n, @l)",
            new { p = idPeriodo, e = idEmpleado, c = idConcepto, i = he.Total, v = he.ValorHmm, g = he.Gravado, x = he.Exento, n = he.NoElegible, l = he.Elegible }, tx);

    /// <summary>
    /// Adds one total row per employee, period, CP_ID and rounding setup by summing the movements
    /// of the given concepts. ROUND uses CP_PRECISION as decimal places and CP_REDONDEO as its
    /// function flag, where a non-zero value truncates: a sum of 150.556 with precision 2 gives
    /// 150.56 when CP_REDONDEO is 0 and 150.55 otherwise. If either setting is NULL, ROUND yields
    /// NULL and ISNULL stores 0. Employees without a WC_Tnomina_Empleados row in the period are
    /// dropped by the inner join. An empty ids list inserts nothing.
    /// </summary>
    public static Task<int> GravarTotalAsync(IDbConnection db, IDbTransaction tx, int idPeriodo, IEnumerable<int> idsConcepto) =>
        db.ExecuteAsync("""
            INSERT INTO WC_Tnomina_Empleados_Movimientos(IDEMPRESA, IDPERIODO, CF_IDEMPLEADO, CF_IDCONCEPTO, CF_IMPORTE, CF_IMPORTE_GRAVADO)
            SELECT c.IDEMPLEADO, c.IDPERIODO, c.IDEMPLEADO, x.CP_ID, ISNULL(ROUND(SUM(CF_IMPORTE), CP_PRECISION, CP_REDONDEO), 0) CF_IMPORTE, ISNULL(SUM(CF_IMPORTE_GRAVADO), 0) CF_IMPORTE_GRAVADO
            FROM WC_Tnomina_Empleados_Movimientos x INNER JOIN WC_Tnomina_Empleados c ON c.IDEMPLEADO = x.CF_IDEMPLEADO AND c.IDPERIODO = x.IDPERIODO
            WHERE x.IDPERIODO = @p AND CF_IDCONCEPTO IN @ids GROUP BY c.IDEMPLEADO, c.IDPERIODO, CP_PRECISION, CP_REDONDEO, x.CP_ID
            """, new { p = idPeriodo, ids = idsConcepto }, tx);

    /// <summary>
    /// Runs the UPDATE once for each element of filas and returns the summed row count. Each
    /// element must expose CF_IMPORTE, CF_IMPORTE_GRAVADO, id (the period), CF_IDEMPLEADO and
    /// CF_IDCONCEPTO. Every movement matching those three keys is overwritten, so duplicate concept
    /// rows for one employee all get the same amounts.
    /// </summary>
    public static Task<int> ActualizarImportesAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) =>
        db.ExecuteAsync("UPDATE WC_Tnomina_Empleados_Movimientos SET CF_IMPORTE = @CF_IMPORTE, CF_IMPORTE_GRAVADO = @CF_IMPORTE_GRAVADO WHERE IDPERIODO = @id AND CF_IDEMPLEADO = @CF_IDEMPLEADO AND CF_IDCONCEPTO = @CF_IDCONCEPTO", filas, tx);

    /// <summary>
    /// Removes the period's worksheet rows under an exclusive table lock held until the caller's
    /// transaction ends.
    /// </summary>
    public static Task<int> BorrarHojaTrabajoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.ExecuteAsync("DELETE FROM WC_Tnomina_Empleados_HojaTrabajo WITH (TABLOCK, XLOCK) WHERE IDPERIODO = @p", new { p = idPeriodo }, tx);

    /// <summary>
    /// Copies the period's RECIBO rows into the worksheet only when the worksheet holds no
    /// rows for that period, so after BorrarHojaTrabajoAsync in the same transaction it copies
    /// them. SELECT * into an insert with no column list maps columns by position, so both
    /// tables need the same columns in the same order. When worksheet rows already exist, nothing
    /// is copied.
    /// </summary>
    public static Task<int> CopiarReciboAHojaTrabajoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.ExecuteAsync("IF NOT EXISTS(SELECT IDEMPRESA FROM WC_Tnomina_Empleados_HojaTrabajo WITH (TABLOCK, XLOCK) WHERE IDPERIODO = @p) INSERT INTO WC_Tnomina_Empleados_HojaTrabajo SELECT * FROM WC_Tnomina_Empleados_Recibo WITH (TABLOCK, XLOCK) WHERE IDPERIODO = @p",
            new { p = idPeriodo }, tx);

    /// <summary>
    /// Inserts one worksheet row for each element of filas, using its IDEMPRESA, IDPERIODO and
    /// IDEMPLEADO. The insert names those three columns; the others get their defaults or
    /// NULL.
    /// </summary>
    public static Task<int> InsertarHojaTrabajoAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) =>
        db.ExecuteAsync("INSERT INTO WC_Tnomina_Empleados_HojaTrabajo(IDEMPRESA, IDPERIODO, IDEMPLEADO) SELECT @IDEMPRESA, @IDPERIODO, @IDEMPLEADO", filas, tx);

    /// <summary>
    /// Sets CF_FOTO to the element's comentarios for the element's empleado in period id. Elements
    /// are applied one by one and their affected counts are summed.
    /// </summary>
    public static Task<int> ActualizarFotoAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) =>
        db.ExecuteAsync("UPDATE WC_Tnomina_Empleados_HojaTrabajo SET CF_FOTO = @comentarios WHERE IDEMPLEADO = @empleado AND IDPERIODO = @id", filas, tx);

    /// <summary>
    /// Flags the period as calculated only when WC_CALCULADO is exactly 0. It returns 1 when it
    /// sets the flag and 0 when the period is missing or already flagged. A NULL WC_CALCULADO,
    /// which PeriodoAsync reports as 0, does not match the condition and stays NULL.
    /// </summary>
    public static Task<int> MarcarCalculadoAsync(IDbConnection db, IDbTransaction tx, int idPeriodo) =>
        db.ExecuteAsync("UPDATE WC_Tperiodos SET WC_CALCULADO = 1 WHERE WC_CALCULADO = 0 AND IDPERIODO = @p", new { p = idPeriodo }, tx);
}
