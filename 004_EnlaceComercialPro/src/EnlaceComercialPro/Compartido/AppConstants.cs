// Written from its callers (the Crm WhatsApp inbox): the user name written for system actions and
// the administrator role, as the Crm code names them elsewhere ("sistema", CrmRoles.Admin).
namespace EnlaceComercialPro;

public static class AppConstants
{
    public static class System
    {
        public const string SYSTEM_USER = "sistema";
    }

    public static class Roles
    {
        public const string Admin = EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmRoles.Admin;
    }
}
