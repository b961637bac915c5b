/*
 * Carries a trip's cost comparison: concept lines with projected, real and variation amounts, plus
 * totals for projected and real cost, quoted and charged price, and projected and real profit.
 * Flags tell whether the real cost or the profit rests on estimates, and whether income comes from
 * the charged amount rather than the quote.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class TmsResumen
{
    public sealed class Linea
    {
        public string Concepto { get; set; } = "";
        public decimal Proyectado { get; set; }
        public decimal Real { get; set; }
        public decimal Variacion { get; set; }
        /// <summary>El costo real de esta línea no está confirmado todavía.</summary>
        public bool Estimado { get; set; }
    }

    /// <summary>
    /// Starts as an empty list, so a summary without concepts never holds null here.
    /// </summary>
    public List<Linea> Conceptos { get; set; } = new();
    public decimal CostoProyectado { get; set; }
    public decimal CostoReal { get; set; }
    public decimal PrecioCotizado { get; set; }
    /// <summary>Precio cobrado. 0 = sin monto cobrado todavía.</summary>
    public decimal Cobrado { get; set; }
    /// <summary>Tasa IVA de los costos no comprobados (0 = no toca).</summary>
    public decimal TasaIvaCostos { get; set; }
    /// <summary>True si CostoReal reúne costos reales, personalizados y estimados; false si todo son reales o personalizados.</summary>
    public bool CostoRealTieneEstimados { get; set; }
    public decimal UtilidadProyectada { get; set; }
    public decimal UtilidadReal { get; set; }
    public decimal VariacionCosto { get; set; }
    /// <summary>% del costo real que respalda el precio (ingreso / costo real).</summary>
    public decimal PctRespaldado { get; set; }
    /// <summary>True si el ingreso es el cobrado del viaje (facturado/cierre), no el precio cotizado.</summary>
    public bool TieneCobrado { get; set; }

    // UtilidadEsEstimada: true si el precio es estimado y la utilidad, por tanto, también.
    public bool UtilidadEsEstimada { get; set; }
}
