/*
 * The permission names the module's controllers put in [RequiresPermission]: the same literal the
 * other product controllers use ("ProductosSDK"). Written from its callers.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

internal static class Perms
{
    public const string ProductosSDK = "ProductosSDK";
}
