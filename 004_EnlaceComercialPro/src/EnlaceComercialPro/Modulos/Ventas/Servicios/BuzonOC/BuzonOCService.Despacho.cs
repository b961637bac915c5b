/*
 * Compile-only piece for the hidden-name member the dispatcher Despacho.DispatchString (selector 48)
 * names on BuzonOCService, written from that call. Several text helpers of the service could be it
 * and nothing shows which, so it answers "".
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        internal static string asjw(string a) => "";
    }
}
