/*
 * Action letters of the desktop ERP's pseudo-desktop call (FacturasSDKController.EnlazarBancor.cs), written from
 * that caller. The letters are not in the source: compile-only, each answers "".
 */
namespace EnlaceSuite.Shared.AccionesDesktop;

public static class AccionesDesktopSdk
{
    public static string Pedido => "";
    public static string Transpaso => "";
    public static string FacturaElectronica => "";
    public static string FacturaExenta => "";
}
