/*
 * Queries behind the sales and billing dashboards and the notice board. Nearly every query takes a
 * month and a year, plus an optional trailing client id that narrows it to one client. Detail
 * lists of invoices, cancellations, credit notes, payments, expenses, purchases and XML records
 * all share the MovimientoReciente row type. The overdue, current and total receivable details
 * take only the optional client and no period. Notices are read as active or as all, saved with an
 * int result, and deleted by id with a bool result.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Repositories
{
    public interface IDashboardRepository
    {
        /// <summary>
        /// Both metrics entry points share one signature and return DashboardMetrics.
        /// </summary>
        Task<DashboardMetrics> ObtenerMetricasAsync(int mes, int anio, int? clienteId = null);
        Task<DashboardMetrics> ObtenerDashboardInteligenteAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<ChartDataPoint>> ObtenerDatosGraficaAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerMovimientosRecientesAsync(int mes, int anio, int? clienteId = null);
        /// <summary>
        /// Client-focused queries put a required client id first, ahead of month and year, unlike
        /// the optional trailing id used elsewhere.
        /// </summary>
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasClienteAsync(int idCliente, int mes, int anio);
        Task<IEnumerable<MovimientoReciente>> ObtenerCRsClienteAsync(int idCliente, int mes, int anio);
        Task<IEnumerable<TopPlantaItem>> ObtenerVentasPorPlantaAsync(int idCliente, int mes, int anio);
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerCanceladasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerFraudesPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerNotasCreditoPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerPagosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerPagosProveedoresPeriodoAsync(int mes, int anio, int? clienteId = null);
        /// <summary>
        /// Looks up invoices by financial operation id rather than by period.
        /// </summary>
        Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPorPagoAsync(int financialOperationId, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerGastosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerComprasPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerXmlIngresosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerXmlPagosPeriodoAsync(int mes, int anio, int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerVencidoCRDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerVencidoFacturasDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerVigenteCRDetalleAsync(int? clienteId = null);
        Task<IEnumerable<MovimientoReciente>> ObtenerTotalCRDetalleAsync(int? clienteId = null);
        /// <summary>
        /// Takes a required client id and returns the separate DashboardClienteMetrics type.
        /// </summary>
        Task<DashboardClienteMetrics> ObtenerMetricasClienteAsync(int clienteId, int mes, int anio);
        Task<IEnumerable<Aviso>> ObtenerAvisosActivosAsync();
        Task<IEnumerable<Aviso>> ObtenerTodosLosAvisosAsync();
        Task<int> GuardarAvisoAsync(Aviso aviso);
        Task<bool> EliminarAvisoAsync(int id);
    }
}
