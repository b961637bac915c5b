/*
 * ProcesoPeriodo, the run ProcesarPeriodoAsync (MotorPrenomina.Core.cs) drives, written from its
 * calls as the steps of CalculoPeriodo: the period and its employees are loaded, the absences
 * precalculated, the receipts computed through 003 and written to nomina.CalcDet, and the totals
 * answered with the employees left pending.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed class ProcesoPeriodo
    {
        private readonly MotorPrenomina _motor;
        private readonly SqlConnection _db;
        private readonly int _idPeriodo;
        private readonly CalculoPeriodo _calculo;
        private (int, int, decimal, decimal, List<(string, string, string)>)? _resultado;

        internal ProcesoPeriodo(MotorPrenomina motor, SqlConnection db, int idPeriodo, bool aplicarAusencias)
        {
            _motor = motor;
            _db = db;
            _idPeriodo = idPeriodo;
            _calculo = new CalculoPeriodo(motor, db, idPeriodo, aplicarAusencias);
        }

        internal List<(string Clave, string Nombre, string Motivo)> Errores => _calculo.Pendientes;

        /// <summary>Carga el periodo (con catálogos, empleados e incidencias); false si no existe o ya está afectado.</summary>
        internal async Task<bool> CargarPeriodoAsync()
        {
            if (_db.State != System.Data.ConnectionState.Open) await _db.OpenAsync();
            await _motor._provisioner.EnsureAsync(_db);
            if (await PeriodoNomina.EstaAfectadoAsync(_db, _idPeriodo))
            {
                Errores.Add(("", "Periodo " + _idPeriodo, PeriodoNomina.MsgBloqueado));
                return false;
            }
            if (await _calculo.CargarAsync()) return true;
            Errores.Add(("", "Periodo " + _idPeriodo, "no existe"));
            return false;
        }

        // CargarAsync already loaded the employees and their incidents.
        internal Task CargarEmpleadosAsync() => Task.CompletedTask;

        internal Task RecalcularPreviaAsync() => _calculo.PrecalcularAsync();

        // The movements of the period are applied by EjecutarAsync while it computes each receipt.
        internal Task AplicarMovimientosAsync() => Task.CompletedTask;

        internal async Task CalcularRecibosAsync() => _resultado = await _calculo.EjecutarAsync();

        internal Task<(int, int, decimal, decimal, List<(string Clave, string Nombre, string Motivo)>)> TotalizarAsync() =>
            Task.FromResult(_resultado ?? (0, 0, 0m, 0m, Errores));
    }
}
