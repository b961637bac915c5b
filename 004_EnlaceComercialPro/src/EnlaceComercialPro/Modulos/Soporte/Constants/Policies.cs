namespace EnlaceComercialPro.Modulos.Soporte.Constants;

// Written from HelpDeskController: the help-desk write policy, under the name the policies are registered with.
public static class Policies
{
    public static class Crm
    {
        public const string HelpDeskWrite = "Crm.HelpDeskWrite";
    }
}
