/*
 * What ContextoLote.CargarIncidenciasAsync (MotorPrenomina.IncidenciasLote.cs) reads and no piece declares,
 * written from that method: the batch's connection, filter and period, the per-employee lookups it
 * fills, the incident codes it sorts by (the attendance states the Asistencia module writes:
 * FALTA, PERMISO, DESCANSO_LABORADO, FESTIVO_LABORADO and the HE overtime prefix) and its three
 * reads, whose statements are not in the source (ConsultaPrenomina).
 */
using Dapper;
using Microsoft.Data.SqlClient;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed partial class ContextoLote
    {
        private const string TipoFalta = "FALTA";
        private const string TipoPermiso = "PERMISO";
        private const string ConceptoDescansoTrabajado = "DESCANSO_LABORADO";
        private const string ConceptoFestivoTrabajado = "FESTIVO_LABORADO";
        private const string PrefijoHorasExtra = "HE";
        private const string ClaseImporte = "IMPORTE";

        private readonly SqlConnection conexion;
        /// <summary>Parámetros de la consulta del lote (periodo, empleados...).</summary>
        private readonly object filtro;
        private readonly DateTime fechaInicio;
        private readonly DateTime fechaFin;
        private readonly bool incluirAsistencia;

        internal Dictionary<int, (decimal, decimal, decimal, decimal, decimal)> acumuladosPorEmpleado = new();
        internal Dictionary<int, HashSet<DateTime>> diasAsistencia = new();
        internal Dictionary<int, HashSet<DateTime>> diasAsistenciaMarcados = new();
        internal Dictionary<int, HashSet<DateTime>> diasAusencia = new();
        internal Dictionary<int, HashSet<DateTime>> diasAusenciaConGoce = new();
        internal Dictionary<int, decimal> importesPorEmpleado = new();
        internal Dictionary<int, List<IncidenciaHoraExtra>> horasExtraPorEmpleado = new();
        internal Dictionary<int, decimal> salariosPorEmpleado = new();

        internal ContextoLote(SqlConnection conexion, object filtro, DateTime fechaInicio, DateTime fechaFin, bool incluirAsistencia)
        {
            this.conexion = conexion;
            this.filtro = filtro;
            this.fechaInicio = fechaInicio;
            this.fechaFin = fechaFin;
            this.incluirAsistencia = incluirAsistencia;
        }

        private static void AgregarFecha(Dictionary<int, HashSet<DateTime>> d, int e, DateTime f) => CalculoPeriodo.AgregarFecha(d, e, f);

        /// <summary>IDEmpleado y Salario de los empleados del lote.</summary>
        private static Task<IEnumerable<dynamic>> ConsultarSalariosAsync(SqlConnection cn, object filtro) =>
            cn.QueryAsync(ConsultaPrenomina.SalariosLote, filtro);

        /// <summary>IDEmpleado, FechaInicio, Dias y ConGoce de las ausencias que tocan el rango.</summary>
        private static Task<IEnumerable<dynamic>> ConsultarAusenciasAsync(SqlConnection cn, DateTime inicio, DateTime fin) =>
            cn.QueryAsync(ConsultaPrenomina.AusenciasRango, new { inicio, fin });

        /// <summary>IDEmpleado, Tipo, Concepto, Clase, Cantidad, Fecha, Justificada y Marcada de las incidencias del lote.</summary>
        private static Task<IEnumerable<dynamic>> ConsultarIncidenciasAsync(SqlConnection cn, object filtro) =>
            cn.QueryAsync(ConsultaPrenomina.IncidenciasLote, filtro);
    }
}
