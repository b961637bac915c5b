/*
 * Shapes for a purchase requisition header, its lines and a minimal supplier record. The header
 * tracks its state as an Estado string, with by/at fields for creation, authorization and
 * conversion; only the creation pair is non-nullable. Each line sets what is needed
 * (CantidadNecesaria, with optional CantidadBruta and Existencia) against what is bought (product,
 * supplier, quantity, price, tax rate), and can carry a purchase-order link.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    // ---------------- Records para RecReq ----------------

    public sealed class RecReqRow
    {
        public int RequisicionID { get; set; }
        public int? MenuID { get; set; }
        public string? Menu { get; set; }
        public int IdPlanta { get; set; }
        public string? Planta { get; set; }
        public int? DepotID { get; set; }
        public string? Almacen { get; set; }
        public string Estado { get; set; } = "";
        public decimal CostoEstimado { get; set; }
        public string? CreadaPor { get; set; }
        public DateTime CreadaEn { get; set; }
        public string? AutorizadaPor { get; set; }
        public DateTime? AutorizadaEn { get; set; }
        public string? AutorizoComo { get; set; }
        public string? ConvertidaPor { get; set; }
        public DateTime? ConvertidaEn { get; set; }
        public bool DescontoExistencia { get; set; }
        public decimal? CostoTeorico { get; set; }
    }

    public sealed class RecReqLinRow
    {
        public int LineaID { get; set; }
        public int InsumoID { get; set; }
        public string Insumo { get; set; } = "";
        public string UnidadPrecio { get; set; } = "";
        /// <summary>
        /// Nullable decimals keep an unset value apart from zero, so null and 0 carry different
        /// meanings.
        /// </summary>
        public decimal? CantidadNecesaria { get; set; }
        public int? ProductID { get; set; }
        public string? ProductoClave { get; set; }
        public string? ProductoNombre { get; set; }
        public int? ProveedorID { get; set; }
        public string? Proveedor { get; set; }
        public string? Criterio { get; set; }
        public decimal? CantidadCompra { get; set; }
        public decimal? PrecioCompra { get; set; }
        public decimal? TasaIva { get; set; }
        public decimal? CostoEstimado { get; set; }
        public string? Motivo { get; set; }
        public long? OcDocumentId { get; set; }
        public string? OcFolio { get; set; }
        public bool OcBorrada { get; set; }
        public decimal? CantidadBruta { get; set; }
        public decimal? Existencia { get; set; }
        public decimal? PrecioAutorizado { get; set; }
    }

    /// <summary>
    /// Id is long, while the line's ProveedorID is int?, so a value copied from one to the other
    /// must fit in an int.
    /// </summary>
    public sealed class ProveedorConRfc
    {
        public long Id { get; set; }
        public string Nombre { get; set; } = "";
    }
}
