/*
 * Builds driver settlements from the database: it computes each trip's pay, adds verified expenses
 * and earlier pending balances, and writes the settlement with its detail rows. PagoOperadorViaje
 * chooses the pay basis for one trip, and PoblarPagoYBase applies it to every trip, using a
 * per-trip percentage when the trip has one. CrearAsync, MarcarPagadaAsync and EliminarAsync each
 * run on one open connection inside one transaction, and every data-access helper they call
 * receives that transaction. If a check fails or a count does not match, the whole operation is
 * rolled back. The read methods log errors and return empty results or zero.
 */
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Hoja de liquidación al operador: facturación de sus viajes (proyectado del
/// contrato × % operador) más gastos comprobados, con el precedente de pago
/// y los saldos a favor — réplica de public/tms-operadores/liquidaciones.js.
/// </summary>
public sealed class TmsLiquidacionService : ITmsLiquidacionService
{
    /// <summary>
    /// Every database call gets its connection string through this accessor.
    /// </summary>
    private readonly IConnectionStringAccessor cs;
    private readonly ILogger<TmsLiquidacionService> log;
    /// <summary>
    /// Evaluated on every access, so each new SqlConnection reads the current value.
    /// </summary>
    private string Conn => cs.GetConexionIBC();

    public TmsLiquidacionService(IConnectionStringAccessor cs, ILogger<TmsLiquidacionService> logger)
    {
        this.cs = cs; log = logger;
    }

    // Bases de pago del operador (viaje × % operador).
    public const string BASE_PCT_COBRADO = "% de lo cobrado";
    public const string BASE_PCT_PROYECTADO = "proyectado (sin cobro)";
    /// <summary>
    /// Label returned for every trip that is not paid by a valid percentage, including a percentage
    /// of 0 or 1 or more.
    /// </summary>
    public const string BASE_POR_DIA = "por día";

    // Réplica de pagoOperador (liquidaciones.js): viaje a porcentaje con %∈(0,1)
    // → base cobrado×% / proyectado (cobro aún en 0); cualquier otro modo paga el
    // proyectado. Devuelve monto + base realmente aplicada.
    public static (decimal monto, string baseAplicada) PagoOperadorViaje(TmsConfig cfg, decimal proyOperador, decimal? montoCobrado)
    {
        // A percentage only applies when it lies strictly between 0 and 1; any other config, or a
        // null config, pays proyOperador unchanged.
        if (cfg == null || !cfg.OperadorPorcentaje || cfg.PctOperador <= 0 || cfg.PctOperador >= 1)
            return (proyOperador, BASE_POR_DIA);
        // Example: PctOperador 0.5 and cobrado 100.25 give 50.125, which rounds away from zero to
        // 50.13 under the "% de lo cobrado" basis.
        if (montoCobrado != null && montoCobrado.Value > 0)
            return (Math.Round(cfg.PctOperador * montoCobrado.Value, 2, MidpointRounding.AwayFromZero), BASE_PCT_COBRADO);
        // A null or zero collected amount falls back to the projected amount, and the label
        // records that no collection was used.
        return (proyOperador, BASE_PCT_PROYECTADO);
    }

    public async Task<List<TmsLiqGasto>> GastosSueltosAsync(int operadorId)
    {
        // Non-positive ids return an empty list without opening a connection.
        if (operadorId <= 0) return new();
        try
        {
            using var c = new SqlConnection(Conn);
            return await c.TmsGastosSueltosOperadorAsync(operadorId);
        }
        catch (Exception ex)
        {
            // A failure is logged and returns an empty list, so callers see the same result as an
            // operator with no loose expenses.
            log?.LogError(ex, "TmsLiquidacion.GastosSueltosAsync op={O}", operadorId);
            return new List<TmsLiqGasto>();
        }
    }

    public async Task<List<TmsLiqGasto>> GastosDeLiquidacionAsync(int liquidacionId)
    {
        // Unlike the other reads, this method has no id check and no catch, so database errors
        // reach the caller.
        using var c = new SqlConnection(Conn);
        return await c.TmsGastosPorLiquidacionAsync(liquidacionId);
    }

    // Lectura de la config sobre la conexión (y la transacción, si la hay)
    // del llamador.
    private static async Task<TmsConfig> CfgTx(IDbConnection db, IDbTransaction? tx)
        => await db.TmsConfigAsync(tx) ?? new TmsConfig();

    // Réplica de TmsViajes.pendientesOperador: viajes del operador no liquidados
    // + mapa de pago por viaje.
    public async Task<List<TmsLiqViajePendiente>> PendientesAsync(
        int operadorId, DateTime? ini, DateTime? fin)
    {
        if (operadorId <= 0) return new();
        try
        {
            using var c = new SqlConnection(Conn);
            // Opened explicitly so the config read and the trip query share one open connection.
            await c.OpenAsync();
            var cfg = await CfgTx(c, null);

            var viajes = await c.TmsViajesPendientesPagoAsync(operadorId, ini, fin);
            // Fills Pago and BasePago in place on the returned trips before the list goes back to
            // the caller.
            PoblarPagoYBase(cfg, viajes);
            return viajes;
        }
        catch (Exception ex)
        {
            log?.LogError(ex, "TmsLiquidacion.PendientesAsync op={O}", operadorId);
            return new List<TmsLiqViajePendiente>();
        }
    }

    /// <summary>
    /// Saldo por pagar = Σ Total_Pagar de liquidaciones con estado PENDIENTE.
    /// Réplica de TmsViajes.saldoPendienteOperador.
    /// </summary>
    public async Task<decimal> SaldoPendienteAsync(int operadorId)
    {
        if (operadorId <= 0) return 0;
        try
        {
            using var c = new SqlConnection(Conn);
            // Sum over an empty result is 0, which matches the value returned for invalid ids or
            // on error.
            return (await c.TmsLiqPendientesOperadorAsync(operadorId)).Sum(x => x.TotalPagar);
        }
        catch (Exception ex)
        {
            log?.LogError(ex, "TmsLiquidacion.SaldoPendienteAsync op={O}", operadorId);
            return 0;
        }
    }

    // Cada liquidación es ATÓMICA: cabecera + líneas en UNA transacción.
    // Aborta si se liquida un viaje que ya no le pertenece al operador.
    public async Task<(bool ok, string mensaje, int id)> CrearAsync(TmsLiquidacionCrear dto, string usuario)
    {
        if (dto == null || dto.OperadorId <= 0)
            return (false, "Seleccione un operador.", 0);
        // Normalized to an empty list so the LINQ below never runs on null.
        dto.ViajeIds ??= new List<int>();
        if (dto.Anticipos < 0 || dto.Bonos < 0 || dto.Descuentos < 0)
            return (false, "Anticipos/bonos/descuentos no pueden ser negativos.", 0);
        // Each amount is capped separately at 5,000,000; the check runs before any connection is
        // opened.
        if (dto.Anticipos > 5000000 || dto.Bonos > 5000000 || dto.Descuentos > 5000000)
            return (false, "Anticipos/bonos/descuentos fuera de rango.", 0); // techo defensivo
        using var db = new SqlConnection(Conn);
        await db.OpenAsync();
        using var tx = db.BeginTransaction();
        try
        {
            // Guard: el operador puede haberse borrado entre el modal abierto y el submit.
            if (await db.TmsOperadorGuardarActivoAsync(tx, dto.OperadorId) < 0)
            {
                tx.Rollback();
                return (false, "El operador ya no existe.", 0);
            }
            var operadorNombre = await db.TmsOperadorNombreAsync(tx, dto.OperadorId);
            // Drops non-positive and repeated ids, so {3, 3, 0, 7} becomes {3, 7}.
            var viajeIds = dto.ViajeIds
                .Where(x => x > 0).Distinct().ToArray();
            List<TmsLiqViajePendiente> viajes;
            if (viajeIds.Length == 0)
                viajes = new List<TmsLiqViajePendiente>();
            else
            {
                // The query is limited to the operator and the period. Only trips that can still
                // be settled come back, so the result may hold fewer trips than were requested.
                viajes = await db.TmsLiqViajesParaLiquidarAsync(
                    tx, dto.OperadorId, viajeIds, dto.PeriodoInicio, dto.PeriodoFin);
                // Guard: si se pidieron ids y no vuelve ninguno, ya están
                // liquidados o son de otro operador.
                if (viajeIds.Length > 0 && viajes.Count == 0)
                {
                    tx.Rollback();
                    return (false, "Los viajes ya no están disponibles para liquidar.", 0);
                }
            }
            // Ids are taken from the trips actually returned rather than from the request, so only
            // trips that were found get a detail row and are marked.
            var idsViajes = viajes.Select(v => v.ViajeId).ToArray();
            var gastos = await db.TmsLiqGastosParaLiquidarAsync(tx, dto.OperadorId, idsViajes);
            // A settlement may hold only expenses, but not nothing at all.
            if (viajes.Count == 0 && gastos.Count == 0)
            {
                tx.Rollback();
                return (false, "No hay nada que liquidar: seleccione viajes con facturación o gastos comprobados.", 0);
            }

            // Pago por viaje (réplica pagoOperador aplicado en el server).
            var cfg = await CfgTx(db, tx);
            // Pay is recomputed on the server from the config read inside the transaction, not
            // taken from client values.
            PoblarPagoYBase(cfg, viajes);
            // Links each trip to its own expenses by ViajeId. Expenses without a matching trip
            // still count in gComp below.
            foreach (var v in viajes)
                v.GastosComprobados = gastos.Where(g => g.ViajeId == v.ViajeId).Sum(g => g.Importe);

            // Liquidaciones anteriores del operador: su saldo entra en esta.
            var previas        = await db.TmsLiqSaldosAnterioresAsync(tx, dto.OperadorId);
            // Sum of TotalPagar over the operator's earlier settlements returned by the query; it
            // is 0 when there are none.
            var saldoAnterior  = previas.Sum(x => x.TotalPagar);
            var orden       = viajes.Sum(v => v.Pago);
            var gComp       = gastos.Sum(g => g.Importe);
            // Example: trips 8000 + bonuses 500 + expenses 1200 + earlier balance 300 - advances
            // 2000 - deductions 100 = 7900. The result is stored as computed, with no lower bound.
            var totalPagar  = orden + dto.Bonos + gComp + saldoAnterior - dto.Anticipos - dto.Descuentos;

            // The header is inserted first because its new id is needed for the detail rows and
            // for the links below.
            var liqId = await db.TmsLiqInsertarCabeceraAsync(tx, new
            {
                OperadorId = dto.OperadorId, OperadorNombre = operadorNombre,
                PeriodoInicio = dto.PeriodoInicio, PeriodoFin = dto.PeriodoFin,
                TotalViajes = viajes.Count, MontoViajes = orden,
                Anticipos = dto.Anticipos, Bonos = dto.Bonos, Descuentos = dto.Descuentos,
                TotalPagar = totalPagar, GastosComprobados = gComp,
                SaldoAnterior = saldoAnterior, Notas = dto.Notas, Usuario = usuario
            });

            // One detail row is written per trip, carrying the Pago and BasePago computed above.
            foreach (var v in viajes)
                await db.TmsLiqInsertarDetalleViajeAsync(tx, liqId, v);
            if (previas.Count > 0)
            {
                // Every earlier settlement must be linked. A lower count means some changed during
                // the transaction, so the new settlement is not created.
                var vinc = await db.TmsLiqVincularAnterioresAsync(tx, liqId, previas.Select(x => x.Id).ToArray());
                if (vinc != previas.Count)
                {
                    tx.Rollback();
                    log?.LogWarning("TmsLiq.CrearAsync op={O}: {U}/{T} liquidaciones anteriores vinculadas", dto.OperadorId, vinc, previas.Count);
                    return (false, "No se pudieron aplicar los saldos anteriores; no se creó la liquidación.", 0);
                }
            }
            if (gastos.Count > 0)
            {
                // The updated row count must equal the number of expenses read, otherwise
                // everything is rolled back.
                var upd = await db.TmsLiqMarcarGastosPagadosAsync(tx, liqId, gastos.Select(g => g.Id).ToArray());
                if (upd != gastos.Count)
                {
                    tx.Rollback();
                    return (false, "No se pudieron marcar los gastos como pagados; no se creó la liquidación.", 0);
                }
            }
            // With no trips the id array is empty and 0 marked rows is the expected count.
            var marcados = await db.TmsLiqMarcarViajesLiquidadosAsync(tx, liqId, idsViajes);
            if (marcados != viajes.Count)
            {
                tx.Rollback();
                log?.LogWarning("TmsLiq.CrearAsync op={O}: {U}/{T} viajes marcados", dto.OperadorId, marcados, viajes.Count);
                return (false, "No se pudieron marcar los viajes como liquidados; no se creó la liquidación.", 0);
            }
            // Commit is reached only after every count check has passed, so the header, details,
            // links and marks are saved together or not at all.
            tx.Commit();
            return (true, null, liqId);
        }
        catch (Exception ex)
        {
            // Errors from Rollback are ignored so the original exception is the one that gets
            // logged.
            try { tx.Rollback(); } catch { }
            log?.LogError(ex, "TmsLiquidacion.CrearAsync error op={O}", dto.OperadorId);
            return (false, "Error al guardar la liquidación.", 0);
        }
    }

    public async Task<List<TmsLiquidacion>> ListarAsync(int? operadorId = null, string? estado = null)
    {
        try
        {
            using var c = new SqlConnection(Conn);
            return await c.TmsLiqListarAsync(operadorId, estado);
        }
        catch (Exception ex)
        {
            log?.LogError(ex, "TmsLiq.ListarAsync error");
            // Errors return an empty list, the same result as no matching settlements.
            return new List<TmsLiquidacion>();
        }
    }

    public async Task<(TmsLiquidacion? liq, List<TmsLiquidacionDetalle> det)> ObtenerAsync(int id)
    {
        // No catch here, so database errors reach the caller.
        using var c = new SqlConnection(Conn);
        var cab = await c.TmsLiqObtenerAsync(id);
        // The detail query runs only when the header exists; a missing id gives null with an empty
        // list.
        if (cab == null) return (null, new List<TmsLiquidacionDetalle>());
        var det = await c.TmsLiqObtenerDetalleAsync(id);
        return (cab, det);
    }

    public async Task<(bool ok, string mensaje)> MarcarPagadaAsync(int id, string usuario)
    {
        using var db = new SqlConnection(Conn);
        await db.OpenAsync();
        using var tx = db.BeginTransaction();
        try
        {
            // Condicional: solo transiciona PENDIENTE→PAGADO (anti doble-pago por
            // doble click / reintento).
            var n = await db.TmsLiqTransicionarSiPendienteAsync(tx, id, usuario);
            // Any count other than 1, including an id that does not exist, returns the same
            // "already paid" message.
            if (n != 1) { tx.Rollback(); return (false, "La liquidación ya fue pagada"); }

            // Al PAGAR se marcan como Pagado los gastos realmente incluidos en
            // esta liquidación.
            await db.TmsLiqMarcarGastosPagadosPorIdAsync(tx, id);
            // The status change and the expense update are committed together.
            tx.Commit();
            return (true, null);
        }
        catch (Exception ex)
        {
            try { tx.Rollback(); } catch { }
            log?.LogError(ex, "TmsLiq.MarcarPagadaAsync error id={Id}", id);
            return (false, "Error al marcar como pagada");
        }
    }

    // Réplica de borrarLiquidacion: solo una liquidación pendiente se anula y
    // libera sus gastos, todo en UNA transacción.
    public async Task<(bool ok, string mensaje)> EliminarAsync(int id)
    {
        using var db = new SqlConnection(Conn);
        await db.OpenAsync();
        using var tx = db.BeginTransaction();
        try
        {
            // The status is read inside the transaction that also performs the cancellation.
            var estado = await db.TmsLiqObtenerEstadoPorIdAsync(tx, id);
            if (estado == null) { tx.Rollback(); return (false, "Liquidación no encontrada"); }
            // The status comparison ignores case.
            if (!estado.Equals("Pendiente", StringComparison.OrdinalIgnoreCase))
            { tx.Rollback(); return (false, "Solo se puede eliminar una liquidación pendiente"); }

            // The conditional cancellation is still checked with a count, because the status can
            // change between the read and this update.
            var n = await db.TmsLiqAnularCabeceraAsync(tx, id);
            if (n != 1) { tx.Rollback(); return (false, "La liquidación ya no está pendiente"); }

            // Releases the expenses tied to this settlement, in the same transaction as the
            // cancellation.
            await db.TmsLiqDesmarcarGastosPorIdAsync(tx, id);
            tx.Commit();
            return (true, null);
        }
        catch (Exception ex)
        {
            try { tx.Rollback(); } catch { }
            log?.LogError(ex, "TmsLiq.EliminarAsync error id={Id}", id);
            return (false, "Error al eliminar la liquidación");
        }
    }

    /// <summary>
    /// Computes pay for every trip. A trip with its own PagoOperadorPct gets a config built only
    /// from that value and ignores the global one. Example: 0.2 enables the percentage, while 1.5
    /// disables it and the trip is paid its projected amount under BASE_POR_DIA.
    /// </summary>
    private static void PoblarPagoYBase(TmsConfig cfg, List<TmsLiqViajePendiente> viajes)
    {
        foreach (var v in viajes)
        {
            var (p, bp) = PagoOperadorViaje(v.PagoOperadorPct == null ? cfg : new TmsConfig
            {
                OperadorPorcentaje = v.PagoOperadorPct.Value > 0 && v.PagoOperadorPct.Value < 1,
                PctOperador = v.PagoOperadorPct.Value
            }, v.ProyOperador, v.MontoCobrado);
            // Both values are written onto the trip object, which the caller then saves or
            // returns.
            v.Pago = p; v.BasePago = bp;
        }
    }
}
