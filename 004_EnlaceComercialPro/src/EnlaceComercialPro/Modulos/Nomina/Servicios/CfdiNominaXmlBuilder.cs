/*
 * Builds an unsigned payroll CFDI 4.0 XML with the nomina 1.2 complement for one employee and
 * period, and collects validation errors and warnings in a CfdiNominaResultado instead of
 * throwing. ConstruirAsync confirms the receipt through the repository, then runs one query per
 * data set (issuer, employee, period, movements, overtime, employer registration) on connections
 * made by CrearConexion. Each query helper logs a failure and returns null or an empty list.
 * ConstruirXml then sorts the movements by SAT key, computes totals, checks issuer, employee and
 * period, and assembles the XML tree with the static formatting helpers. The XML is produced even
 * when errors were recorded, so callers must inspect Errores before stamping.
 */
using System.Globalization;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Nomina.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Holds no per-build state beyond its injected dependencies, so one instance can build several
/// documents one after another.
/// </summary>
public class CfdiNominaXmlBuilder
{
    /// <summary>
    /// Upper bound for the Concepto attribute; TextoConcepto cuts longer descriptions to this many
    /// characters.
    /// </summary>
    private const int LongitudMaximaConcepto = 32;
    /// <summary>
    /// Fixed values written unchanged into the Comprobante, Receptor and Concepto nodes of every
    /// document built here.
    /// </summary>
    private const string UsoCfdi = "CN01";
    private const string RegimenFiscalReceptor = "605";
    private const string ClaveProdServ = "84111505";
    private const string ClaveUnidad = "ACT";
    private const string DescripcionConceptoNomina = "Pago de nómina";
    private const string MetodoPago = "PUE";
    /// <summary>
    /// Besides being written as the comprobante's FormaPago, this value is compared with the
    /// period's periodicity key. A match makes TipoNomina "E" and turns on the fallbacks for an
    /// empty payment date and zero paid days.
    /// </summary>
    private const string FormaPago = "99";
    private const string Exportacion = "01";
    private const string ObjetoImp = "01";
    private const string Moneda = "MXN";

    /// <summary>
    /// RFC pattern: three or four letters (Ñ and &amp; allowed), six digits and three
    /// alphanumerics, so 12 or 13 characters in all. The patterns are case-sensitive, so values are
    /// upper-cased before matching.
    /// </summary>
    private static readonly Regex RegexRfc = new Regex("^[A-ZÑ&]{3,4}\\d{6}[A-Z0-9]{3}$");
    /// <summary>
    /// CURP pattern of exactly 18 characters; the CURP is upper-cased before the match.
    /// </summary>
    private static readonly Regex RegexCurp = new Regex("^[A-Z][AEIOUX][A-Z]{2}\\d{6}[HM][A-Z]{5}[A-Z0-9]\\d$");
    /// <summary>
    /// Postal codes must be exactly five digits. The issuer's code is also written as
    /// LugarExpedicion.
    /// </summary>
    private static readonly Regex RegexCp = new Regex("^\\d{5}$");
    /// <summary>
    /// Namespaces for the comprobante, the payroll complement and schemaLocation; the cfdi,
    /// nomina12 and xsi prefixes are declared explicitly on the root.
    /// </summary>
    private static readonly XNamespace NsCfdi = "http://www.sat.gob.mx/cfd/4";
    private static readonly XNamespace NsNomina12 = "http://www.sat.gob.mx/nomina12";
    private static readonly XNamespace NsXsi = "http://www.w3.org/2001/XMLSchema-instance";
    /// <summary>
    /// Perception keys summed into the separation total. Any nonzero sum records an error and is
    /// subtracted from TotalSueldos.
    /// </summary>
    private static readonly HashSet<string> ClavesSeparacion = new HashSet<string> { "022", "023", "025" };
    /// <summary>
    /// Perception keys summed into the retirement total, handled the same way as ClavesSeparacion.
    /// </summary>
    private static readonly HashSet<string> ClavesJubilacion = new HashSet<string> { "039", "044" };
    /// <summary>
    /// Employee regime keys that need an employer registration; one of these with no registration
    /// number records an error.
    /// </summary>
    private static readonly HashSet<string> RegimenesConImss = new HashSet<string> { "02", "03", "04" };

    /// <summary>
    /// The repository is used only to confirm that the receipt exists; all other data comes from
    /// direct queries on the company database.
    /// </summary>
    private readonly NominaRepository _repo;
    /// <summary>
    /// Supplies the connection string of the active company.
    /// </summary>
    private readonly INominaCompanyContext _company;
    private readonly Microsoft.Extensions.Logging.ILogger<CfdiNominaXmlBuilder> _log;

    public CfdiNominaXmlBuilder(
        NominaRepository repo,
        INominaCompanyContext company,
        Microsoft.Extensions.Logging.ILogger<CfdiNominaXmlBuilder> log)
    {
        _repo = repo;
        _company = company;
        _log = log;
    }

