/*
 * One delivery note of a customer as PedidosController reads it from dbo.entregas (mis-pedidos,
 * todos-pedidos-cliente, todas-las-plantas). Written from its callers: the columns their queries
 * name. FECHA is the note's yyyyMMddHHmmss text.
 */
namespace EnlaceComercialPro.Models
{
    public class HistorialEntrega
    {
        public long ID_NOTA { get; set; }
        public long? CLIENTE { get; set; }
        public string? FECHA { get; set; }
        public string? MONEDA { get; set; }
        public string? FORMA_PAGO { get; set; }
        public string? METODO_PAGO { get; set; }
        public decimal? TOTAL { get; set; }
    }
}
