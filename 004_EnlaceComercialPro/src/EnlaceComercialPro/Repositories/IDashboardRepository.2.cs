/*
 * Declares the data-access contracts for dashboard figures and for fiscal lookups. Most period
 * queries take a month and a year, plus an optional client id that narrows the result to one
 * client. The receivables queries take only the optional client id, and the per-client drill-downs
 * require it. Most drill-downs return MovimientoReciente rows, so one row shape backs the detail
 * lists. The file also holds announcement (Aviso) reads and writes, and a separate
 * IFiscalRepository for point-of-sale sales and customer records looked up by RFC.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Repositories
{
    public interface IDashboardRepository
    {
        Task<DashboardMetrics> ObtenerMetricasAsync(int mes, int anio, int? clienteId = null);
        Task<DashboardMetrics> ObtenerDashboardInteligenteAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<ChartDataPoint>> ObtenerDatosGraficaAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerMovimientosRecientesAsync(int mes, int anio, int? clienteId = null);
        
        // Drill-down: Specialized Client Dashboards
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasClienteAsync(int idCliente, int mes, int anio);
        /// <summary>
        /// In these per-client methods the client id comes first and is required, before mes and
        /// anio. In the period methods it comes last and is optional, so positional calls must
        /// follow each signature's order.
        /// </summary>
        Task<IEnumerable<MovimientoReciente>> ObtenerCRsClienteAsync(int idCliente, int mes, int anio);
        Task<IEnumerable<TopPlantaItem>> ObtenerVentasPorPlantaAsync(int idCliente, int mes, int anio);

        // Drill-down: Detail Modals
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerCanceladasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerFraudesPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerNotasCreditoPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerPagosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerPagosProveedoresPeriodoAsync(int mes, int anio, int? clienteId = null);
        /// <summary>
        /// Keyed by a financial operation id rather than by period, which lets a payment row drill
        /// down to its invoices.
        /// </summary>
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPorPagoAsync(int financialOperationId);
        Task<IEnumerable<MovimientoReciente>> ObtenerGastosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerComprasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerXmlIngresosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerXmlPagosPeriodoAsync(int mes, int anio, int? clienteId = null);

        // Drill-down: Cuentas por Cobrar (Point-in-time)
        Task<IEnumerable<MovimientoReciente>> ObtenerVencidoCRDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerVencidoFacturasDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerVigenteCRDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerTotalCRDetalleAsync(int? clienteId = null);

        /// <summary>
        /// Returns its own metrics type, DashboardClienteMetrics, instead of the shared
        /// DashboardMetrics.
        /// </summary>
        Task<DashboardClienteMetrics> ObtenerMetricasClienteAsync(int clienteId, int mes, int anio);
        /// <summary>
        /// Active and all announcements are separate queries; implementations decide what counts as
        /// active.
        /// </summary>
        Task<IEnumerable<Aviso>> ObtenerAvisosActivosAsync();
        Task<IEnumerable<Aviso>> ObtenerTodosLosAvisosAsync();
        Task<int> GuardarAvisoAsync(Aviso aviso);
        Task<bool> EliminarAvisoAsync(int id);
    }

    public interface IFiscalRepository
    {
        /// <summary>
        /// A sale lookup needs both the folio and the total, not the folio alone.
        /// </summary>
        Task<POS_Venta> ObtenerVentaPorFolioAsync(int folioId, decimal total);
        Task<FiscalData> ObtenerClientePorRFCAsync(string rfc);
        Task<FiscalData> RegistrarClienteFiscalAsync(FiscalData model);
        /// <summary>
        /// Returns untyped objects, so callers only find the row shape at runtime.
        /// </summary>
        Task<IEnumerable<object>> BuscarClientesAsync(string query);
    }
}
