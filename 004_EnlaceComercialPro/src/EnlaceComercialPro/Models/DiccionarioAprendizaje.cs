/*
 * Stores one learned entry that ties a client's phrase text to a product ID through plain get/set
 * properties, with no validation or duplicate check.
 */
namespace EnlaceComercialPro.Models
{
    public class DiccionarioAprendizaje
    {
        private int _id;
        private int _clienteId;
        /// <summary>
        /// The phrase starts null because the field has no initializer, and it is kept exactly as
        /// assigned.
        /// </summary>
        private string _fraseWhatsApp;
        private int _productId;
        public int Id
        {
            get => _id;
            set => _id = value;
        }

        public int ClienteId
        {
            get => _clienteId;
            set => _clienteId = value;
        }

        public string FraseWhatsApp
        {
            get => _fraseWhatsApp;
            set => _fraseWhatsApp = value;
        }

        public int ProductID
        {
            get => _productId;
            set => _productId = value;
        }

        public string ProductKey { get; set; }

        // The learned line of a customer order (PedidosController aprender-producto).
        public string Codigo { get; set; }
        public string Descripcion { get; set; }
        public decimal Cantidad { get; set; }
        public decimal Precio { get; set; }
        public string Comentario { get; set; }
    }
}
