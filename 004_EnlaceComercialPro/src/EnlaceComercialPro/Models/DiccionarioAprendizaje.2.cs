namespace EnlaceComercialPro.Models
{
    public class DiccionarioAprendizaje
    {
        public int Id { get; set; }
        public int ClienteId { get; set; }
        /// <summary>
        /// Nothing here limits a phrase to one row per client.
        /// </summary>
        public string FraseWhatsApp { get; set; }
        public string ProductKey { get; set; }
    }
}
