/*
 * Carries a help guide that the client sends to be saved, where the id chooses between creating
 * and updating.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Cuerpo que manda el cliente al guardar una guia.
    /// </summary>
    public class AyudaRequest
    {
        /// <summary>Id del documento; 0 = crear nuevo, &gt;0 = actualizar existente.</summary>
        public int Id { get; set; }
        public string ClaveModulo { get; set; } = "";
        public string Titulo { get; set; } = "";
        /// <summary>Markdown del cuerpo de la guia.</summary>
        public string ContenidoMD { get; set; } = "";
        public int Orden { get; set; }
        /// <summary>
        /// New guides start active unless the client sends false.
        /// </summary>
        public bool Activo { get; set; } = true;
    }
}
