/*
 * One product line a customer ordered before, as PedidosController's historial-productos reads it
 * from SmaSolicitudPartida_zalsazo joined to the catalogue CES010. Written from its caller's query.
 */
namespace EnlaceComercialPro.Models
{
    public class HistorialProductoCliente
    {
        public int? Producto { get; set; }
        public string? ProductoJSON { get; set; }
        public string? Codigo { get; set; }
        public string? Parte { get; set; }
        public string? ProdCodigo { get; set; }
        public string? Descripcion { get; set; }
        public string? Descrip { get; set; }
        public string? ProdNomCon { get; set; }
        public string? ProdCod { get; set; }
        public string? Alias { get; set; }
        public string? ProductoNomCon { get; set; }
        public string? ParteOriginal { get; set; }
        public decimal? PrecioUnitario { get; set; }
        public decimal? Cantidad { get; set; }
        public decimal? CantidadOriginal { get; set; }
        public string? CodigoInterno { get; set; }
        public string? ParNomTec { get; set; }
        public string? ParAlias { get; set; }
        public string? ParAliaDesc { get; set; }
        public string? ParDesec { get; set; }
        public string? ParDesCom { get; set; }
    }
}
