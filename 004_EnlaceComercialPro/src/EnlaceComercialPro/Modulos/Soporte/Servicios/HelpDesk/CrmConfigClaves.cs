namespace EnlaceComercialPro.Modulos.Soporte;

// Written from HelpDeskController.AutoAsignarPorSkillAsync: the setting holding the skill for auto-assignment,
// named like the routing service's "Soporte:HD:MesaDefaultId".
public static class CrmConfigClaves
{
    public const string HdAutoasignarSkill = "Soporte:HD:AutoasignarSkill";
}
