/*
 * A customer's last price of a product, as PedidosController's lista-precios-frecuentes reads it
 * from SmaHistorialPreciosClientePedido_zalsazo. Written from its caller's query.
 */
namespace EnlaceComercialPro.Models
{
    public class HistorialPreciosFrecuentes
    {
        public int ProductoId { get; set; }
        public string? Codigo { get; set; }
        public decimal UltimoPrecio { get; set; }
        public DateTime? FechaActualizacion { get; set; }
    }
}
