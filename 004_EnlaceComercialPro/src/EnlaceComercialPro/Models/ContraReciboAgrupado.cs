/*
 * Groups one counter-receipt's header fields with its invoices, held as FacturaMini items.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Models
{
    public record ContraReciboAgrupado
    {
        public int idContraRecibo { get; set; }
        /// <summary>
        /// Declared as object, so its runtime type depends on whatever value is assigned.
        /// </summary>
        public object fechaCR { get; set; }
        public string planta { get; set; }
        public string cliente { get; set; }
        public decimal totalCR { get; set; }
        public List<FacturaMini> facturas { get; set; }
    }
}
