/*
 * Row models for applying a price list. A header names the supplier entity and a Via string. Each
 * selected item carries the product and its new cost price.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    /// <summary>Cabecera de la lista de precios a aplicar.</summary>
    public sealed class PrecioSubmitCabecera
    {
        public long SupplierEntityID { get; set; }
        /// <summary>
        /// Via starts as an empty string rather than null.
        /// </summary>
        public string Via { get; set; } = "";
    }

    /// <summary>Un renglón seleccionado a aplicar en la lista de precios.</summary>
    public sealed class PrecioSubmitItemAplicar
    {
        public long Id { get; set; }
        public long ProductID { get; set; }
        public decimal CostPriceNew { get; set; }
        public string? RefSupplier { get; set; }
        /// <summary>
        /// Vig, Unidad and Moneda are optional strings and Minimo is nullable, so an item may omit
        /// any of them.
        /// </summary>
        public string? Vig { get; set; }
        public string? Unidad { get; set; }
        public decimal? Minimo { get; set; }
        public string? Moneda { get; set; }
    }
}
