/*
 * Describes a support team by its name, optional description, active flag and number of members.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskEquipoDto
{
    public int IdEquipo { get; set; }
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    public bool Activo { get; set; }
    public int MiembrosCount { get; set; }
}
