/*
 * Carries one reply template, with its name, body, optional category and shortcut, and an active
 * flag that defaults to true.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskPlantillaDto
{
    public int IdPlantilla { get; set; }
    public string Nombre { get; set; } = "";
    public string Cuerpo { get; set; } = "";
    public string? Categoria { get; set; }
    public bool Activa { get; set; } = true;
    public string? Atajo { get; set; }
}
