/*
 * Paths of the bridge service's endpoints. Written from its caller (CambioEmpresaFisicoServicio):
 * the company switch posts to the path the older SystemController posts the same switch to.
 */
namespace EnlaceComercialPro.Services;

public static class BridgeEndpoints
{
    public const string BridgeSetEmpresa = "admin/switch-empresa";
}