    /// <summary>
    /// Rounds half away from zero to two decimals and prints with a dot whatever the culture: 2.345
    /// gives "2.35", -2.345 gives "-2.35" and 10 gives "10.00". Every amount attribute goes through
    /// here, so sums computed unrounded are rounded only at output.
    /// </summary>
    private static string FormatoImporte(decimal v)
    {
        return Math.Round(v, 2, MidpointRounding.AwayFromZero).ToString("0.00", CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// True for null, empty or whitespace-only text.
    /// </summary>
    private static bool EsVacio(string? s)
    {
        return string.IsNullOrWhiteSpace(s);
    }

    /// <summary>
    /// Null-tolerant trim. Null becomes an empty string, so callers can compare and measure length
    /// without null checks.
    /// </summary>
    private static string Limpiar(string? s)
    {
        return (s ?? string.Empty).Trim();
    }

    /// <summary>
    /// Each call returns a new connection built from the company connection string. The caller owns
    /// it and disposes it with using, and Dapper opens a closed connection for each query and
    /// closes it afterwards.
    /// </summary>
    private SqlConnection CrearConexion()
    {
        SqlConnectionStringBuilder sqlConnectionStringBuilder = new SqlConnectionStringBuilder(_company.ConnectionString);
        return new SqlConnection(sqlConnectionStringBuilder.ConnectionString);
    }

    /// <summary>
    /// Entry point. It returns early with a single error when the code is blank or when the
    /// receipt, employee row or period is missing; otherwise it always reaches ConstruirXml. A
    /// missing issuer row does not stop it here: emi stays null and shows up later as issuer
    /// validation errors.
    /// </summary>
    public async Task<CfdiNominaResultado> ConstruirAsync(string codigo, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
    {
        CfdiNominaResultado res = new CfdiNominaResultado();
        if (string.IsNullOrWhiteSpace(codigo))
        {
            res.Errores.Add("No existe un empleado asociado al recibo de nomina.");
            return res;
        }

        // The receipt is not used further. It only confirms that a payroll receipt exists for this
        // code, fiscal year and period.
        NominaRecibo? recibo = await _repo.GetReciboAsync(codigo, ejercicio, numeroPeriodo, idTipoPeriodo);
        if (recibo == null)
        {
            res.Errores.Add("No existe recibo de nomina con ese codigo, ejercicio y periodo.");
            return res;
        }

        using SqlConnection cn = CrearConexion();
        // Queries run one after another on the same connection. A query failure is logged inside
        // each helper and arrives here as null or an empty list.
        CfdiEmisorFila? emi = await ObtenerEmisorAsync(cn);
        // A null result, whether from no matching row or from a query error, stops the build with
        // the registration error.
        CfdiReceptorFila? rec = await ObtenerReceptorAsync(cn, codigo);
        if (rec == null)
        {
            res.Errores.Add("No existe un registro patronal activo asociado al empleado.");
            return res;
        }

        // The period is matched by number, fiscal year and period type. IdPeriodo must be positive
        // because it keys the movement and overtime queries.
        CfdiPeriodoFila? per = await ObtenerPeriodoAsync(cn, rec.IdEmpleado, ejercicio, numeroPeriodo, idTipoPeriodo);
        if (per == null || per.IdPeriodo <= 0)
        {
            res.Errores.Add("No existe periodo de nomina con ese codigo, ejercicio y periodo.");
            return res;
        }

        // Movements and overtime are keyed by the internal employee id from the employee row, not
        // by the code.
        List<CfdiMovimientoFila> mov = await ObtenerMovimientosAsync(cn, rec.IdEmpleado, per.IdPeriodo, per.Afectado);
        List<CfdiHoraExtraFila> he = await ObtenerHorasExtraAsync(cn, rec.IdEmpleado, per.IdPeriodo);
        // The ids are stored on the result before validation, so a caller can trace the document
        // even when errors follow.
        res.IdEmpleado = rec.IdEmpleado;
        res.IdPeriodo = per.IdPeriodo;
        // The period's own employer registration wins when it is positive; otherwise the
        // employee's is used. With neither, nothing is read, pat stays null, and the state-code
        // and IMSS checks fail later.
        int idRegPat = ((per.IdRegistroPatronalPeriodo > 0) ? per.IdRegistroPatronalPeriodo.Value : rec.IdRegistroPatronal);
        CfdiPatronalFila? pat = null;
        if (idRegPat > 0)
        {
            using SqlConnection sqlConnection = CrearConexion();
            // This lookup uses its own short-lived connection, which is disposed at the end of the
            // if block.
            pat = await ObtenerPatronalAsync(sqlConnection, idRegPat);
        }

        return ConstruirXml(res, emi, rec, per, pat, mov, he, ejercicio, numeroPeriodo);
    }

    /// <summary>
    /// Reads the single company row with Numero 0 and its extra info; the regime key is left-padded
    /// with zeros to three characters. On any exception it logs a warning and returns null.
    /// </summary>
    private async Task<CfdiEmisorFila?> ObtenerEmisorAsync(SqlConnection cn)
    {
        try
        {
            // READPAST makes SQL Server skip rows locked by other transactions instead of waiting.
            // Under concurrent writes this and the other queries may therefore miss a row and
            // treat it as not found.
            const string sql = @"SELECT TOP (1)
                LTRIM(RTRIM(E.Valor)) AS Rfc,
                LTRIM(RTRIM(E.Nombre)) AS Nombre,
                LTRIM(RTRIM(E.CodigoPostal)) AS CodigoPostal,
                RIGHT('000' + I.CODIGO_SAT, 3) AS RegimenFiscal,
                I.Curp AS Curp
            FROM dbo.Empresa AS E WITH (READPAST)
            LEFT JOIN dbo.EMPRESA_INFO AS I WITH (READPAST) ON I.Numero = E.Numero
            WHERE E.Numero = 0;";

            return await cn.QueryFirstOrDefaultAsync<CfdiEmisorFila>(sql);
        }
        catch (Exception ex)
        {
            // Returning null lets ConstruirAsync continue; the empty issuer fields then fail the
            // issuer checks in ConstruirXml.
            _log.LogWarning(ex, "No se pudo obtener la información del emisor de empresa.");
            return null;
        }
    }

    /// <summary>
    /// Finds the employee by code, trimmed, upper-cased and compared case- and
    /// accent-insensitively. Each field prefers the extended info table and falls back to base
    /// columns, with dates converted to yyyy-mm-dd text. Returns null on no match or on any
    /// exception.
    /// </summary>
    private async Task<CfdiReceptorFila?> ObtenerReceptorAsync(SqlConnection cn, string codigo)
    {
        try
        {
            // TipoContrato is derived here, not read: an employee code AUTONOMO or TIPONOM '2'
            // gives '09', salary type 'P' gives '10', and anything else '99'. SBC and SDI come
            // from PPERSONAL for the latest active fiscal year, then from extended info, then
            // default to 0. The termination date prefers BAJA_IMSS, then F_BAJA, then
            // termination_date.
            const string sql = @"SELECT TOP (1)
                E.Numero AS IdEmpleado,
                E.Patronal AS IdRegistroPatronal,
                LTRIM(RTRIM(E.Codigo)) AS Codigo,
                LTRIM(RTRIM(E.Nombre)) AS Nombre,
                LTRIM(RTRIM(ISNULL(EXT.nombrepila, Nombre))) AS NombrePila,
                LTRIM(RTRIM(ISNULL(EXT.APELLIDO1, first_name))) AS ApellidoPaterno,
                LTRIM(RTRIM(ISNULL(EXT.APELLIDO2, last_name))) AS ApellidoMaterno,
                LTRIM(RTRIM(ISNULL(EXT.IMSS_NUMERO_SEGURIDAD, SS_number))) AS Nss,
                LTRIM(RTRIM(ISNULL(EXT.RFC, COMPANY_TAX_ID))) AS Rfc,
                LTRIM(RTRIM(ISNULL(EXT.IMSS_CURP, A.CURP))) AS Curp,
                LTRIM(RTRIM(ISNULL(EXT.FALTA, CONVERT(varchar(10), hire_date, 120)))) AS FechaAlta,
                LTRIM(RTRIM(ISNULL(EXT.REINGRESO, CONVERT(varchar(10), rehire_date, 120)))) AS FechaReingreso,
                LTRIM(RTRIM(ISNULL(EXT.BAJA_IMSS, ISNULL(EXT.F_BAJA, CONVERT(varchar(10), termination_date, 120))))) AS FechaBaja,
                LTRIM(RTRIM(EXT.IMSS_TIPO_TRABAJADOR)) AS TipoRegimen,
                CASE 
                    WHEN UPPER(LTRIM(RTRIM(E.Codigo))) = 'AUTONOMO' THEN '09'
                    WHEN EXT.TIPONOM = '2' THEN '09'
                    WHEN LTRIM(RTRIM(ISNULL(EXT.IMSS_TIPO_SUELDO, ''))) = 'P' THEN '10'
                    ELSE '99' 
                END AS TipoContrato,
                LTRIM(RTRIM(ISNULL(EXT.CALLE, ''))) AS Calle,
                LTRIM(RTRIM(ISNULL(EXT.NOEXT, ''))) AS NumeroExterior,
                LTRIM(RTRIM(ISNULL(EXT.COLONIA, ''))) AS Colonia,
                LTRIM(RTRIM(ISNULL(EXT.MUNICIPIO, ''))) AS Municipio,
                LTRIM(RTRIM(ISNULL(EXT.ESTADO, ''))) AS Estado,
                LTRIM(RTRIM(ISNULL(EXT.PAIS, 'MEX'))) AS Pais,
                LTRIM(RTRIM(ISNULL(EXT.CP, PostalCode_CP))) AS CodigoPostal,
                LTRIM(RTRIM(E.Departamento)) AS Departamento,
                LTRIM(RTRIM(E.Puesto)) AS Puesto,
                LTRIM(RTRIM(ISNULL(EXT.IMSS_RIESGO_PUESTO, 'I'))) AS ClaseRiesgo,
                LTRIM(RTRIM(ISNULL(EXT.TIPOPERIODO, ''))) AS PeriodicidadPago,
                LTRIM(RTRIM(E.ClaveBancaria)) AS Clabe,
                ISNULL(P.SBC, ISNULL(EXT.SBC, 0)) AS SbcFicha,
                ISNULL(P.SDI, ISNULL(EXT.SDI, 0)) AS SueldoIntegrado
                FROM dbo.PERSONAL AS E WITH (READPAST)
                LEFT JOIN dbo.personal_employee AS A WITH (READPAST) ON A.id_personal = E.id
                LEFT JOIN dbo.PPERSONAL AS P WITH (READPAST) 
                    ON P.NUMERO = E.Numero AND P.EJERCICIO = (SELECT TOP (1) Ejercicio FROM dbo.periodos WITH (READPAST) WHERE Activo = 'SI' ORDER BY Ejercicio DESC, Numero DESC)
                LEFT JOIN dbo.empleado_ext_info AS EXT WITH (READPAST) ON EXT.Numero = E.Numero
                WHERE UPPER(LTRIM(RTRIM(E.Codigo))) COLLATE Latin1_General_CI_AI = UPPER(LTRIM(RTRIM(@Codigo))) COLLATE Latin1_General_CI_AI;";

            return await cn.QueryFirstOrDefaultAsync<CfdiReceptorFila>(sql, new
            {
                Codigo = codigo
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudo obtener la información del receptor de nómina.");
            return null;
        }
    }

    /// <summary>
    /// Reads the period dates, description, SAT periodicity key and a paid-days figure computed for
    /// this employee. Returns null when no period matches or the query fails.
    /// </summary>
    private async Task<CfdiPeriodoFila?> ObtenerPeriodoAsync(SqlConnection cn, int idEmpleado, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
    {
        try
        {
            // Paid days are the calendar days from Inicio to Final inclusive, minus absences in
            // that range not flagged as incapacity, minus FALTAS_APP type 2 rows for the same
            // period number and year. For a 15-day period with 2 absences and 1 incapacity row
            // that is 15 - 2 - 1 = 12. The result can reach zero or below, which ConstruirXml
            // handles.
            const string sql = @"SELECT TOP (1)
                P.Id_Periodo AS IdPeriodo,
                P.Ejercicio AS Ejercicio,
                P.Numero AS Numero,
                LTRIM(RTRIM(P.Descripcion)) AS Descripcion,
                P.Afectado AS FechaPago,
                P.Inicio AS FechaInicial,
                P.Final AS FechaFinal,
                CONVERT(decimal(18,2),
                    CASE 
                        WHEN DATEDIFF(day, P.Inicio, P.Final) = 0 THEN 1
                        ELSE DATEDIFF(day, P.Inicio, P.Final) + 1
                    END
                 - ISNULL(F.DiasFaltados, 0)
                 - ISNULL(I.DiasIncapacidad, 0)) AS DiasPagados,
                LTRIM(RTRIM(TP.SAT_NOM_CLAVE)) AS PeriodicidadPago
            FROM dbo.Periodos AS P WITH (READPAST)
            LEFT JOIN dbo.TIPO_PERIODO_NOMINA AS TP WITH (READPAST) ON TP.TIPO_PERIODO = P.ID_TIPO_PERIODO
            LEFT JOIN dbo.Empleado_Altas_Bajas AS A WITH (READPAST) ON A.ID = @IdEmpleado
            LEFT JOIN dbo.TR_CALENDARIO_NO_LABORAL AS CNL WITH (READPAST) ON CNL.TR_CALENDARIO = A.ID_CALENDARIO AND CNL.TR_DIA BETWEEN P.Inicio AND P.Final
            OUTER APPLY (
                SELECT COUNT(*) AS DiasFaltados
                FROM dbo.Faltas AS FL WITH (READPAST)
                WHERE FL.Empleado = CONVERT(char(10), @IdEmpleado)
                  AND FL.Fecha BETWEEN P.Inicio AND P.Final
                  AND ISNULL(FL.Incap, 'NO') <> 'SI'
                  AND (FL.Tipo = CONVERT(char(4), @IdEmpleado) OR ISNULL(FL.Tipo, '') = '')
            ) AS F
            OUTER APPLY (
                SELECT COUNT(*) AS DiasIncapacidad
                FROM dbo.FALTAS_APP AS FA WITH (READPAST)
                WHERE FA.PERIODO = P.Numero
                  AND CONVERT(char(10), FA.EMPLEADO) = CONVERT(char(10), @IdEmpleado)
                  AND FA.TIPO_FALTA_APP = 2
                  AND ISNULL(FA.NUMERO_DIAS, 0) >= 1
                  AND FA.ANIO = YEAR(P.Inicio)
            ) AS I
            WHERE P.Numero = @NumeroPeriodo
              AND P.Ejercicio = @Ejercicio
              AND P.ID_TIPO_PERIODO = @IdTipoPeriodo;";

            return await cn.QueryFirstOrDefaultAsync<CfdiPeriodoFila>(sql, new
            {
                IdEmpleado = idEmpleado,
                Ejercicio = ejercicio,
                NumeroPeriodo = numeroPeriodo,
                IdTipoPeriodo = idTipoPeriodo
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudo obtener el periodo de nómina usado en el CFDI.");
            return null;
        }
    }

    /// <summary>
    /// Reads the registration number and the state code, left-padded with zeros to three
    /// characters: "9" becomes "009", and a longer value keeps only its last three characters.
    /// Returns null on no row or on error.
    /// </summary>
    private async Task<CfdiPatronalFila?> ObtenerPatronalAsync(SqlConnection cn, int idRegistroPatronal)
    {
        try
        {
            const string sql = @"SELECT TOP (1)
                    ID_REGISTRO_PATRONAL AS IdRegistroPatronal,
                    LTRIM(RTRIM(REG_PAT_NUMERO_PATRONAL)) AS RegistroImss,
                    LTRIM(RTRIM(RIGHT('000' + TRIM(RP_CODIGO_ESTADO_CP), 3))) AS EntidadFederativa
                FROM dbo.REGIMEN_PATRONAL WITH (READPAST)
                WHERE ID_REGISTRO_PATRONAL = @IdRegistroPatronal;";

            return await cn.QueryFirstOrDefaultAsync<CfdiPatronalFila>(sql, new
            {
                IdRegistroPatronal = idRegistroPatronal
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudo obtener el registro patronal para el CFDI.");
            return null;
        }
    }

    /// <summary>
    /// Returns the perception, deduction and other rows for the employee in the period, each with
    /// its SAT key and taxed/exempt split. On any error it logs and returns an empty list, which
    /// leads to the "no perceptions" error downstream.
    /// </summary>
    private async Task<List<CfdiMovimientoFila>> ObtenerMovimientosAsync(SqlConnection cn, int idEmpleado, int idPeriodo, int afectado)
    {
        try
        {
            // The batch finds the employee's payroll record and fills a table variable from
            // Nomina_Detalle: type 1 becomes P, 2 becomes D, and 4 and 5 become O, keeping amounts
            // of at least 0.00005 in magnitude. It then adds MOV_AFECTAN rows for the period, as P
            // when their TIPONOM type is P or M and as D when it is D or M, each skipped when that
            // type and number already exist. The key on (TipoInterno, Numero) rejects two source
            // rows with the same number in one insert; the batch then fails and an empty list is
            // returned.
            const string sql = @"DECLARE @IdNominaEmpleado INT = (
                SELECT TOP (1)
                    Id_Nomina_Empleado
                FROM dbo.Nomina_Empleado WITH (READPAST)
                WHERE Id_Periodo = @IdPeriodo
                  AND Id_Empleado = @IdEmpleado
            );

            DECLARE @Detalle TABLE (
                TipoInterno varchar(10) NOT NULL,
                Numero int NOT NULL,
                Importe decimal(18,4) NOT NULL,
                GuardadoSat varchar(10) NULL
                PRIMARY KEY CLUSTERED (TipoInterno, Numero)
            );

            INSERT INTO @Detalle (
                TipoInterno,
                Numero,
                Importe,
                GuardadoSat
            )
            SELECT
                CASE
                    WHEN D.Id_tpcd = 1 THEN 'P'
                    WHEN D.Id_tpcd = 2 THEN 'D'
                    ELSE 'O'
                END AS TipoInterno,
                D.Numero AS Numero,
                CONVERT(decimal(18,4), D.Id_Importe) AS Importe,
                LTRIM(RTRIM(D.Guarda_CodigoSat)) AS GuardadoSat
            FROM dbo.Nomina_Detalle AS D WITH (READPAST)
            WHERE D.Id_Nomina_Empleado = @IdNominaEmpleado
              AND ISNULL(D.Id_tpcd, 0) IN (1, 2, 4, 5)
              AND ABS(ISNULL(D.Id_Importe, 0)) >= 0.00005;

            INSERT INTO @Detalle (
                TipoInterno,
                Numero,
                Importe,
                GuardadoSat
            )
            SELECT
                'P' AS TipoInterno,
                MAS.NUMERO AS Numero,
                CONVERT(decimal(18,4), MAS.IMPORTE) AS Importe,
                LTRIM(RTRIM(MAS.GUARDA_CODIGOSAT)) AS GuardadoSat
            FROM dbo.MOV_AFECTAN AS MAS WITH (READPAST)
            LEFT JOIN dbo.TIPONOM AS TPN WITH (READPAST)
                ON TPN.CODIGO = MAS.NUMERO
            WHERE MAS.NUMERO_EMPLEADO = @IdEmpleado
              AND ISNULL(MAS.TIPO, 'AF') = 'AF'
              AND MAS.PERIODO = CONVERT(char(10), @NumeroPeriodo)
              AND ISNULL(TPN.TIPO, '') IN ('P', 'M')
              AND ISNULL(MAS.IMPORTE, 0) <> 0
              AND NOT EXISTS (
                  SELECT 1
                  FROM @Detalle AS X
                  WHERE X.TipoInterno = 'P'
                    AND X.Numero = MAS.NUMERO
              );

            INSERT INTO @Detalle (
                TipoInterno,
                Numero,
                Importe,
                GuardadoSat
            )
            SELECT
                'D' AS TipoInterno,
                MAS.NUMERO AS Numero,
                CONVERT(decimal(18,4), MAS.IMPORTE) AS Importe,
                LTRIM(RTRIM(MAS.GUARDA_CODIGOSAT)) AS GuardadoSat
            FROM dbo.MOV_AFECTAN AS MAS WITH (READPAST)
            LEFT JOIN dbo.TIPONOM AS TPN WITH (READPAST)
                ON TPN.CODIGO = MAS.NUMERO
            WHERE MAS.NUMERO_EMPLEADO = @IdEmpleado
              AND ISNULL(MAS.TIPO, 'AF') = 'AF'
              AND MAS.PERIODO = CONVERT(char(10), @NumeroPeriodo)
              AND ISNULL(TPN.TIPO, '') IN ('D', 'M')
              AND ISNULL(MAS.IMPORTE, 0) <> 0
              AND NOT EXISTS (
                  SELECT 1
                  FROM @Detalle AS X
                  WHERE X.TipoInterno = 'D'
                    AND X.Numero = MAS.NUMERO
              );

            DECLARE @Participacion decimal(18,4) = (
                SELECT ISNULL(SUM(Importe), 0)
                FROM @Detalle
                WHERE TipoInterno = 'O'
                  AND Numero = 1292
                  AND ISNULL(GuardadoSat, '') <> ''
            );

            SELECT
                D.TipoInterno,
                D.Numero,
                CASE
                    WHEN D.TipoInterno = 'P'
                         AND ISNULL(S.GRAVADO, 0) = 0
                         AND ISNULL(S.EXENTO, 0) = 0
                    THEN CONVERT(decimal(18,4), D.Importe)
                    ELSE NULL
                END AS ImporteExglobado,
                COALESCE(NULLIF(LTRIM(RTRIM(D.GuardadoSat)), ''), LTRIM(RTRIM(S.CLAVE_SAT))) AS ClaveSat,
                CASE
                    WHEN D.TipoInterno = 'O' THEN 'E'
                    ELSE D.TipoInterno
                END AS TipoClaveSat,
                CASE
                    WHEN D.TipoInterno = 'P' THEN ISNULL(S.GRAVADO, 0)
                    ELSE 0
                END AS GravadoSatBd,
                CASE
                    WHEN D.TipoInterno = 'P' THEN ISNULL(S.EXENTO, 0)
                    ELSE 0
                END AS ExentoSatBd,
                CASE
                    WHEN D.Numero IN (1, 3, 4, 5, 6, 7, 8) THEN @Participacion
                    ELSE 0
                END AS ParticipacionExenta
            FROM @Detalle AS D
            LEFT JOIN dbo.SAT_NOMINA AS S WITH (READPAST)
                ON S.TIPO COLLATE Latin1_General_CI_AI = D.TipoInterno COLLATE Latin1_General_CI_AI
               AND S.NUMERO = D.Numero
            ORDER BY D.TipoInterno, D.Numero;";

            // In the final select, ClaveSat takes the stored SAT key when it is not blank, else
            // the SAT_NOMINA key, and TipoClaveSat is the row's type with O given as E. The taxed
            // and exempt amounts come from SAT_NOMINA for P rows only. Rows numbered 1 and 3 to 8
            // carry the sum of O row 1292 amounts as ParticipacionExenta. Output is ordered by
            // type, then number.
            var filas = await cn.QueryAsync<CfdiMovimientoFila>(sql, new
            {
                IdEmpleado = idEmpleado,
                IdPeriodo = idPeriodo,
                NumeroPeriodo = afectado,
                Afectado = afectado
            });

            // Materialises the rows so the caller can filter and iterate them several times.
            return filas.ToList();
        }
        catch (Exception ex)
        {
            // An empty list here looks the same as a period with no movements; ConstruirXml then
            // reports that there are no perceptions.
            _log.LogWarning(ex, "No se pudieron obtener percepciones y deducciones del CFDI.");
            return new List<CfdiMovimientoFila>();
        }
    }

    /// <summary>
    /// Sums overtime per type for the period from the attendance monitor through fn_monitor_extra,
    /// keeping only positive amounts and the earliest date per type. Returns an empty list on
    /// failure.
    /// </summary>
    private async Task<List<CfdiHoraExtraFila>> ObtenerHorasExtraAsync(SqlConnection cn, int idEmpleado, int idPeriodo)
    {
        try
        {
            // Every Monitor row of the employee is paired with the period and passed to the
            // function, which receives the period bounds. Rows without a type or with a zero
            // amount are dropped before grouping.
            const string sql = @"SELECT
                COALESCE(MIN(D.Fecha), MIN(M.Fecha)) AS Fecha,
                D.Tipo,
                SUM(CONVERT(decimal(18,2), ISNULL(D.Monto, 0))) AS Horas
            FROM dbo.Periodos AS P WITH (READPAST)
            INNER JOIN dbo.Monitor AS M WITH (READPAST)
                ON M.Empleado = CONVERT(char(10), @IdEmpleado)
            OUTER APPLY dbo.fn_monitor_extra(
                M.Empleado,
                YEAR(P.Inicio),
                MONTH(P.Inicio),
                MONTH(P.Final),
                P.Inicio,
                P.Final,
                M.Fecha,
                M.Salida,
                M.EntradaComida,
                M.SalidaComida,
                M.Entrada,
                M.HoraExtraSimple,
                M.HoraExtraDoble,
                M.HoraExtraTriple
            ) AS D
            WHERE P.Id_Periodo = @IdPeriodo
              AND D.Tipo IS NOT NULL
              AND ISNULL(D.Monto, 0) > 0
            GROUP BY
                D.Tipo
            ORDER BY
                D.Tipo;";

            var rows = await cn.QueryAsync<CfdiHoraExtraFila>(sql, new { IdEmpleado = idEmpleado, IdPeriodo = idPeriodo });
            return rows.ToList();
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudieron obtener horas extra del CFDI.");
            return new List<CfdiHoraExtraFila>();
        }
    }

    /// <summary>
    /// Turns the collected rows into the result: it sorts movements, computes totals, validates and
    /// builds the XML. Errors never stop it, so Xml is set on every call and may describe an
    /// invalid document when Errores is not empty. The fallbacks for payment date and paid days
    /// change per in place.
    /// </summary>
    private CfdiNominaResultado ConstruirXml(CfdiNominaResultado res, CfdiEmisorFila? emi, CfdiReceptorFila rec, CfdiPeriodoFila per, CfdiPatronalFila? pat, List<CfdiMovimientoFila> movs, List<CfdiHoraExtraFila> horasExtra, int ejercicio, int numeroPeriodo)
    {
        // ========================================================================
        // PASO 1: Clasificación de percepciones y deducciones por clave SAT
        // ========================================================================

        var perc = new List<CfdiMovimientoFila>();
        // perc, ded and other become the Percepciones, Deducciones and OtrosPagos nodes; descMov
        // only gathers rows without a SAT key for one warning.
        var ded = new List<CfdiMovimientoFila>();
        var other = new List<CfdiMovimientoFila>();
        var descMov = new List<CfdiMovimientoFila>();
        // Sums D-type movement 1292 rows that have no SAT key. The total feeds SubsidioCausado and
        // never gets a node of its own.
        var participacionPagadaExenta = 0.00m;

        foreach (var f in movs)
        {
            // Amounts under half a cent in magnitude are ignored, since they would print as 0.00.
            if (Math.Abs(f.Importe) < 0.005m) continue;

            // The SAT type (P, D or E) decides the target list. The comparisons below are ordinal,
            // so the type is upper-cased first.
            var tipoClaveSat = Limpiar(f.TipoClaveSat).ToUpperInvariant();

            // This test runs before the missing-key test because these rows have no key and would
            // otherwise be reported as omitted.
            if (string.Equals(Limpiar(f.TipoInterno), "D", StringComparison.Ordinal) &&
                f.Numero == 1292 &&
                EsVacio(f.ClaveSat))
            {
                participacionPagadaExenta += Math.Abs(f.Importe);
                continue;
            }

            // A row missing either the type or the key cannot be placed; it is only listed in the
            // warning after the loop.
            if (EsVacio(tipoClaveSat) || EsVacio(f.ClaveSat))
            {
                descMov.Add(f);
                continue;
            }

            // Negative P or D rows are refused with an error instead of being netted into the
            // totals; only non-negative rows are added.
            if (string.Equals(tipoClaveSat, "P", StringComparison.Ordinal))
            {
                if (f.Importe < 0) res.Errores.Add($"El movimiento {f.TipoInterno}{f.Numero} '{Limpiar(f.Descripcion)}' forma parte de un exglobado que debe informarse en el comprobante global del día ('{FormatoImporte(f.Importe)}').");
                else perc.Add(f);
                continue;
            }

            if (string.Equals(tipoClaveSat, "D", StringComparison.Ordinal))
            {
                if (f.Importe < 0) res.Errores.Add($"El movimiento {f.TipoInterno}{f.Numero} '{Limpiar(f.Descripcion)}' forma parte de un exglobado que debe informarse en el comprobante global del día ('{FormatoImporte(f.Importe)}').");
                else ded.Add(f);
                continue;
            }

            // Other-payment rows are copied with the absolute amount and a zero taxed/exempt
            // split, so a negative source turns positive. The source row is left unchanged.
            if (string.Equals(tipoClaveSat, "E", StringComparison.Ordinal))
            {
                other.Add(new CfdiMovimientoFila
                {
                    TipoInterno = f.TipoInterno,
                    Numero = f.Numero,
                    Descripcion = f.Descripcion,
                    Importe = Math.Abs(f.Importe),
                    Gravado = 0.00m,
                    Exento = 0.00m,
                    ClaveSat = f.ClaveSat,
                    TipoClaveSat = f.TipoClaveSat
                });
                continue;
            }

            // Any other type letter is skipped with a warning, not an error, so the document is
            // still built without that row.
            res.Advertencias.Add($"El movimiento {f.TipoInterno}{f.Numero} '{Limpiar(f.Descripcion)}' no tiene una clasificación SAT válida ('{tipoClaveSat}') y se omite del CFDI.");
        }

        if (descMov.Count > 0)
        {
            // Lists at most the first ten omitted rows, each as type, number, description and
            // amount, such as "P12 'Bono' $150.00"; the rest are left out of the message.
            res.Advertencias.Add("Hay movimientos sin clave SAT que se omiten del XML: " + string.Join("; ", descMov.Take(10).Select(m => $"{m.TipoInterno}{m.Numero} '{Limpiar(m.Descripcion)}' ${FormatoImporte(m.Importe)}")));
        }

        // SubsidioCausado is the exempt-participation sum plus any other-payment rows already
        // keyed "002". For example, 120.456 from the loop with no 002 row gives 120.46.
        decimal subsidioOtroPago = other.Where(m => Limpiar(m.ClaveSat) == "002").Sum(m => m.Importe);
        decimal subsidioCausado = Math.Round(participacionPagadaExenta + subsidioOtroPago, 2, MidpointRounding.AwayFromZero);
        if (subsidioCausado > 0)
        {
            // When there is a subsidy amount but no 002 other-payment row, a zero-amount 002 row
            // is put first so the SubsidioAlEmpleo node has a parent. It leaves the other-payments
            // total unchanged.
            if (!other.Any(m => Limpiar(m.ClaveSat) == "002"))
            {
                other.Insert(0, new CfdiMovimientoFila
                {
                    TipoInterno = "D",
                    Numero = 1292,
                    Descripcion = "Subsidio para el empleo",
                    Importe = 0.00m,
                    ClaveSat = "002",
                    TipoClaveSat = "E"
                });
            }
        }

        // ========================================================================
        // PASO 2: Validación del desglose Gravado/Exento y totales
        // ========================================================================

        foreach (var o in perc)
        {
            // Each perception must split into taxed plus exempt within one cent of its amount;
            // taxed 800 and exempt 150 against an amount of 1000 is an error. The check only
            // records the error, and the values still go into the XML.
            if (Math.Abs(o.Gravado + o.Exento - o.Importe) > 0.01m)
            {
                res.Errores.Add($"El movimiento {o.TipoInterno}{o.Numero} '{Limpiar(o.Descripcion)}' tiene desglose Gravado/Exento incompleto (Gravado {FormatoImporte(o.Gravado)}, Exento {FormatoImporte(o.Exento)}, Importe {FormatoImporte(o.Importe)}). Regenere SAT NOMINA o revise la configuración del movimiento.");
            }
        }

        // Totals are summed unrounded here; rounding happens in the subtotal arithmetic below and
        // in FormatoImporte at output.
        decimal tg = perc.Sum(m => m.Gravado);
        decimal te = perc.Sum(m => m.Exento);
        decimal tp = perc.Sum(m => m.Importe);
        decimal td = ded.Sum(m => m.Importe);
        decimal tot = other.Sum(m => m.Importe);

        // Separation and retirement sums are taken out of TotalSueldos, which equals tp when both
        // are zero.
        decimal separacion = perc.Where(m => ClavesSeparacion.Contains(Limpiar(m.ClaveSat))).Sum(m => m.Importe);
        decimal jubilacion = perc.Where(m => ClavesJubilacion.Contains(Limpiar(m.ClaveSat))).Sum(m => m.Importe);
        decimal totalSueldos = tp - separacion - jubilacion;

        // A nonzero amount in either category, a perception keyed 046, a deduction keyed 047 or an
        // other payment keyed 004 each records a blocking error.
        if (separacion != 0) res.Errores.Add("No existen horas extra exentas en el periodo, NO SE PUEDE GENERAR EL CFDI");
        if (jubilacion != 0) res.Errores.Add("No existen aguinaldos exentos en el periodo, NO SE PUEDE GENERAR EL CFDI");
        if (perc.Any(m => Limpiar(m.ClaveSat) == "046") || ded.Any(m => Limpiar(m.ClaveSat) == "047")) res.Errores.Add("Hay Otros Pagos parcialmente gravados (046/047) en el periodo, NO SE PUEDE GENERAR EL CFDI");
        if (other.Any(m => Limpiar(m.ClaveSat) == "004")) res.Errores.Add("Hay Otros Pagos aguinaldo parcialmente gravado (004) en el periodo, NO SE PUEDE GENERAR EL CFDI");

        // Deductions keyed "002" form the retained-tax total; all other deductions form
        // TotalOtrasDeducciones.
        decimal isrRetenido = ded.Where(m => Limpiar(m.ClaveSat) == "002").Sum(m => m.Importe);
        decimal otrasDeducciones = td - isrRetenido;
        // SubTotal is perceptions plus other payments, Descuento is the deductions, and Total is
        // their difference, each rounded half away from zero. With tp 5000, tot 200 and td 800.004
        // that gives SubTotal 5200.00, Descuento 800.00 and Total 4400.00.
        decimal sub = Math.Round(tp + tot, 2, MidpointRounding.AwayFromZero);
        decimal tr = Math.Round(td, 2, MidpointRounding.AwayFromZero);
        decimal tt = Math.Round(sub - tr, 2, MidpointRounding.AwayFromZero);
        // The result's total fields keep the unrounded sums, while SubTotal and Total hold the
        // rounded figures written to the XML.
        res.TotalPercepciones = tp;
        res.TotalDeducciones = td;
        res.TotalOtrosPagos = tot;
        res.SubTotal = sub;
        res.Total = tt;
        // A zero subtotal or a negative total records an error; the XML is still built with these
        // values.
        if (sub <= 0.00m) res.Errores.Add("No hay percepciones para este empleado, NO SE PUEDE GENERAR EL CFDI");
        if (tt < 0.00m) res.Errores.Add($"Se están agregando los conceptos Liquido ({FormatoImporte(tt)}) y Resumen a Pagar; NO se permite agregar el concepto Resumen a Descontar y Deducciones a Cuenta al nomina.");

        // ========================================================================
        // PASO 3: Validación del Emisor
        // ========================================================================

        string emiRfcActual = Limpiar(emi?.Rfc).ToUpperInvariant();
        // A null issuer (query failure or no row) yields empty strings here, so every issuer check
        // below fails and reports it.
        string emiNombreActual = Limpiar(emi?.Nombre);
        string emiRegimenActual = Limpiar(emi?.RegimenFiscal);
        string emiCpActual = Limpiar(emi?.CodigoPostal);
        string emiCurpActual = Limpiar(emi?.Curp).ToUpperInvariant();
        // A 13-character issuer RFC is treated as a natural person. That requires an 18-character
        // CURP and adds Curp to the complement's Emisor.
        bool emiRfcPersonaFisica = emiRfcActual.Length == 13;

        res.RfcEmisor = emiRfcActual;
        if (!RegexRfc.IsMatch(emiRfcActual))
        {
            res.Errores.Add($"El RFC del emisor '{emiRfcActual}' no tiene un formato válido. Verifique el RFC inscrito en el SAT." );
        }
        if (EsVacio(emiNombreActual))
        {
            res.Errores.Add("El nombre del emisor está vacío. Capture el nombre o razón social registrado en el SAT." );
        }
        if (EsVacio(emiRegimenActual))
        {
            res.Errores.Add("El régimen fiscal del emisor está vacío. Capture el régimen fiscal del RFC emisor." );
        }
        if (!RegexCp.IsMatch(emiCpActual))
        {
            res.Errores.Add($"El código postal del emisor '{emiCpActual}' no tiene un formato válido; debe contener 5 dígitos." );
        }
        if (emiRfcPersonaFisica && emiCurpActual.Length != 18)
        {
            res.Errores.Add("El emisor es persona física y el CFDI de nomina requiere CURP válida de 18 caracteres." );
        }

        // ========================================================================
        // PASO 4: Validación del Receptor (Empleado) y del periodo
        // ========================================================================
        string recNombreActual = NombreReceptor(rec);
        // As with the issuer, a null registration yields an empty registration number and state
        // code, and the state code then fails the three-character check below.
        string recRfcActual = Limpiar(rec.Rfc).ToUpperInvariant();
        string recCurpActual = Limpiar(rec.Curp).ToUpperInvariant();
        string recTipoRegimenActual = Limpiar(rec.TipoRegimen);
        string recTipoContratoActual = Limpiar(rec.TipoContrato);
        string recCpActual = Limpiar(rec.CodigoPostal);
        string perPeriodicidadActual = Limpiar(per.PeriodicidadPago);
        string patRegistroImssActual = Limpiar(pat?.RegistroImss);
        string patClaseRiesgoActual = Limpiar(pat?.ClaseRiesgo);
        string patEntidadFederativaActual = Limpiar(pat?.EntidadFederativa).ToUpperInvariant();
        // The employee RFC must be 13 characters as well as match the pattern, so a 12-character
        // RFC that RegexRfc accepts is still rejected here.
        if (recRfcActual.Length != 13 || !RegexRfc.IsMatch(recRfcActual))
        {
            res.Errores.Add($"El RFC del empleado '{recRfcActual}' no tiene un formato válido. Verifique el RFC en el expediente del empleado." );
        }
        if (EsVacio(recNombreActual))
        {
            res.Errores.Add("El nombre del empleado está vacío." );
        }
        if (!RegexCurp.IsMatch(recCurpActual))
        {
            res.Errores.Add($"La CURP del empleado '{recCurpActual}' no tiene un formato válido." );
        }
        if (!RegexCp.IsMatch(recCpActual))
        {
            res.Errores.Add($"El código postal del domicilio fiscal '{recCpActual}' del empleado no tiene un formato válido; debe contener 5 dígitos." );
        }
        if (EsVacio(recTipoContratoActual))
        {
            res.Errores.Add("El tipo de contrato del empleado está vacío. Capture la clave SAT del contrato laboral." );
        }
        if (EsVacio(recTipoRegimenActual))
        {
            res.Errores.Add("El tipo de régimen del empleado está vacío. Capture la clave SAT del tipo de régimen." );
        }
        // The state code must be exactly three characters; only its length is checked.
        if (patEntidadFederativaActual.Length != 3)
        {
            res.Errores.Add($"La entidad federativa del patrón '{patEntidadFederativaActual}' no tiene un formato válido; debe ser una clave SAT de TUA, normalmente de 3 dígitos. Verifique el estado del registro patronal." );
        }
        if (EsVacio(perPeriodicidadActual))
        {
            res.Errores.Add("La periodicidad de pago del periodo está vacía. Capture la clave SAT de periodicidad del periodo de nómina." );
        }
        bool recRegimenConImss = RegimenesConImss.Contains(recTipoRegimenActual);

        // An employee counts as IMSS-registered when the registration number is present. This flag
        // gates NSS, start date, seniority, risk class and SDI in both the checks and the output.
        bool empTieneIMSS = !EsVacio(patRegistroImssActual);

        // Contract keys that parse to 1 through 8, such as "01", need a registration. The derived
        // keys 09, 10 and 99 fall outside that range.
        if (!empTieneIMSS && int.TryParse(recTipoContratoActual, out var tipoContratoNumero) && tipoContratoNumero >= 1 && tipoContratoNumero <= 8)
        {
            res.Errores.Add($"El tipo de contrato '{recTipoContratoActual}' del empleado requiere registro patronal." );
        }
        if (recRegimenConImss && !empTieneIMSS)
        {
            res.Errores.Add("El tipo de régimen seleccionado requiere registro patronal y NSS válidos." );
        }
        // The fallbacks below apply only to the periodicity equal to FormaPago. Other
        // periodicities with an empty payment date or no paid days get errors instead.
        bool periodicidadOtra = string.Equals(perPeriodicidadActual, FormaPago, StringComparison.Ordinal);
        if (periodicidadOtra && EsVacio(per.Pago) && !EsVacio(per.Fin))
        {
            // Writes into the period row, so the fallback date is also used for FechaPago later.
            per.Pago = per.Fin;
            res.Advertencias.Add($"La fecha de pago del periodo está vacía; se usa la fecha final '{per.Fin}' del periodo.");
        }
        if (periodicidadOtra && (!per.DiasPagados.HasValue || per.DiasPagados <= 0))
        {
            // Zero, negative or missing paid days become 1, which FormatoDias writes as "1.00".
            per.DiasPagados = 1m;
            res.Advertencias.Add("Los días pagados del periodo están vacíos o son cero; se informa 1 día pagado.");
        }
        if (EsVacio(per.Pago)) res.Errores.Add("La fecha de pago del periodo está vacía. Capture la fecha de pago del periodo de nómina." );
        if (EsVacio(per.Inicio)) res.Errores.Add("La fecha inicial del periodo está vacía. Capture la fecha inicial del periodo de nómina." );
        if (EsVacio(per.Fin)) res.Errores.Add("La fecha final del periodo está vacía. Capture la fecha final del periodo de nómina." );
        if (per.DiasPagados == null || per.DiasPagados <= 0) res.Errores.Add("Los días pagados del periodo están vacíos o son cero. Capture el total de días pagados del empleado en el periodo." );
        // A rehire date takes precedence over the hire date as the start of the working relation.
        string recFechaInicioRelacionActual = !EsVacio(rec.FechaReingreso) ? rec.FechaReingreso : rec.FechaAlta;
        string? antigüedadSatActual = null;
        // The start date is parsed with the invariant culture; a blank or unparsable date leaves
        // seniority unset and the attribute is left out.
        if (!EsVacio(recFechaInicioRelacionActual) && DateTime.TryParse(recFechaInicioRelacionActual, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime fIni))
        {
            DateTime fechaFinActual;
            // Seniority ends at the period's final date, or today when that date cannot be parsed.
            DateTime dt = (DateTime.TryParse(per.Fin, CultureInfo.InvariantCulture, DateTimeStyles.None, out fechaFinActual)) ? fechaFinActual : DateTime.Today;
            if (fIni > dt) res.Errores.Add($"La fecha de inicio de la relación laboral del empleado '{recFechaInicioRelacionActual}' no puede ser posterior a la fecha final del periodo '{per.Fin}'.");
            // Seniority is whole weeks, floored and never negative. Dates 60 days apart give 60 /
            // 7 = 8.57, so "P8W".
            int num = Math.Max(0, (int)Math.Floor((dt - fIni).TotalDays / 7.0));
            antigüedadSatActual = "P" + num.ToString(CultureInfo.InvariantCulture) + "W";
        }
        // Period-level SBC and SDI override the employee file values when they are positive; a
        // zero or missing period value falls back to the file.
        decimal bip = (per.SbcPeriodo.GetValueOrDefault() > 0) ? per.SbcPeriodo.Value : rec.SbcFicha;
        decimal sdiIntegradoActual = (per.SdiPeriodo.GetValueOrDefault() > 0) ? per.SdiPeriodo.Value : rec.SueldoIntegrado;
        // These checks run only for IMSS-registered employees.
        if (empTieneIMSS)
        {
            if (EsVacio(rec.Nss)) res.Errores.Add("El NSS del empleado está vacío." );
            if (EsVacio(recFechaInicioRelacionActual)) res.Errores.Add("La fecha de inicio de la relación laboral del empleado está vacía." );
            if (EsVacio(patClaseRiesgoActual)) res.Errores.Add("La clase de riesgo del registro patronal está vacía pero el empleado es de régimen conIMSS." );
            if (sdiIntegradoActual <= 0) res.Errores.Add("El salario diario integrado IMSS (SDI) del empleado es cero.");
        }
        // TipoNomina is "E" for the periodicity equal to FormaPago and "O" for every other
        // periodicity.
        string tipoNominaActual = string.Equals(perPeriodicidadActual, FormaPago, StringComparison.Ordinal) ? "E" : "O";
        // Overtime detail is computed only when at least one perception is keyed "019", and the
        // amount split uses the sum of those perceptions.
        List<CfdiMovimientoFila> hePagoHorasExtra = perc.Where(m => Limpiar(m.ClaveSat) == "019").ToList();
        List<XElement> heNodos = new List<XElement>();

        if (hePagoHorasExtra.Count > 0)
        {
            heNodos = ConstruirHorasExtra(horasExtra, hePagoHorasExtra.Sum(m => m.Importe), res);

            // When no monitor rows are usable, no HorasExtra nodes are produced and an error is
            // recorded.
            if (heNodos.Count == 0) res.Errores.Add("Se generó HorasExtras (055) en SAT NOMINA, pero no existe información suficiente en Monitor para calcular días/horas ni PagoHorasExtra(062).");
        }

        // ========================================================================
        // PASO 5: Construcción del nodo <cfdi:Comprobante>
        // ========================================================================

        res.Advertencias.Add("El comprobante se genera sin sello ni certificado; debe timbrarse antes de entregarse al empleado.");
        // These two warnings are added on every call that gets this far.
        res.Advertencias.Add("Revise los importes del comprobante contra el recibo de nómina antes de timbrar.");
        XName compNombre = NsCfdi + "Comprobante";
        // Fecha is the local clock at build time, without a time zone. SubTotal and Total use the
        // rounded figures above, and LugarExpedicion is the issuer postal code.
        XElement xElement = new XElement(
            compNombre,
            new XAttribute(XNamespace.Xmlns + "cfdi", NsCfdi.NamespaceName),
            new XAttribute(XNamespace.Xmlns + "nomina12", NsNomina12.NamespaceName),
            new XAttribute(XNamespace.Xmlns + "xsi", NsXsi.NamespaceName),
            new XAttribute(NsXsi + "schemaLocation", "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd http://www.sat.gob.mx/nomina12 http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd"),
            new XAttribute("Version", "4.0"),
            new XAttribute("Fecha", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)),
            new XAttribute("FormaPago", FormaPago), new XAttribute("SubTotal", FormatoImporte(sub)), new XAttribute("Moneda", Moneda), new XAttribute("Total", FormatoImporte(tt)), new XAttribute("TipoDeComprobante", "N"), new XAttribute("Exportacion", Exportacion), new XAttribute("MetodoPago", MetodoPago), new XAttribute("LugarExpedicion", emiCpActual));

        // Descuento appears on the comprobante and on the single concept only when deductions
        // round to more than zero.
        if (tr > 0) xElement.SetAttributeValue("Descuento", FormatoImporte(tr));

        xElement.Add(new XElement(
            NsCfdi + "Emisor",
            new XAttribute("Rfc", emiRfcActual),
            new XAttribute("Nombre", emiNombreActual),
            new XAttribute("RegimenFiscal", emiRegimenActual)
        ));

        xElement.Add(new XElement(
            NsCfdi + "Receptor",
            new XAttribute("Rfc", recRfcActual),
            new XAttribute("Nombre", recNombreActual),
            new XAttribute("DomicilioFiscalReceptor", recCpActual),
            new XAttribute("RegimenFiscalReceptor", RegimenFiscalReceptor),
            new XAttribute("UsoCFDI", UsoCfdi)
        ));

        // The whole payroll is one concept of quantity one whose unit value and amount both equal
        // SubTotal.
        XElement xElement2 = new XElement(NsCfdi + "Concepto", new XAttribute("ClaveProdServ", ClaveProdServ), new XAttribute("Cantidad", "1"), new XAttribute("ClaveUnidad", ClaveUnidad), new XAttribute("Descripcion", DescripcionConceptoNomina), new XAttribute("ValorUnitario", FormatoImporte(sub)), new XAttribute("Importe", FormatoImporte(sub)));
        if (tr > 0) xElement2.SetAttributeValue("Descuento", FormatoImporte(tr));
        xElement2.SetAttributeValue("ObjetoImp", ObjetoImp);
        xElement.Add(new XElement(NsCfdi + "Conceptos", xElement2));
        XName nsNom12Nomina = NsNomina12 + "Nomina";
        // The array's last slot is filled on the next line. NumDiasPagados goes through
        // FormatoDias, and a missing value becomes "0.00".
        object[] content = new object[6] { new XAttribute("Version", "1.2"), new XAttribute("TipoNomina", tipoNominaActual), new XAttribute("FechaPago", Limpiar(per.Pago)), new XAttribute("FechaInicialPago", Limpiar(per.Inicio)), new XAttribute("FechaFinalPago", Limpiar(per.Fin)), null! };
        content[5] = new XAttribute("NumDiasPagados", FormatoDias(per.DiasPagados.GetValueOrDefault()));
        XElement xElement3 = new XElement(nsNom12Nomina, content);
        // Each total appears only when its list has at least one row, so an inserted zero subsidy
        // row still makes TotalOtrosPagos "0.00" appear.
        if (perc.Count > 0) xElement3.SetAttributeValue("TotalPercepciones", FormatoImporte(tp));
        if (ded.Count > 0) xElement3.SetAttributeValue("TotalDeducciones", FormatoImporte(td));
        if (other.Count > 0) xElement3.SetAttributeValue("TotalOtrosPagos", FormatoImporte(tot));

        // ========================================================================
        // PASO 6: Emisor y Receptor del complemento de nómina
        // ========================================================================
        XElement s = new XElement(NsNomina12 + "Emisor");
        // The complement's Emisor node is added only when it carries a CURP or a registration, so
        // it is never empty.
        if (emiRfcPersonaFisica && emiCurpActual.Length == 18) s.SetAttributeValue("Curp", emiCurpActual);
        if (empTieneIMSS) s.SetAttributeValue("RegistroPatronal", patRegistroImssActual);
        if (s.HasAttributes) xElement3.Add(s);

        // The employee CURP is always written, even when it failed validation.
        XElement receptorNomina = new XElement(
            NsNomina12 + "Receptor",
            new XAttribute("Curp", recCurpActual)
        );
        // Social security number, start date and seniority are written only for IMSS-registered
        // employees, and each only when present.
        if (empTieneIMSS)
        {
            if (!EsVacio(rec.Nss)) receptorNomina.SetAttributeValue("NumSeguridadSocial", Limpiar(rec.Nss));
            if (!EsVacio(recFechaInicioRelacionActual)) receptorNomina.SetAttributeValue("FechaInicioRelLaboral", Limpiar(recFechaInicioRelacionActual));
            if (!EsVacio(antigüedadSatActual)) receptorNomina.SetAttributeValue("Antigüedad", antigüedadSatActual);
        }

        // Contract, regime, employee number, periodicity and state code are always written,
        // whether blank or not.
        receptorNomina.SetAttributeValue("TipoContrato", recTipoContratoActual);
        receptorNomina.SetAttributeValue("TipoRegimen", recTipoRegimenActual);
        receptorNomina.SetAttributeValue("NumEmpleado", Limpiar(rec.Codigo));
        if (!EsVacio(rec.Departamento)) receptorNomina.SetAttributeValue("Departamento", Limpiar(rec.Departamento));
        if (!EsVacio(rec.Puesto)) receptorNomina.SetAttributeValue("Puesto", Limpiar(rec.Puesto));
        if (empTieneIMSS && !EsVacio(patClaseRiesgoActual)) receptorNomina.SetAttributeValue("RiesgoPuesto", patClaseRiesgoActual);
        receptorNomina.SetAttributeValue("PeriodicidadPago", perPeriodicidadActual);
        if (!EsVacio(rec.Clabe)) receptorNomina.SetAttributeValue("CuentaBancaria", Limpiar(rec.Clabe));
        // SalarioBaseCotApor is written whenever it is positive, with or without IMSS;
        // SalarioDiarioIntegrado needs both IMSS and a positive amount.
        if (bip > 0) receptorNomina.SetAttributeValue("SalarioBaseCotApor", FormatoImporte(bip));
        if (empTieneIMSS && sdiIntegradoActual > 0) receptorNomina.SetAttributeValue("SalarioDiarioIntegrado", FormatoImporte(sdiIntegradoActual));
        receptorNomina.SetAttributeValue("ClaveEntFed", patEntidadFederativaActual);
        xElement3.Add(receptorNomina);

        // ========================================================================
        // PASO 7: Percepciones, deducciones y otros pagos
        // ========================================================================
        if (perc.Count > 0)
        {
            // TotalSueldos leaves out separation and retirement amounts; the taxed and exempt
            // totals are the unrounded sums, formatted here.
            XElement percepciones = new XElement(NsNomina12 + "Percepciones", new XAttribute("TotalSueldos", FormatoImporte(totalSueldos)));
            if (separacion != 0) percepciones.SetAttributeValue("TotalSeparacionIndemnizacion", FormatoImporte(separacion));
            if (jubilacion != 0) percepciones.SetAttributeValue("TotalJubilacionPensionRetiro", FormatoImporte(jubilacion));
            percepciones.SetAttributeValue("TotalGravado", FormatoImporte(tg));
            percepciones.SetAttributeValue("TotalExento", FormatoImporte(te));
            foreach (var m in perc)
            {
                XElement percepcion = new XElement(NsNomina12 + "Percepcion",
                    new XAttribute("TipoPercepcion", Limpiar(m.ClaveSat)),
                    new XAttribute("Clave", ClaveMovimiento(m)),
                    new XAttribute("Concepto", TextoConcepto(m.Descripcion)),
                    new XAttribute("ImporteGravado", FormatoImporte(m.Gravado)),
                    new XAttribute("ImporteExento", FormatoImporte(m.Exento)));
                // The overtime nodes go under the 019 perception only when it is the only one.
                // With several, none of them gets the nodes and an error is recorded after the
                // loop.
                if (Limpiar(m.ClaveSat) == "019" && hePagoHorasExtra.Count == 1)
                {
                    foreach (XElement nodo in heNodos)
                    {
                        percepcion.Add(nodo);
                    }
                }
                percepciones.Add(percepcion);
            }
            if (hePagoHorasExtra.Count > 1)
            {
                res.Errores.Add("Hay más de una percepción de horas extra (019); el detalle de horas extra solo se agrega cuando existe una.");
            }
            xElement3.Add(percepciones);
        }

        if (ded.Count > 0)
        {
            XElement deducciones = new XElement(NsNomina12 + "Deducciones");
            // TotalOtrasDeducciones appears when any deduction is not "002", and
            // TotalImpuestosRetenidos when any is, so a list of taxes only carries just the
            // latter.
            if (ded.Any(m => Limpiar(m.ClaveSat) != "002"))
            {
                deducciones.SetAttributeValue("TotalOtrasDeducciones", FormatoImporte(otrasDeducciones));
            }
            if (ded.Any(m => Limpiar(m.ClaveSat) == "002"))
            {
                deducciones.SetAttributeValue("TotalImpuestosRetenidos", FormatoImporte(isrRetenido));
            }
            foreach (var m in ded)
            {
                deducciones.Add(new XElement(NsNomina12 + "Deduccion",
                    new XAttribute("TipoDeduccion", Limpiar(m.ClaveSat)),
                    new XAttribute("Clave", ClaveMovimiento(m)),
                    new XAttribute("Concepto", TextoConcepto(m.Descripcion)),
                    new XAttribute("Importe", FormatoImporte(m.Importe))));
            }
            xElement3.Add(deducciones);
        }

        if (other.Count > 0)
        {
            XElement otrosPagosNodo = new XElement(NsNomina12 + "OtrosPagos");
            bool subsidioAgregado = false;
            foreach (var m in other)
            {
                // Other payments already hold absolute amounts; the inserted subsidy row prints
                // "0.00".
                XElement otroPago = new XElement(NsNomina12 + "OtroPago",
                    new XAttribute("TipoOtroPago", Limpiar(m.ClaveSat)),
                    new XAttribute("Clave", ClaveMovimiento(m)),
                    new XAttribute("Concepto", TextoConcepto(m.Descripcion)),
                    new XAttribute("Importe", FormatoImporte(m.Importe)));
                // Only the first "002" payment gets the SubsidioAlEmpleo child with the computed
                // SubsidioCausado. Each further one records an error but is still written.
                if (Limpiar(m.ClaveSat) == "002" && !subsidioAgregado)
                {
                    otroPago.Add(new XElement(NsNomina12 + "SubsidioAlEmpleo", new XAttribute("SubsidioCausado", FormatoImporte(subsidioCausado))));
                    subsidioAgregado = true;
                }
                else if (Limpiar(m.ClaveSat) == "002")
                {
                    res.Errores.Add("Hay más de un otro pago de subsidio para el empleo (002); el subsidio causado solo se informa una vez.");
                }
                otrosPagosNodo.Add(otroPago);
            }
            xElement3.Add(otrosPagosNodo);
        }

        // The payroll complement is appended last, after the concepts, inside cfdi:Complemento.
        xElement.Add(new XElement(NsCfdi + "Complemento", xElement3));
        XDocument xDocument = new XDocument(new XDeclaration("1.0", "UTF-8", null), xElement);
        // XDocument.ToString leaves out the declaration, so it is prepended by hand with a CRLF;
        // the body keeps its indentation.
        res.Xml = xDocument.Declaration!.ToString() + "\r\n" + xDocument.ToString(SaveOptions.None);
        return res;
    }

    /// <summary>
    /// Builds the name from first name and both surnames, skipping blank parts, so "A", "" and "B"
    /// give "A B". When all three are blank it falls back to the full name column.
    /// </summary>
    private static string NombreReceptor(CfdiReceptorFila r)
    {
        string text = " ";
        string?[] obj = new string?[3] { r.NombrePila, r.ApellidoPaterno, r.ApellidoMaterno };
        string a = string.Join(text, from s in obj.Select(Limpiar)
                                     where s.Length > 0
                                     select s);
        // The text NON GRATA is replaced by a space, the result is trimmed, and it is upper-cased
        // with Mexican Spanish culture rules.
        return ((a.Length > 0) ? a : Limpiar(r.Nombre)).Replace("NON GRATA", text).Trim().ToUpper(new CultureInfo("es-MX"));
    }

    /// <summary>
    /// Rounds to three decimals and prints two when the result is whole, else three: 15 gives
    /// "15.00", 7.5 gives "7.500" and 7.12345 gives "7.123".
    /// </summary>
    private static string FormatoDias(decimal dias)
    {
        var d3 = Math.Round(dias, 3, MidpointRounding.AwayFromZero);
        if (d3 == Math.Truncate(d3))
        {
            return d3.ToString("F2", CultureInfo.InvariantCulture);
        }
        return d3.ToString("F3", CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// Blank descriptions become "Sin descripción". Longer ones are cut to their first 32
    /// characters without a second trim, so the cut value can end in a space.
    /// </summary>
    private static string TextoConcepto(string? descripcion)
    {
        string a = Limpiar(descripcion);
        if (a.Length == 0)
        {
            a = "Sin descripción";
        }
        if (a.Length > LongitudMaximaConcepto)
        {
            return a.Substring(0, LongitudMaximaConcepto);
        }
        return a;
    }

    /// <summary>
    /// Splits the overtime perception amount across overtime types in proportion to hours times a
    /// per-type weight. It returns one HorasExtra node per type with positive hours and at least
    /// one date, or an empty list when none qualify.
    /// </summary>
    private static List<XElement> ConstruirHorasExtra(List<CfdiHoraExtraFila> inc, decimal importePercepcion, CfdiNominaResultado res)
    {
        // Groups by trimmed, upper-cased type, so " 01" and "01" fall into one group.
        var groups = inc
            .GroupBy(i => Limpiar(i.Tipo).ToUpperInvariant())
            .ToList();

        // Grupos válidos: (claveSat, factor, dias, horas)
        var validGroups = new List<(string claveSat, int factor, int dias, decimal horasDecimales)>();

        foreach (var g in groups)
        {
            string claveSat;
            int factor;
            // Type "01" maps to TipoHoras "03" with weight 1, "99" maps to "02" with weight 3, and
            // every other type maps to "01" with weight 2.
            if (string.Equals(g.Key, "01", StringComparison.Ordinal))
            {
                claveSat = "03";
                factor = 1;
            }
            else if (string.Equals(g.Key, "99", StringComparison.Ordinal))
            {
                claveSat = "02";
                factor = 3;
            }
            else
            {
                claveSat = "01";
                factor = 2;
            }

            // Each row's hours are rounded to eight decimals and summed; days are the distinct
            // calendar dates in the group.
            decimal totalHoras = g.Sum(i => Math.Round(i.Valor, 8));
            int dias = g.Select(i => i.Fecha.Date).Distinct().Count();

            if (totalHoras > 0 && dias > 0)
            {
                validGroups.Add((claveSat, factor, dias, totalHoras));
            }
        }

        var nodos = new List<XElement>();
        if (validGroups.Count == 0)
        {
            return nodos;
        }

        // Denominador para prorrata: suma(horasGrupo * factorGrupo)
        decimal denominador = validGroups.Sum(g => g.horasDecimales * g.factor);

        // The denominator cannot be zero here, since every kept group has positive hours and a
        // positive weight. Take an amount of 1000 with type "01" at 4 hours and weight 1, and
        // another type at 6 hours and weight 2: the denominator is 4 + 12 = 16, and the first
        // group gets 1000 × 4 / 16 = 250.00.
        decimal sumaImportesEmitidos = 0m;

        for (int i = 0; i < validGroups.Count; i++)
        {
            var grupo = validGroups[i];
            decimal importeCalculado;

            // The last group takes the remainder, 1000 - 250 = 750 in the example. The parts
            // therefore add up to the perception amount exactly, and any rounding difference lands
            // on this group.
            if (i == validGroups.Count - 1)
            {
                // Último grupo: recibe el remanente para que cuadre el total
                importeCalculado = importePercepcion - sumaImportesEmitidos;
            }
            else
            {
                importeCalculado = Math.Round(importePercepcion * (grupo.horasDecimales * grupo.factor) / denominador, 2, MidpointRounding.AwayFromZero);
            }

            sumaImportesEmitidos += importeCalculado;

            // Hours are written as whole numbers, rounded half away from zero with a minimum of 1:
            // 4.5 gives 5 and 0.3 gives 1. The amount split still uses the unrounded hours.
            int horasEmitidas = Math.Max(1, (int)Math.Round(
                grupo.horasDecimales,
                0,
                MidpointRounding.AwayFromZero
            ));

            nodos.Add(new XElement(
                NsNomina12 + "HorasExtra",
                new XAttribute("Dias", grupo.dias.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("TipoHoras", grupo.claveSat),
                new XAttribute("HorasExtra", horasEmitidas.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("ImportePagado", FormatoImporte(importeCalculado))
            ));
        }

        return nodos;
    }

    /// <summary>
    /// Builds the Clave attribute from the internal type and the number, padded to at least two
    /// digits: P and 5 give "P05", D and 123 give "D123", and a blank type gives "X05".
    /// </summary>
    private static string ClaveMovimiento(CfdiMovimientoFila m)
    {
        string a = Limpiar(m.TipoInterno);
        return (a.Length != 0 ? a : "X") + m.Numero.ToString("D2", CultureInfo.InvariantCulture);
    }
}
