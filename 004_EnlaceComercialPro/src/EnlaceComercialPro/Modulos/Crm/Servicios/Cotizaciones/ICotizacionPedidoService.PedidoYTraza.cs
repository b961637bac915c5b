/*
 * Turns an accepted quote into an order, reads its fiscal trail, and marks or releases licences as
 * the order is invoiced or cancelled.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

/// <summary>Paso de la cotización aceptada a pedido y su traza fiscal.</summary>
public partial interface ICotizacionPedidoService
{
    Task<GenerarPedidoResult> GenerarPedidoAsync(int idCotizacion, string usuario);
    Task<TrazaFiscalDto> GetTrazaFiscalAsync(int idCotizacion);
    Task MarcarLicenciasFacturadasAsync(int idPedido, long documentId, string folioFactura);
    Task<int> LiberarPorPedidoCanceladoAsync(int idPedido, string empresaPedido);
}
