/*
 * A catalogue product as PedidosController's catalogo-completo lists it from CES010. Written from
 * its caller's query.
 */
namespace EnlaceComercialPro.Models
{
    public class ProductoCatalogoInventario
    {
        public int UIN { get; set; }
        public string? Codigo { get; set; }
        public string? Descripcion { get; set; }
        public decimal StockDisponible { get; set; }
        public int Producto { get; set; }
    }
}
