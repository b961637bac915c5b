namespace EnlaceComercialPro.Models
{
    // Modelo para recibir los datos de la vista de conciliación
    public record ConciliacionRequest
    {
        public int IdMovBanco { get; set; }
        /// <summary>
        /// Nullable, so a bank movement can be submitted with no received payment.
        /// </summary>
        public int? IdPagoRecibido { get; set; }
        public string FolioFinanciero { get; set; }
        public decimal Diferencia { get; set; }
        public string Notas { get; set; }
    }
}
