/*
 * Works on support policies: movement history, hour consumption with a detailed result, renewal,
 * hour adjustments, and status changes with a reason. It also reports expiries and projected
 * income, both filterable by empOrigen, and lists the tickets linked to a policy.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>Operaciones sobre pólizas de soporte: consumo de horas, renovación, ajustes y estatus.</summary>
public interface IPolizasAvanzadoService
{
    Task<IEnumerable<PolizaMovimientoDto>> ListarMovimientosAsync(int idPoliza);
    Task<ConsumoPolizaResultado> ConsumirHorasDetalleAsync(int idPoliza, ConsumirHorasReq req, string usuario);
    /// <summary>
    /// Validates by ticket id rather than policy id, and the task returns no value.
    /// </summary>
    Task ValidarConsumoManualTicketAsync(int idTicket, decimal horas);
    Task<int> RenovarAsync(int idPoliza, RenovarPolizaReq req, string usuario);
    Task<int> AjustarHorasAsync(int idPoliza, AjustarHorasReq req, string usuario);
    Task CambiarEstatusAsync(int idPoliza, string nuevoEstatus, string motivo, string usuario);
    Task<IEnumerable<PolizaSoporte>> ProximasAVencerAsync(int diasUmbral, string? empOrigen = null);
    Task<IngresosProyectadosDto> IngresosProyectadosAsync(string? empOrigen = null);
    Task<IEnumerable<TicketVinculadoDto>> TicketsVinculadosAsync(int idPoliza);
}
