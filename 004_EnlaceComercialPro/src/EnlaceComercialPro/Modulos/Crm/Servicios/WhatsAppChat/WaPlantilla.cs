/*
 * Carries one locally stored WhatsApp template row; name plus language identify it, and
 * NumParametros counts body placeholders.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;

public class WaPlantilla
{
    public string Nombre { get; set; } = "";
    public string Idioma { get; set; } = "";
    public string Estado { get; set; } = "";
    public string? Categoria { get; set; }
    public string? Cuerpo { get; set; }
    public int NumParametros { get; set; }
    public string? Motivo { get; set; }
    public DateTime SyncUtc { get; set; }
}
