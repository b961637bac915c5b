/*
 * Compile-only piece for the two hidden-name members the dispatcher Despacho.TextoDeObjeto (selectors 7, 8) names
 * on FacturasSDKController, written from those calls. Three value-to-text helpers of the controller
 * could be them and nothing shows which, so both answer "".
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        internal static string chpe(object a) => "";

        internal static string chpb(object a) => "";
    }
}
