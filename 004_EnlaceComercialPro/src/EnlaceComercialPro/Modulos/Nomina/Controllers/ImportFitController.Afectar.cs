/*
 * Posts one pay period in two phases. The first phase runs read-only checks on an open connection:
 * the permission flag, the tenant, the period id, whether the period was already posted, its
 * Cerrado and Calculado flags, blocking employees and the month. The second phase runs in one
 * SqlTransaction. It checks the period again through BloquearPeriodoAsync, EstadoPeriodoAsync,
 * ExisteAfectacionAsync and ContarMovimientosAsync, then clears and updates the accumulated totals
 * and marks the period as posted.
 */
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    /// <summary>
    /// Afecta el periodo de nómina a los acumulados del ejercicio, en UNA transacción atómica y reversible.
    /// </summary>
    /// <param name="idPeriodo">El periodo de nómina a afectar.</param>
    /// <returns>HTTP 200 con mes, ejercicio y acumulados actualizados si todo terminó bien; HTTP 400 si
    ///   algún pre-chequeo falla (la transacción se revierte).</returns>
    [HttpPost("afectar/{idPeriodo:int}")]
    public async Task<IActionResult> Afectar(int idPeriodo)
    {
        // This gate runs before the tenant is resolved or any connection is opened.
        if (!AfectarPortalPermitido)
            return BadRequest(new { error = "" });

        await AsegurarTenantAsync();
        if (!T.Resolved)
            return BadRequest(new { error = "" });

        if (idPeriodo <= 0)
            return BadRequest(new { error = "" });

        // The using declarations dispose the connection and the transaction when the method exits,
        // on every return path.
        using var cn = CrearConexion();
        await cn.OpenAsync();

        if (await PeriodoYaAfectadoAsync(cn, idPeriodo))
            return BadRequest(new { error = "" });

        dynamic periodo = await ObtenerPeriodoAsync(cn, idPeriodo);
        if (periodo == null)
            return BadRequest(new { error = "" });
        if ((int)periodo.Cerrado == 1)
            return BadRequest(new { error = "" });
        if ((int)periodo.Calculado == 0)
            return BadRequest(new { error = "" });

        // ToList materializes the rows, so Count and Select each work on the same list.
        var bloqueantes = (await ObtenerEmpleadosBloqueantesAsync(cn, idPeriodo)).ToList();
        if (bloqueantes.Count > 0)
        {
            return BadRequest(new
            {
                error = $"{bloqueantes.Count}",
                empleados = bloqueantes.Select(r => new
                {
                    codigo = ((string)r.Codigo).Trim(),
                    nombre = (string)r.Nombre,
                    neto = (decimal)r.Neto
                })
            });
        }

        int ejercicio = (int)periodo.Ejercicio;
        int mes = (int)periodo.Mes;
        // An out-of-range month is rejected before the transaction starts. For example, mes 13
        // returns the error "13".
        if (mes < 1 || mes > 12)
            return BadRequest(new { error = $"{mes}" });

        // From here on, every failed check calls Rollback explicitly before it returns 400.
        using var tx = (SqlTransaction)await cn.BeginTransactionAsync();

        if (!await BloquearPeriodoAsync(cn, tx, idPeriodo))
        {
            tx.Rollback();
            return BadRequest(new { error = "" });
        }

        if (await EstadoPeriodoAsync(cn, tx, idPeriodo) == 1)
        {
            tx.Rollback();
            return BadRequest(new { error = "" });
        }

        if (await ExisteAfectacionAsync(cn, idPeriodo, tx))
        {
            tx.Rollback();
            return BadRequest(new { error = "" });
        }

        await PrepararAfectacionAsync(cn, tx, idPeriodo);

        // A count of zero also undoes the work of PrepararAfectacionAsync, because that work ran
        // inside the same transaction.
        if (await ContarMovimientosAsync(cn, tx, idPeriodo) == 0)
        {
            tx.Rollback();
            return BadRequest(new { error = "" });
        }

        await LimpiarAcumuladosAsync(cn, tx, idPeriodo, ejercicio);
        // The count returned here is echoed in the log entry and in the response.
        int acumuladosActualizados = await ActualizarAcumuladosAsync(cn, tx, idPeriodo, ejercicio, mes, 1);
        await MarcarAfectadoAsync(cn, tx, idPeriodo, true);

        tx.Commit();

        // The log entry is written only after Commit succeeds.
        Bitacora("", idPeriodo, $"{mes}{ejercicio}{acumuladosActualizados}");
        return Json(new
        {
            ok = true,
            mes,
            ejercicio,
            acumuladosActualizados,
            reversible = true,
            desafectarEn = ""
        });
    }
}
