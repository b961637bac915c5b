/*
 * What ContextoCalculo.CalcularEmpleadoAsync (MotorPrenomina.CalculoEmpleado.cs) reads and no piece declares,
 * written from that method: the run's connection, period and dates, the per-employee lookups it
 * reads and the state it fills, 003's calculators (ISR, IMSS, overtime, Infonavit) and the writes
 * of each line, joined to MotorPrenominaDatos (InsertarCalculadoAsync, InsertarHorasExtraAsync).
 * A line is written through the concept catalogue (type, number); the concepts the method names
 * are 003's CFDI numbers where 003 has them (ConceptoCfdi); the subsidy, retained-ISR and
 * net-adjustment numbers are not in the source (0: not in the catalogue, so not written).
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.Data.SqlClient;
using QuareNo.Motor.Fiscal;
using QuareNo.Motor.Modelo;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed partial class ContextoCalculo
    {
        /// <summary>
        /// Type codes that form the first half of the (tipo, número) key RegistrarAsync looks up in
        /// IdsConcepto.
        /// </summary>
        private const string TipoPercepcion = "P";
        private const string TipoDeduccion = "D";
        private const string TipoNeto = "N";
        private const string MensajeSinSalario = "sin salario diario";
        /// <summary>
        /// These numbers are the ConceptoCfdi enum values, so a line is found in the catalogue only
        /// when its entry carries that same number under the matching type code.
        /// </summary>
        private const int ConceptoIsr = (int)ConceptoCfdi.ISR;
        private const int ConceptoTotalImss = (int)ConceptoCfdi.CuotasIMSS;
        private const int ConceptoTotalInfonavit = (int)ConceptoCfdi.InfonavitFactor;
        private const int ConceptoOtrosDescuentos = (int)ConceptoCfdi.OtrasDeducciones;
        /// <summary>
        /// With number 0, a line is written only if IdsConcepto has a (tipo, 0) entry; otherwise
        /// any nonzero amount for these concepts ends up as a warning in Avisos.
        /// </summary>
        private const int ConceptoSubsidio = 0;
        private const int ConceptoIsrRetenido = 0;
        private const int ConceptoAjusteNeto = 0;

        /// <summary>
        /// Null-forgiving default: the initializer must set the connection, because RegistrarAsync
        /// and the insert helpers use it without a null check.
        /// </summary>
        internal SqlConnection Conexion { get; init; } = null!;
        internal int NominaId { get; init; }
        internal DateTime Desde { get; init; }
        internal DateTime Hasta { get; init; }
        internal decimal Uma { get; init; }
        /// <summary>
        /// Defaults used when the initializer leaves them out: 25 for the cap, 1 for the factor and
        /// 6 for the divisor.
        /// </summary>
        internal decimal TopeUmasSbc { get; init; } = 25m;
        internal decimal SalarioMinimo { get; init; }
        internal decimal FactorSeptimo { get; init; } = 1m;
        internal decimal DivisorSeptimo { get; init; } = 6m;
        internal bool ManejaHoras { get; init; }
        internal bool AplicaIsrSalarioMinimo { get; init; }
        internal int ModoAusentismoInfonavit { get; init; }
        internal decimal CuotaFija { get; init; }
        /// <summary>
        /// CalculadorIsr and ParametrosImss have no usable default and must be set; the IMSS and
        /// Infonavit calculators start as new instances when not supplied.
        /// </summary>
        internal IsrCalculator CalculadorIsr { get; init; } = null!;
        internal ImssCalculator CalculadorImss { get; init; } = new();
        internal InfonavitCalculator CalculadorInfonavit { get; init; } = new();
        internal TasasImss ParametrosImss { get; init; } = null!;
        internal decimal PrimaRiesgo { get; init; }
        /// <summary>
        /// Per-employee override of PrimaRiesgo; DatosImssEmpleado falls back to the company value
        /// for ids not present here.
        /// </summary>
        internal Dictionary<int, decimal> PrimaRiesgoPorEmpleado { get; } = new();

        /// <summary>
        /// Per-employee text triple keyed by employee id; RegistrarAsync puts Item1 and Item2 into
        /// its warnings.
        /// </summary>
        internal Dictionary<int, (string, string, string)> DatosEmpleado { get; } = new();
        internal Dictionary<int, (decimal, decimal, decimal, decimal, decimal)> AusentismoEmpleado { get; } = new();
        internal Dictionary<int, (DateTime?, DateTime?)> FechasEmpleado { get; } = new();
        internal Dictionary<int, HashSet<DateTime>> Faltas { get; } = new();
        internal Dictionary<int, HashSet<DateTime>> Incapacidades { get; } = new();
        internal Dictionary<int, HashSet<DateTime>> PermisosSinGoce { get; } = new();
        internal Dictionary<int, HashSet<DateTime>> IncapacidadesPorHoras { get; } = new();
        internal Dictionary<int, decimal> JornadaHoras { get; } = new();
        internal Dictionary<int, decimal> HorasFaltantes { get; } = new();
        internal Dictionary<int, List<IncidenciaHoraExtra>> HorasExtra { get; } = new();
        internal Dictionary<int, decimal> SalarioMinimoPorEmpleado { get; } = new();
        internal Dictionary<int, (decimal, decimal)> PercepcionesAdicionales { get; } = new();
        internal Dictionary<int, decimal> DeduccionesPrevias { get; } = new();
        /// <summary>
        /// Values are nullable, so an employee can have an entry whose list is null, which is not
        /// the same as having no entry.
        /// </summary>
        internal Dictionary<int, List<(int, decimal)>?> DeduccionesSinSueldo { get; } = new();
        internal Dictionary<int, List<(int, decimal)>?> DescuentosEmpleado { get; } = new();
        internal Dictionary<int, decimal> OtrosDescuentos { get; } = new();
        internal Dictionary<int, decimal> CreditoInfonavit { get; } = new();
        internal HashSet<int> EmpleadosCuotaFija { get; } = new();
        internal HashSet<int> EmpleadosExentosCuotaFija { get; } = new();
        /// <summary>
        /// Maps (type code, concept number) to the catalogue id; it must be filled before
        /// RegistrarAsync, or every nonzero amount becomes a warning instead of a written line.
        /// </summary>
        internal Dictionary<(string, int), int> IdsConcepto { get; } = new();

        /// <summary>
        /// Warning triples: the two employee fields taken from DatosEmpleado, then the message.
        /// </summary>
        internal List<(string, string, string)> Avisos { get; } = new();
        internal Dictionary<int, (decimal, decimal, decimal, decimal, decimal, decimal)> DiasEmpleado { get; } = new();
        internal Dictionary<int, (ImssResult, decimal)> ResultadosImss { get; } = new();
        internal HashSet<int> EmpleadosSalarioMinimo { get; } = new();
        /// <summary>
        /// Counters and totals have private setters, so only code in this class can change them.
        /// </summary>
        internal int EmpleadosConIncidencias { get; private set; }
        internal int EmpleadosProcesados { get; private set; }
        internal decimal TotalSueldos { get; private set; }
        internal decimal TotalNeto { get; private set; }

        private static class CalculadorHorasExtra
        {
            /// <summary>
            /// Thin forwarder that passes every argument unchanged to
            /// HorasExtraCalculator.Calcular.
            /// </summary>
            internal static ResultadoHorasExtra Calcular(IEnumerable<IncidenciaHoraExtra> incidencias, decimal sd, decimal jornada, decimal smg, decimal uma, decimal semanas) =>
                HorasExtraCalculator.Calcular(incidencias, sd, jornada, smg, uma, semanas);
        }

        /// <summary>
        /// Only weekday decides here: Friday is laborable, Saturday and Sunday are not, whatever
        /// rest days the period is configured with.
        /// </summary>
        private bool EsDiaLaborable(DateTime d) => d.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday);

        /// <summary>
        /// Inclusive at both ends; if Hasta has a time part, later times on that same day fall
        /// outside.
        /// </summary>
        private bool DentroDelPeriodo(DateTime d) => d >= Desde && d <= Hasta;

        /// <summary>Días laborables y naturales (IMSS) del rango efectivo del empleado en el periodo.</summary>
        private static (decimal, decimal) DiasEnPeriodo(DateTime? alta, DateTime? baja, DateTime desde, DateTime hasta, Func<DateTime, bool> esLaborable) =>
            ContarDias(alta, baja, desde, hasta, d => !esLaborable(d));

        /// <summary>
        /// Forwards to RangoEfectivo with the same arguments.
        /// </summary>
        private static (DateTime, DateTime) RangoEnPeriodo(DateTime? alta, DateTime? baja, DateTime desde, DateTime hasta) =>
            RangoEfectivo(alta, baja, desde, hasta);

        /// <summary>
        /// Bimesters begin on odd months: a day in April gives 1 March, a day in May gives 1 May, a
        /// day in December gives 1 November.
        /// </summary>
        private static DateTime InicioBimestre(DateTime d) => new(d.Year, d.Month % 2 == 1 ? d.Month : d.Month - 1, 1);

        /// <summary>Prima de riesgo del registro patronal del empleado, o la de la empresa.</summary>
        private decimal DatosImssEmpleado(int id) => PrimaRiesgoPorEmpleado.TryGetValue(id, out var p) ? p : PrimaRiesgo;

        /// <summary>Escribe la línea del concepto (tipo, número); un concepto que no está en el catálogo queda como aviso.</summary>
        private async Task RegistrarAsync(SqlTransaction tx, int id, string tipo, int numero, decimal importe, decimal gravado)
        {
            // An amount of zero for an unlisted concept is dropped without a warning; the gravado
            // part never appears in the warning.
            if (IdsConcepto.TryGetValue((tipo, numero), out var idConcepto))
                await InsertarConceptoAsync(Conexion, tx, NominaId, id, idConcepto, importe, gravado);
            else if (importe != 0m)
                Avisos.Add((DatosEmpleado.GetValueOrDefault(id).Item1 ?? "", DatosEmpleado.GetValueOrDefault(id).Item2 ?? "", $"concepto {tipo}{numero} sin alta en el catálogo"));
        }

        /// <summary>
        /// Writes through the caller's connection and transaction, so the line is committed or
        /// rolled back together with tx.
        /// </summary>
        private static Task<int> InsertarConceptoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, decimal importe, decimal gravado) =>
            MotorPrenominaDatos.InsertarCalculadoAsync(cn, tx, idPeriodo, idEmpleado, idConcepto, importe, gravado);

        /// <summary>
        /// Overtime lines are written by catalogue id directly, without the IdsConcepto check that
        /// RegistrarAsync applies.
        /// </summary>
        private static Task<int> InsertarHorasExtraAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, ResultadoHorasExtra he) =>
            MotorPrenominaDatos.InsertarHorasExtraAsync(cn, tx, idPeriodo, idEmpleado, idConcepto, he);
    }
}
