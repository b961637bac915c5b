/*
 * Holds the shared pieces of the prenómina engine: SQL helpers that clear and write nomina.CalcDet
 * rows on a caller-supplied connection and transaction, date helpers that clip an employee's hire
 * and termination dates to the period and count working and calendar days, and a capped warning
 * list shared with the caller. ContextoFormula answers the GRUPO and DATO functions for the
 * formula evaluator from dictionaries filled before evaluation, and treats any other name as
 * unresolved. CalculoPeriodo holds one period's catalogs, incidents and per-employee totals, and
 * declares the loading, precalculation and execution steps that use them.
 */
using Microsoft.Data.SqlClient;
using System.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using QuareNo.Motor.Fiscal;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Motor de prenómina. Calcula UNA vez los valores fiscales de prenómina (ISR, IMSS, INFONAVIT,
/// tiempo extra, ausencias) y los deja en nomina.CalcDet.
/// </summary>
public sealed partial class MotorPrenomina
{
    private readonly INominaCompanyContext _tenant;
    private readonly NominaSchemaProvisioner _provisioner;
    /// <summary>
    /// Supplied by the caller and kept by reference, so every warning added here is visible in the
    /// caller's list.
    /// </summary>
    private readonly List<string> _avisos;
    #region funciones internas del puerto

    /// <summary>
    /// DELETE filtrando por periodo.
    /// </summary>
    private async Task BorrarCalcAsync(SqlConnection db, SqlTransaction? tx, int idPeriodo, int mes, int ejercicio)
    {
        // Removes every CalcDet row of the period, so a recalculation never leaves stale rows behind.
        await using var cmd = NominaScripts.Cmd(db, @"DELETE FROM nomina.CalcDet WHERE IdPeriodo = @P;", tx);
        cmd.Parameters.Add("@P", SqlDbType.Int).Value = idPeriodo;
        cmd.Parameters.Add("@M", SqlDbType.SmallInt).Value = mes;
        cmd.Parameters.Add("@E", SqlDbType.SmallInt).Value = ejercicio;
        await cmd.ExecuteNonQueryAsync();
    }

    /// <summary>Insert a CalcDet (5 columnas).</summary>
    private static async Task InsertarDetAsync(SqlConnection db, SqlTransaction tx, int per, int emp, int idc, decimal imp, decimal grav)
    {
        // Unlike the delete, this always runs inside a non-null transaction.
        await using var cmd = NominaScripts.Cmd(db, @"
INSERT INTO nomina.CalcDet (IdPeriodo, IdEmpleado, IdConcepto, Importe, Gravado)
VALUES (@P, @E, @C, @I, @G);", tx);
        cmd.Parameters.Add("@P", SqlDbType.Int).Value = per;
        cmd.Parameters.Add("@E", SqlDbType.Int).Value = emp;
        cmd.Parameters.Add("@C", SqlDbType.Int).Value = idc;
        // Importe and Gravado are sent as money, so amounts past smallmoney's ±214,748.36 still fit.
        cmd.Parameters.Add("@I", SqlDbType.Money).Value = imp;
        cmd.Parameters.Add("@G", SqlDbType.Money).Value = grav;
        await cmd.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Rango efectivo del empleado dentro del periodo: la alta recorre el inicio y la baja recorta el fin.
    /// </summary>
    private static (DateTime Inicio, DateTime Fin) RangoEfectivo(DateTime? alta, DateTime? baja, DateTime perIni, DateTime perFin)
    {
        // A hire date after the period start moves the start; a hire date on or before it leaves
        // the start at perIni. For a period from the 1st to the 15th with a hire date on the 5th,
        // the start becomes the 5th.
        DateTime inicio = alta.HasValue && alta.Value.Date > perIni ? alta.Value.Date : perIni;
        // The end is clipped only by a termination date in [perIni, perFin) whose year is after
        // 1900; a termination on perFin itself, before perIni, or in 1900 or earlier leaves fin at
        // perFin. A termination on the 10th of that same period ends the range on the 10th.
        DateTime fin = baja.HasValue && baja.Value.Year > 1900 && baja.Value.Date >= perIni && baja.Value.Date < perFin
            ? baja.Value.Date
            : perFin;
        return (inicio, fin);
    }

    /// <summary>Convierte horas en formato H.MM (minutos como centésimas) a horas decimales.</summary>
    internal static decimal HorasMinutosADecimal(decimal hmm)
    {
        decimal horas = decimal.Truncate(hmm);
        // The fraction is read as minutes: 2.30 gives 2 + 30/60 = 2.5. decimal.Truncate goes
        // toward zero, so -1.30 gives -1.5. Math.Round uses banker's rounding, so 1.305 becomes
        // 30.5, which rounds to 30 minutes.
        return horas + Math.Round((hmm - horas) * 100) / 60;
    }

    /// <summary>
    /// Cuenta los días laborables y naturales del rango efectivo del empleado. Por omisión sábado y domingo son descanso.
    /// </summary>
    private static (decimal Laborables, decimal Naturales) ContarDias(DateTime? alta, DateTime? baja, DateTime perIni, DateTime perFin, Func<DateTime, bool>? esDescanso = null)
    {
        // Callers can pass their own rest-day rule. CalculoPeriodo.EsDescanso is one such rule,
        // based on positions within the period week.
        esDescanso ??= d => d.DayOfWeek == DayOfWeek.Saturday || d.DayOfWeek == DayOfWeek.Sunday;
        var (inicio, fin) = RangoEfectivo(alta, baja, perIni, perFin);
        decimal laborables = 0;
        decimal naturales = 0;
        // Both ends are counted. A Monday-to-Sunday range gives 7 calendar and 5 working days by
        // default. If a hire date after perFin puts inicio past fin, the loop never runs and both
        // counts are 0.
        for (var d = inicio; d <= fin; d = d.AddDays(1))
        {
            naturales++;
            if (!esDescanso(d)) laborables++;
        }
        return (laborables, naturales);
    }

    #endregion

    /// <summary>
    /// The references are stored exactly as given; nothing is checked or copied.
    /// </summary>
    public MotorPrenomina(INominaCompanyContext tenant, NominaSchemaProvisioner provisioner, List<string> avisos)
    {
        _tenant = tenant;
        _provisioner = provisioner;
        _avisos = avisos;
    }

    /// <summary>Registra un aviso sin duplicados y con un máximo de entradas.</summary>
    private void AgregarAviso(string concepto, string? pendiente)
    {
        // A null pendiente becomes "sin detalle", so ("ISR", null) yields "ISR: sin detalle.".
        string aviso = concepto + ": " + (pendiente ?? "sin detalle") + ".";
        // Exact duplicates are dropped, and once the shared list holds 100 entries, any further
        // warning is discarded silently.
        if (!_avisos.Contains(aviso) && _avisos.Count < 100)
        {
            _avisos.Add(aviso);
        }
    }

    public partial Task<(int, int, decimal, decimal, List<(string, string, string)>)> CalcularAsync(SqlConnection db, int idPeriodo, bool aplicarAusencias = false);

    private partial Task PersistirCalcDetAsync(SqlConnection db, SqlTransaction tx, int idPeriodo, decimal uma, decimal dias, Dictionary<int, (decimal, decimal)> baseE, Dictionary<int, decimal>? smgEmp = null, decimal smgDefault = 0m);

    /// <summary>
    /// Contexto de evaluación de fórmulas: suma columnas de los conceptos de un grupo y resuelve datos por id.
    /// Todo nombre no reconocido se marca como no resuelto.
    /// </summary>
    private sealed class ContextoFormula : IFormulaContext
    {
        /// <summary>
        /// Grupos and Valores start as null and must be assigned before a GRUPO call is evaluated.
        /// Datos may stay null, and DATO then returns 0.
        /// </summary>
        public Dictionary<int, List<(int IdConcepto, char Columna)>> Grupos = null!;
        public Dictionary<int, decimal[]> Valores = null!;
        public Dictionary<int, decimal>? Datos;
        public bool HayNoResueltos;
        public string? PrimerNoResuelto;

        /// <summary>
        /// No variables are ever resolved here: each one evaluates to 0, raises HayNoResueltos, and
        /// only the first name seen is kept in PrimerNoResuelto.
        /// </summary>
        public decimal ResolveVar(string name)
        {
            HayNoResueltos = true;
            PrimerNoResuelto ??= name;
            return 0m;
        }

        public bool TryFunc(string name, decimal[] args, out decimal result)
        {
            result = 0m;
            if (args.Length >= 1 && string.Equals(name, "GRUPO", StringComparison.OrdinalIgnoreCase))
            {
                // The argument is cast to int, which truncates, so GRUPO(3.9) reads group 3.
                int grupo = (int)args[0];
                if (Grupos.TryGetValue(grupo, out var miembros))
                {
                    foreach (var (idConcepto, columna) in miembros)
                    {
                        if (Valores.TryGetValue(idConcepto, out var valores))
                        {
                            // Columns A–D map to indexes 1–4, and any other letter falls to index
                            // 5, so index 0 of a value array is never summed here. A group member
                            // without an entry in Valores adds nothing.
                            result += columna switch
                            {
                                'A' => valores[1],
                                'B' => valores[2],
                                'C' => valores[3],
                                'D' => valores[4],
                                _ => valores[5],
                            };
                        }
                    }
                }
                // True is returned even for an unknown group, whose result is simply 0.
                return true;
            }
            if (args.Length >= 1 && string.Equals(name, "DATO", StringComparison.OrdinalIgnoreCase))
            {
                int id = (int)args[0];
                if (Datos != null)
                {
                    // An unknown id leaves result at 0, because TryGetValue sets the default on a
                    // miss.
                    Datos.TryGetValue(id, out result);
                }
                return true;
            }
            // Any other function, or GRUPO and DATO called with no arguments, returns 0 with
            // success, but is recorded as unresolved with "()" appended to its name.
            HayNoResueltos = true;
            PrimerNoResuelto ??= name + "()";
            return true;
        }
    }

    /// <summary>Estado del cálculo de un periodo: catálogos, incidencias y acumulados por empleado.</summary>
    private sealed partial class CalculoPeriodo
    {
        private const decimal DiasSemana = 7m;
        private const decimal HorasJornada = 8m;

        private readonly MotorPrenomina _motor;
        private readonly SqlConnection _db;
        private readonly int _idPeriodo;
        private readonly bool _aplicarAusencias;
        private int _ejercicio;
        private int _mes;
        private int _idTipoPeriodo;
        private int _diasPago;
        private int _numeroPeriodo;
        private DateTime _fechaIni;
        private DateTime _fechaFin;
        private decimal _uma;
        private decimal _diasPeriodo;
        private IsrCalculator _isr = null!;
        private ImssCalculator _imss = null!;
        private TasasImss _tasas = null!;
        private decimal _topeSbc;
        private decimal _factorIntegracion;
        private decimal _smgDefault;
        private bool _premiosIntegranSbc;
        private int _idConceptoIsr;
        private int _idConceptoImss;
        private InfonavitCalculator _infonavit = null!;
        private int _idConceptoInfonavit;
        private decimal _factorInfonavit;
        private int _empleadosCalculados;
        private int _conceptosEscritos;
        private decimal _totalPercepciones;
        private decimal _totalDeducciones;
        /// <summary>
        /// Internal so the owning engine can read the pending items directly; the tuple matches the
        /// list returned by EjecutarAsync.
        /// </summary>
        internal readonly List<(string, string, string)> Pendientes = new();
        /// <summary>
        /// Holds day positions 1 to 7 counted from the period's first day, not DayOfWeek values.
        /// </summary>
        private HashSet<int> _diasDescanso = new();
        private Dictionary<int, decimal> _sdPorEmpleado = new();
        private Dictionary<int, decimal> _smgPorEmpleado = new();
        private HashSet<int> _empleadosSinIsr = new();
        private HashSet<int> _empleadosSinImss = new();
        private Dictionary<(string, int), int> _conceptos = new();
        private Dictionary<int, (decimal, decimal)> _salarios = new();
        private Dictionary<int, (DateTime?, DateTime?)> _altaBaja = new();
        private Dictionary<int, (string, string, string)> _datosEmpleado = new();
        private Dictionary<int, (decimal, decimal, decimal, decimal, decimal)> _acumulados = new();
        private Dictionary<int, HashSet<DateTime>> _faltas = new();
        private Dictionary<int, HashSet<DateTime>> _incapacidades = new();
        private Dictionary<int, HashSet<DateTime>> _vacaciones = new();
        private Dictionary<int, HashSet<DateTime>> _permisos = new();
        private Dictionary<int, decimal> _diasFalta = new();
        private Dictionary<int, decimal> _diasIncapacidad = new();
        private Dictionary<int, List<IncidenciaHoraExtra>> _horasExtra = new();
        private Dictionary<int, List<(int, decimal)>> _percepciones = new();
        private Dictionary<int, List<(int, decimal)>> _deducciones = new();
        private Dictionary<int, decimal> _gravadoIsr = new();
        private Dictionary<int, decimal> _isrRetenido = new();
        private HashSet<int> _conPremioAsistencia = new();
        private HashSet<int> _conPremioPuntualidad = new();
        private Dictionary<int, (decimal, decimal)> _premiosImss = new();
        private Dictionary<int, decimal> _fonacot = new();
        private Dictionary<(string, int), (int, decimal)> _conceptosSinMapeo = new();
        private Dictionary<int, (ImssResult, decimal)> _resultadosImss = new();
        private Dictionary<int, (decimal, decimal, decimal, decimal, decimal, decimal)> _resumenDias = new();

        internal CalculoPeriodo(MotorPrenomina motor, SqlConnection db, int idPeriodo, bool aplicarAusencias)
        {
            _motor = motor;
            _db = db;
            _idPeriodo = idPeriodo;
            _aplicarAusencias = aplicarAusencias;
        }

        /// <summary>Indica si el día cae en uno de los días de descanso de la semana del periodo (1..7 desde el inicio).</summary>
        private bool EsDescanso(DateTime d)
        {
            // Adding 7 and taking the remainder again keeps dates before _fechaIni in range. If
            // _fechaIni is a Monday, that Monday is position 1, the next Sunday is position 7, and
            // the Sunday before the period gives -1 → 6 → position 7 as well.
            return _diasDescanso.Contains(((int)(d.Date - _fechaIni).TotalDays % 7 + 7) % 7 + 1);
        }

        private decimal SmgEmpleado(int idEmp)
        {
            // Employees without their own minimum-wage entry fall back to _smgDefault.
            return _smgPorEmpleado.TryGetValue(idEmp, out var smg) ? smg : _smgDefault;
        }

        private static DateTime InicioBimestre(DateTime d)
        {
            // Two-month blocks start on odd months: 17 April gives 1 March, and 20 January gives 1
            // January.
            return new DateTime(d.Year, d.Month % 2 == 1 ? d.Month : d.Month - 1, 1);
        }

        internal partial Task<bool> CargarAsync();

        internal partial Task CargarCatalogosAsync();

        internal partial Task CargarEmpleadosAsync();

        internal partial Task CargarIncidenciasAsync();

        internal partial Task PrecalcularAsync();

        internal partial Task<(int, int, decimal, decimal, List<(string, string, string)>)> EjecutarAsync();

        private partial Task GuardarSalariosAsync(SqlTransaction tx, int id, decimal sd, decimal sbc);

        internal static bool EsFormulaGrupo(string f)
        {
            // This is a substring test that ignores case, so any formula text containing "grupo"
            // anywhere counts as a group formula.
            return f.Contains("GRUPO", StringComparison.OrdinalIgnoreCase);
        }

        internal static void AgregarFecha(Dictionary<int, HashSet<DateTime>> d, int e, DateTime f)
        {
            // The set for an employee is created on their first date; repeated dates collapse into
            // one entry.
            if (!d.TryGetValue(e, out var fechas))
            {
                fechas = new HashSet<DateTime>();
                d[e] = fechas;
            }
            fechas.Add(f);
        }

        internal static string FormatearSinMapeo(KeyValuePair<(string, int), (int, decimal)> kv)
        {
            // The key's text and number are joined with no separator, and the amount uses the
            // current culture. Key ("P", 12) with value (3, 1500.5) prints "P12 (3 mov.,
            // 1,500.50)" under en-US.
            return $"{kv.Key.Item1}{kv.Key.Item2} ({kv.Value.Item1} mov., {kv.Value.Item2:N2})";
        }
    }
}
