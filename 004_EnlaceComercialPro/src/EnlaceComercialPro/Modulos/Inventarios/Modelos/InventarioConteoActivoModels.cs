/*
 * Immutable positional records carry count lines and search results, while mutable classes with
 * settable properties carry the lookups and movement rows; quantities are double, while price and
 * balance are decimal.
 */
using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos
{
    public record ConteoItemDto(string Codigo, double Cantidad);
    
    public record ConteoActivoRow(string Codigo, string Nombre, double Cantidad);
    
    public record ProductoBusquedaRow(long Id, string CodigoBarras, string Nombre, decimal Precio, string Familia, string ClaveUnidad);

    /// <summary>
    /// The zero and empty-string defaults make an unfilled lookup read as blank rather than null.
    /// </summary>
    public class ProductoLookupDto
    {
        public long ProductID { get; set; } = 0;
        public string ProductKey { get; set; } = "";
        public string ProductName { get; set; } = "";
    }

    public class AlmacenLookupDto
    {
        public long DepotID { get; set; } = 0;
        public string DepotName { get; set; } = "";
    }

    public class KardexMovimientoDto
    {
        public DateTime DateTransaction { get; set; }
        /// <summary>
        /// ModuleName and DepotName have no initializer, so they stay null until assigned even
        /// though they are declared non-nullable.
        /// </summary>
        public string ModuleName { get; set; }
        public string? Folio { get; set; }
        public string DepotName { get; set; }
        public long DocumentID { get; set; }
        public double Quantity { get; set; }
        public string? Unit { get; set; }
        public string? BaseUnit { get; set; }
        public double QuantityDoc { get; set; }
        /// <summary>
        /// Saldo is decimal while Quantity and QuantityDoc are double, so arithmetic between them
        /// needs an explicit conversion.
        /// </summary>
        public decimal Saldo { get; set; }
        public string TipoMovimiento { get; set; } = "";
    }
}
