/*
 * Permission names the Carta Porte helpers compare against, written from their callers: the same
 * names the module's [RequiresPermission] attributes give ("TMS", "TMS_Config").
 */
namespace EnlaceComercialPro.Services;

public static class Actions
{
    public const string Tms = "TMS";
    public const string TmsConfig = "TMS_Config";
}
