/*
 * Runs a pay period through one ProcesoPeriodo object, from loading the period and employees
 * through movements and receipts to totals, and forwards manual concept amounts to Prenomina.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    /// <summary>
    /// Procesa el periodo completo. Devuelve conteos, totales y los empleados con error.
    /// </summary>
    public async Task<(int procesados, int sinPercepcion, decimal totImportes, decimal totImss,
                       List<(string Clave, string Nombre, string Motivo)> con_error)>
        ProcesarPeriodoAsync(
            SqlConnection db,
            int idPeriodo,
            bool aplicarAusencias = true)
    {
        // A new ProcesoPeriodo is made on every call and keeps the period's state and error list
        // across the steps below.
        var proceso = new ProcesoPeriodo(this, db, idPeriodo, aplicarAusencias);
        // If loading fails, no later step runs and the result is zero counts and totals plus the
        // recorded errors.
        if (!await proceso.CargarPeriodoAsync())
            return (0, 0, 0m, 0m, proceso.Errores);

        // Each step is awaited before the next starts, so they always run in this order.
        await proceso.CargarEmpleadosAsync();
        await proceso.RecalcularPreviaAsync();
        await proceso.AplicarMovimientosAsync();
        await proceso.CalcularRecibosAsync();
        return await proceso.TotalizarAsync();
    }

    /// <summary>
    /// Passes every argument on unchanged, including the caller's transaction.
    /// </summary>
    private static async Task NominaSetManualAsync(SqlConnection db, SqlTransaction tx, int per, int emp, int idc, decimal imp, decimal grav)
        => await Prenomina.AplicarImporteAsync(db, tx, per, emp, idc, imp, grav);
}
