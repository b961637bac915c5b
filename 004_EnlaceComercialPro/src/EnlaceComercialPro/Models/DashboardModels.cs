/*
 * Holds decimal totals for a dashboard, along with flags, double-valued trends and lists of
 * per-customer, per-month, per-plant and per-transaction rows. DashboardMetrics is the root object
 * and nests the MonthlyAccumulation, TopClienteItem and TopClienteUnified lists. TopPlantaItem,
 * ChartDataPoint and MovimientoReciente are separate row shapes. None of the types contain logic,
 * so every value is set from outside through the public setters.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Models
{
    public class DashboardMetrics
    {
        public decimal VentasMes { get; set; }
        public decimal VentasNetasMes { get; set; }
        public decimal CobranzaMes { get; set; }
        public decimal CanceladasMes { get; set; }
        public decimal VentasCanceladasMesSiguiente { get; set; }
        public decimal CanceladasAño { get; set; }
        public decimal NotasCreditoMes { get; set; }
        public decimal NotasCreditoAño { get; set; }
        public decimal VentasNetasAño { get; set; }
        public decimal MetaVentasMes { get; set; }
        /// <summary>
        /// Nothing here links this flag to MetaVentasMes or checks it, so whoever fills the object
        /// decides how the two relate.
        /// </summary>
        public bool MetaVentasManual { get; set; }
        public decimal MetaCobranzaMes { get; set; }
        public bool MetaCobranzaManual { get; set; }
        public decimal SaldoVencidoCR { get; set; }
        public decimal SaldoVencidoFacturas { get; set; }
        public decimal SaldoVigenteCR { get; set; }
        public decimal SaldoTotalCR { get; set; }
        public decimal VentasAño { get; set; }
        public decimal CobranzaAño { get; set; }
        public decimal GastosMes { get; set; }
        public decimal GastosAño { get; set; }
        public decimal ComprasMes { get; set; }
        public decimal ComprasAño { get; set; }
        public decimal PagosMes { get; set; }
        public decimal PagosAño { get; set; }
        public decimal XmlIngresosMes { get; set; }
        public decimal XmlIngresosAño { get; set; }
        public decimal XmlPagosMes { get; set; }
        public decimal XmlPagosAño { get; set; }
        
        // Comparativos
        public decimal VentasMesAnteriorAnio { get; set; }
        public decimal CobranzaMesAnteriorAnio { get; set; }
        public decimal GastosMesAnteriorAnio { get; set; }
        public decimal ComprasMesAnteriorAnio { get; set; }
        public decimal SaldoTotalCRAnioAnterior { get; set; }
        /// <summary>
        /// This class never reads this flag, so its effect on the comparison fields above depends
        /// on the code that fills and renders them.
        /// </summary>
        public bool EsComparativoMTD { get; set; }

        /// <summary>
        /// Each list starts empty so a view can loop over it without a null check, but a setter can
        /// still assign null.
        /// </summary>
        public List<MonthlyAccumulation> AcumuladoMensual { get; set; } = new();
        public List<TopClienteItem> TopClientes { get; set; } = new();
        public List<TopClienteItem> TopClientesCR { get; set; } = new();
        public List<TopClienteUnified> TopClientesUnified { get; set; } = new();
        /// <summary>
        /// These are doubles while the amounts are decimals, so arithmetic that mixes the two needs
        /// an explicit cast.
        /// </summary>
        public double TendenciaVentas { get; set; }
        public double TendenciaCobranza { get; set; }
    }

    public class TopClienteItem
    {
        public int BusinessEntityID { get; set; }
        /// <summary>
        /// Unlike NombreMes, this string has no default and stays null until it is set.
        /// </summary>
        public string Nombre { get; set; }
        public decimal Monto { get; set; }
        public double PorcentajeRelativo { get; set; }
    }

    public class TopClienteUnified
    {
        public int BusinessEntityID { get; set; }
        public string Nombre { get; set; }
        /// <summary>
        /// One row carries both amounts for a BusinessEntityID, and any amount or percentage that
        /// is never set stays 0.
        /// </summary>
        public decimal MontoFactura { get; set; }
        public decimal MontoCR { get; set; }
        public double PorcentajeFactura { get; set; }
        public double PorcentajeCR { get; set; }
    }

    public class MonthlyAccumulation
    {
        /// <summary>
        /// Mes has no range check, and NombreMes is set separately, so nothing keeps the two
        /// consistent.
        /// </summary>
        public int Mes { get; set; }
        public string NombreMes { get; set; } = string.Empty;
        public decimal Ventas { get; set; }
        public decimal VentasCorte { get; set; }
        public decimal Cobranza { get; set; }
        public decimal CobranzaCorte { get; set; }
        public decimal Gastos { get; set; }
        public decimal Compras { get; set; }
    }

    public class TopPlantaItem
    {
        public string Planta { get; set; }
        public decimal Monto { get; set; }
    }

    public class ChartDataPoint
    {
        public string Etiqueta { get; set; }
        public decimal Ingresos { get; set; }
        public decimal Egresos { get; set; }
    }

    public class MovimientoReciente
    {
        public string Folio { get; set; }
        public string FolioREP { get; set; }
        public string Cliente { get; set; }
        public decimal Monto { get; set; }
        /// <summary>
        /// When unset, Fecha is DateTime.MinValue rather than null, unlike the nullable dates
        /// below, which stay null.
        /// </summary>
        public DateTime Fecha { get; set; }
        public string Estado { get; set; }
        public string Tipo { get; set; }
        public decimal MontoTotal { get; set; }
        public string UUID { get; set; }
        public bool EsCancelada { get; set; }
        /// <summary>
        /// Nullable ids let an absent link be told apart from an id of 0.
        /// </summary>
        public int? IdContraRecibo { get; set; }
        public int? FinancialOperationID { get; set; }
        public DateTime? FechaVencimiento { get; set; }
        public int? DiasCredito { get; set; }
        public string Planta { get; set; }
        public DateTime? FechaFactura { get; set; }
        public DateTime? ContraReciboFecha { get; set; }
    }
}
