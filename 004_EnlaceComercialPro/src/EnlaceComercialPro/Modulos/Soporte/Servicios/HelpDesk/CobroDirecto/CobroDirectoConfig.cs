/*
 * Direct-charge settings that CobroDirectoService reads and saves (written from its callers).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;

public class CobroDirectoConfig
{
    public bool Activo { get; set; }
    public int? ProductId { get; set; }
    public string? Codigo { get; set; }
    public string? Nombre { get; set; }
    public decimal Precio { get; set; }
    public decimal Iva { get; set; }
}
