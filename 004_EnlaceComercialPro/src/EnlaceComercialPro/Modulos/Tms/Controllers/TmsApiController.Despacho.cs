/*
 * The hidden-name member the dispatcher Despacho.DispatchString (selector 75) names on TmsApiController,
 * written from that call: it is the controller's only text-to-text helper, SoloDigitos.
 */
namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    public partial class TmsApiController
    {
        internal static string Digitos(string t) => SoloDigitos(t);
    }
}
