/*
 * Module codes the callers name as ModulosAutorizados.Sistema.*, written from them: each code is
 * its own name, as the module codes of the RequiresModule attributes are (MOD_PROVEEDORES, ...).
 */
namespace EnlaceComercialPro.RoleLogin;

public static class ModulosAutorizados
{
    public static class Sistema
    {
        public const string MOD_COMPRAS_PRESUPUESTO = "MOD_COMPRAS_PRESUPUESTO";
    }
}
