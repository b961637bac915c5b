using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Liquidación consolidada por operador: reúne sus viajes pendientes y concentra
/// sus gastos en un comprobante propio con PDF.
/// </summary>
public interface ITmsLiquidacionService
{
    /// <summary>Vista previa: viajes pendientes del operador en el periodo.</summary>
    Task<List<TmsLiqViajePendiente>> PendientesAsync(int operadorId, DateTime? ini, DateTime? fin);

    /// <summary>Saldo neto PENDIENTE que abona la próxima liquidación del operador.</summary>
    Task<decimal> SaldoPendienteAsync(int operadorId);

    /// <summary>Gastos del operador no incluidos en ninguna liquidación.</summary>
    Task<List<TmsLiqGasto>> GastosSueltosAsync(int operadorId);

    /// <summary>Partidas de una liquidación, sin importar su estado.</summary>
    Task<List<TmsLiqGasto>> GastosDeLiquidacionAsync(int liquidacionId);

    /// <summary>Crea la liquidación con los pendientes elegidos y genera su PDF.</summary>
    Task<(bool ok, string mensaje, int id)> CrearAsync(TmsLiquidacionCrear dto, string usuario);

    /// <summary>Historial de liquidaciones, opcionalmente por operador.</summary>
    Task<List<TmsLiquidacion>> ListarAsync(int? operadorId = null, string? estado = null);

    /// <summary>Cabecera + detalle de una liquidación.</summary>
    Task<(TmsLiquidacion? liq, List<TmsLiquidacionDetalle> det)> ObtenerAsync(int id);

    /// <summary>Marca la liquidación como PAGADA.</summary>
    Task<(bool ok, string mensaje)> MarcarPagadaAsync(int id, string usuario);

    /// <summary>Elimina una liquidación en Borrador y libera sus pendientes.</summary>
    Task<(bool ok, string mensaje)> EliminarAsync(int id);
}
