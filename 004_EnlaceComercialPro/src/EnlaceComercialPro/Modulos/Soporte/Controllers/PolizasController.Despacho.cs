/*
 * Compile-only piece for the hidden-name helpers the dispatchers Despacho.DispatchString (selectors 91,
 * 92) and Despacho.TextoDeDecimalNulo (selector 1) name on PolizasController, written from those calls. What they do
 * is not in the source, so they answer "".
 */
namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class PolizasController
    {
        internal static string bgck(string? s) => "";

        internal static string TextoDeDecimal(decimal? d) => "";

        internal static string TextoDeTipo(string? tp) => "";
    }
}
