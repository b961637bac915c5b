/*
 * Permission names the CRM configuration checks, written from its caller; they follow the
 * "CrmConfiguracion.*" names its RequiresPermission and the templates controller use.
 */
namespace EnlaceComercialPro.Modulos.Crm;

public static class EcpPermisos
{
    public static class CrmConfiguracion
    {
        public const string Gestionar = "CrmConfiguracion.Gestionar";
    }
}
