/*
 * Holds one catalog mapping row that links a Clave to a license ProductID and an optional policy
 * Codigo and Nombre.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>Una fila del mapeo Catálogo Enlace ↔ ProductID licencia ↔ Codigo póliza.</summary>
    public class MapeoRowDto
    {
        public string Clave { get; set; } = null!;
        public int ProductID { get; set; }
        public string? Codigo { get; set; }
        public string? Nombre { get; set; }
    }
}
