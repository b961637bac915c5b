/*
 * Pairs a skill's numeric id with its display name.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskSkillDto
{
    public int IdSkill { get; set; }
    public string Nombre { get; set; } = "";
}
