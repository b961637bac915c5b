/*
 * Holds a reduced movement row used for analysis, and the result of checking a stock trigger's
 * state.
 */
using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos
{
    public class KardexFilaAnalisis
    {
        public DateTime DateTransaction { get; set; }
        public double Quantity { get; set; }
        public string ModuleName { get; set; }
        public string DepotName { get; set; }
    }

    /// <summary>
    /// Installed defaults to true and Mensaje to null, so a caller sets them only when it has
    /// something else to report.
    /// </summary>
    public record TriggerStatusResult(bool Enabled, int DocumentId, bool Installed = true, string? Mensaje = null);
}
