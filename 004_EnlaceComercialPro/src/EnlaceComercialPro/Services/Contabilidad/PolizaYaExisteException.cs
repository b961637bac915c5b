namespace EnlaceComercialPro.Services.Contabilidad
{
    /// <summary>
    /// Se lanza cuando ya existe una póliza generada para el documento.
    /// </summary>
    public class PolizaYaExisteException : Exception
    {
        public long DocumentId { get; }
        public long PolizaExistenteId { get; }

        public PolizaYaExisteException(long documentId, long polizaExistenteId)
            : base($"El documento {documentId} ya tiene póliza generada (PolizaID: {polizaExistenteId}).")
        {
            DocumentId = documentId;
            PolizaExistenteId = polizaExistenteId;
        }

        /// <summary>
        /// With this constructor, DocumentId and PolizaExistenteId stay zero.
        /// </summary>
        public PolizaYaExisteException(string message) : base(message) { }
    }
}
