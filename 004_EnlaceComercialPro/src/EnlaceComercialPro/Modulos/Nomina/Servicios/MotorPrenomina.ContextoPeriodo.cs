/*
 * What ContextoPeriodo.CargarPeriodoAsync (MotorPrenomina.CargaPeriodo.cs) reads and no piece declares,
 * written from that method: the period's connection, id and engine, the fields it fills, the
 * engine's schema step (acceso, the provisioner MotorPrenomina already holds) and the period's
 * working-day configuration, whose statement is not in the source (ConsultaPrenomina).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private NominaSchemaProvisioner acceso => _provisioner;

    private sealed partial class ContextoPeriodo
    {
        private readonly MotorPrenomina motor;
        private readonly SqlConnection connection;
        private readonly int idPeriodoNomina;
        internal int idTipoNomina;
        internal int numeroPeriodo;
        internal int anio;
        internal int mes;
        internal DateTime fechaInicio;
        internal DateTime fechaFin;
        internal decimal diasLaborables;
        internal decimal diasDescanso;
        /// <summary>Días de descanso de la semana (1..7).</summary>
        internal HashSet<int> diasDescansoSemana = new();
        internal int idPeriodoAnterior;

        internal ContextoPeriodo(MotorPrenomina motor, SqlConnection connection, int idPeriodoNomina)
        {
            this.motor = motor;
            this.connection = connection;
            this.idPeriodoNomina = idPeriodoNomina;
        }

        /// <summary>Días laborables, días de descanso y la lista de días de descanso ("6,7") del periodo.</summary>
        private static Task<(decimal, decimal, string?)> ObtenerConfiguracionDiasLaborablesAsync(SqlConnection cn, int idPeriodo) =>
            cn.QueryFirstOrDefaultAsync<(decimal, decimal, string?)>(ConsultaPrenomina.DiasLaborables, new { p = idPeriodo });
    }
}
