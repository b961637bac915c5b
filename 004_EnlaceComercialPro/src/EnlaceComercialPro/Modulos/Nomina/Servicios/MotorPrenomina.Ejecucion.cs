/*
 * What Ejecucion.CargarDatosPrenominaAsync (MotorPrenomina.CargaPrenomina.cs) reads and fills and no piece
 * declares, written from that method: the run's engine, connection, year, month and payroll type,
 * the calculators and factors it loads, and the absence settings; the engine's Connection is the
 * payroll company whose connection string the fiscal loader reads. FaltaEsDelDia accepts a
 * validity format as the method's own incidence fields are accepted (blank or "S/S/V").
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private INominaCompanyContext Connection => _tenant;

    private sealed partial class Ejecucion
    {
        internal MotorPrenomina Motor { get; }
        internal SqlConnection Connection { get; }
        internal int Year { get; }
        internal int Mes { get; }
        internal int TipoNomina { get; }

        internal IsrCalculator LocalIsrCalc { get; private set; } = null!;
        internal decimal LocalZonaEco { get; private set; }
        internal ImssCalculator LocalImss { get; private set; } = null!;
        internal decimal LocalImssUmas { get; private set; }
        internal Dictionary<int, decimal> LocalPrimaDominical { get; private set; } = new();
        internal IReadOnlyList<(decimal Limite, decimal Subsidio)> LocalSubsidio { get; private set; } = [];
        internal decimal LocalAguinaldoDias { get; private set; }
        internal Dictionary<int, decimal> LocalAguinaldoPorConcepto { get; private set; } = new();
        internal bool IComHelper { get; private set; }
        internal HashSet<int> FaltaConceptoPorDia { get; private set; } = new();
        internal Dictionary<(string, int), int> FaltaDicPorGrupoColumna { get; private set; } = new();
        internal int FailaAusch { get; private set; }
        internal int FailFullaAusch { get; private set; }
        internal HashSet<int> FaltaDiasAusencia { get; private set; } = new();

        internal Ejecucion(MotorPrenomina motor, SqlConnection connection, int year, int mes, int tipoNomina)
        {
            Motor = motor;
            Connection = connection;
            Year = year;
            Mes = mes;
            TipoNomina = tipoNomina;
        }

        /// <summary>Un formato de vigencia es del día cuando está vacío o es "S/S/V", como sus campos de incidencia.</summary>
        private static bool FaltaEsDelDia(string formato) =>
            string.IsNullOrWhiteSpace(formato) || string.Equals(formato.Trim(), "S/S/V", StringComparison.OrdinalIgnoreCase);
    }
}
