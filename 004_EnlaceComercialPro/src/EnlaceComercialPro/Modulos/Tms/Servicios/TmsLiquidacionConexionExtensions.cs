/*
 * The connection extensions TmsLiquidacionService calls, joined to TmsLiquidacionDatos, which holds
 * the settlement SQL. The header insert maps the service's field names onto the parameters of that
 * SQL.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Extension methods over IDbConnection that forward to TmsLiquidacionDatos. Those taking
/// IDbTransaction run on the caller's transaction, so when all of them get the same tx, the locks,
/// reads and seals of one settlement commit or roll back together.
/// </summary>
internal static class TmsLiquidacionConexionExtensions
{
    public static Task<List<TmsLiqGasto>> TmsGastosSueltosOperadorAsync(this IDbConnection c, int operadorId) => TmsLiquidacionDatos.GastosSueltosAsync(c, operadorId);
    public static Task<List<TmsLiqGasto>> TmsGastosPorLiquidacionAsync(this IDbConnection c, int liquidacionId) => TmsLiquidacionDatos.GastosDeLiquidacionAsync(c, liquidacionId);
    /// <summary>
    /// tx may be null, so the payment configuration can also be read outside a transaction.
    /// </summary>
    public static Task<TmsConfig?> TmsConfigAsync(this IDbConnection c, IDbTransaction? tx) => TmsLiquidacionDatos.ConfigPagoAsync(c, tx);
    public static Task<List<TmsLiqViajePendiente>> TmsViajesPendientesPagoAsync(this IDbConnection c, int operadorId, DateTime? ini, DateTime? fin) => TmsLiquidacionDatos.ViajesPendientesAsync(c, operadorId, ini, fin);
    public static Task<List<TmsLiquidacion>> TmsLiqPendientesOperadorAsync(this IDbConnection c, int operadorId) => TmsLiquidacionDatos.SaldosPendientesAsync(c, operadorId);
    /// <summary>
    /// Forwards to CandadoOperadorAsync on tx and returns its int result.
    /// </summary>
    public static Task<int> TmsOperadorGuardarActivoAsync(this IDbConnection c, IDbTransaction tx, int operadorId) => TmsLiquidacionDatos.CandadoOperadorAsync(c, tx, operadorId);
    public static Task<string> TmsOperadorNombreAsync(this IDbConnection c, IDbTransaction tx, int operadorId) => TmsLiquidacionDatos.NombreOperadorAsync(c, tx, operadorId);
    public static Task<List<TmsLiqViajePendiente>> TmsLiqViajesParaLiquidarAsync(this IDbConnection c, IDbTransaction tx, int operadorId, int[] ids, DateTime? ini, DateTime? fin)
        => TmsLiquidacionDatos.ViajesParaLiquidarAsync(c, tx, operadorId, ids, ini, fin);
    public static Task<List<TmsLiqGasto>> TmsLiqGastosParaLiquidarAsync(this IDbConnection c, IDbTransaction tx, int operadorId, int[] viajeIds)
        => TmsLiquidacionDatos.GastosParaReembolsarAsync(c, tx, operadorId, viajeIds);
    /// <summary>
    /// The locked counterpart of the pending-balance read in TmsLiqPendientesOperadorAsync, run on
    /// tx.
    /// </summary>
    public static Task<List<TmsLiquidacion>> TmsLiqSaldosAnterioresAsync(this IDbConnection c, IDbTransaction tx, int operadorId) => TmsLiquidacionDatos.SaldosPendientesBloqueadosAsync(c, tx, operadorId);

    /// <summary>
    /// cabecera is read through dynamic, so it must expose OperadorId, PeriodoInicio, PeriodoFin,
    /// Notas, Usuario and TotalPagar with types the casts accept, or the runtime binder throws.
    /// </summary>
    public static Task<int> TmsLiqInsertarCabeceraAsync(this IDbConnection c, IDbTransaction tx, object cabecera)
    {
        dynamic d = cabecera;
        // The short parameter names are the ones the insert SQL expects. t is the local time of
        // the call, and both tot and net take TotalPagar.
        return TmsLiquidacionDatos.InsertarCabeceraAsync(c, tx, new
        {
            OperadorId = (int)d.OperadorId, ini = (DateTime?)d.PeriodoInicio, fin = (DateTime?)d.PeriodoFin,
            n = (string?)d.Notas, u = (string?)d.Usuario, t = DateTime.Now,
            tot = (decimal)d.TotalPagar, net = (decimal)d.TotalPagar
        });
    }

    public static Task TmsLiqInsertarDetalleViajeAsync(this IDbConnection c, IDbTransaction tx, int liqId, TmsLiqViajePendiente v) => TmsLiquidacionDatos.InsertarDetalleAsync(c, tx, liqId, v);
    /// <summary>
    /// These three calls seal prior balances, expenses and trips against liqId, and each returns
    /// the int of its data call.
    /// </summary>
    public static Task<int> TmsLiqVincularAnterioresAsync(this IDbConnection c, IDbTransaction tx, int liqId, int[] ids) => TmsLiquidacionDatos.SellarSaldoAplicadoAsync(c, tx, liqId, ids);
    public static Task<int> TmsLiqMarcarGastosPagadosAsync(this IDbConnection c, IDbTransaction tx, int liqId, int[] gastoIds) => TmsLiquidacionDatos.SellarGastosAsync(c, tx, liqId, gastoIds);
    public static Task<int> TmsLiqMarcarViajesLiquidadosAsync(this IDbConnection c, IDbTransaction tx, int liqId, int[] viajeIds) => TmsLiquidacionDatos.SellarViajesAsync(c, tx, liqId, viajeIds);
    public static Task<List<TmsLiquidacion>> TmsLiqListarAsync(this IDbConnection c, int? operadorId, string? estado) => TmsLiquidacionDatos.ListarAsync(c, operadorId, estado);
    public static Task<TmsLiquidacion?> TmsLiqObtenerAsync(this IDbConnection c, int id) => TmsLiquidacionDatos.CabeceraAsync(c, id);
    public static Task<List<TmsLiquidacionDetalle>> TmsLiqObtenerDetalleAsync(this IDbConnection c, int id) => TmsLiquidacionDatos.DetalleAsync(c, id);

    /// <summary>Marca pagada la liquidación solo si existe y aún no está pagada; devuelve las filas cambiadas.</summary>
    public static async Task<int> TmsLiqTransicionarSiPendienteAsync(this IDbConnection c, IDbTransaction tx, int id, string usuario)
    {
        // The state is read and the settlement marked on the same tx, so the check and the update
        // share one transaction.
        var estado = await TmsLiquidacionDatos.EstadoAsync(c, tx, id);
        // A missing settlement (null state) or one already "Pagada", in any case, returns 0
        // without writing. Any other state is marked paid.
        if (estado == null || estado.Equals("Pagada", StringComparison.OrdinalIgnoreCase)) return 0;
        return await TmsLiquidacionDatos.MarcarPagadaAsync(c, tx, id, usuario);
    }

    /// <summary>
    /// Forwards the settlement id to CerrarViajesLiquidadosAsync on tx.
    /// </summary>
    public static Task TmsLiqMarcarGastosPagadosPorIdAsync(this IDbConnection c, IDbTransaction tx, int id) => TmsLiquidacionDatos.CerrarViajesLiquidadosAsync(c, tx, id);
    public static Task<string?> TmsLiqObtenerEstadoPorIdAsync(this IDbConnection c, IDbTransaction tx, int id) => TmsLiquidacionDatos.EstadoAsync(c, tx, id);
    /// <summary>
    /// Forwards to BajaBorradorAsync, and the next line to LiberarBorradorAsync, both keyed by the
    /// settlement id on tx.
    /// </summary>
    public static Task<int> TmsLiqAnularCabeceraAsync(this IDbConnection c, IDbTransaction tx, int id) => TmsLiquidacionDatos.BajaBorradorAsync(c, tx, id);
    public static Task TmsLiqDesmarcarGastosPorIdAsync(this IDbConnection c, IDbTransaction tx, int id) => TmsLiquidacionDatos.LiberarBorradorAsync(c, tx, id);
}
