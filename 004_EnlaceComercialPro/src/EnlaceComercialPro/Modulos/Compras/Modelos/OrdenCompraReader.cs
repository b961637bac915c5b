/*
 * Row models for purchase-order reporting: one aggregated KPI row, budget consumption per axis,
 * and budget catalog entries. They hold values only and do no calculation.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    /// <summary>Fila KPI agregada de O.C. del modulo Compras.</summary>
    public sealed class OcKpiRow
    {
        /// <summary>
        /// Counts are int and monetary figures are decimal, so SinFacturar is a count of orders and
        /// PorPagarMonto is an amount.
        /// </summary>
        public int Total { get; set; }
        public int Pendientes { get; set; }
        public int Parciales { get; set; }
        public int Recibidas { get; set; }
        public int Facturadas { get; set; }
        public int Pagadas { get; set; }
        public int SinFacturar { get; set; }
        public decimal PorPagarMonto { get; set; }
        public decimal MontoTotal { get; set; }
    }

    /// <summary>Consumo de presupuesto por eje.</summary>
    public sealed class PresupuestoConsumoFila
    {
        public int IdEje { get; set; }
        public int NumOrdenes { get; set; }
        /// <summary>
        /// Comprometido and Facturado are kept as separate totals for the same IdEje and
        /// NumOrdenes.
        /// </summary>
        public decimal Comprometido { get; set; }
        public decimal Facturado { get; set; }
    }

    public sealed class PresupuestoCatalogoFila
    {
        public int Id { get; set; }
        /// <summary>
        /// Nombre starts as an empty string, while Detalle may be null.
        /// </summary>
        public string Nombre { get; set; } = "";
        public string? Detalle { get; set; }
    }
}
