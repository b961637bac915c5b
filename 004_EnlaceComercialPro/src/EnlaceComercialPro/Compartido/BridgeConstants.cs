/*
 * Constants of the bridge's databases. Written from its caller (FiscalContable): the accounting
 * databases are those whose name starts with "ct", as the source's own SQL finds them
 * (name LIKE 'ct[_A-Z]%' in ContabilidadController, SqlBootstrapService).
 */
namespace EnlaceComercialPro.Services;

public static class BridgeConstants
{
    public const string PrefijoBaseContable = "ct";
}
