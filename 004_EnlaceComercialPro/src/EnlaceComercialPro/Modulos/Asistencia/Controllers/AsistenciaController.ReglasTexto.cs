/*
 * Compile-only piece for the members the dispatchers Despacho.DispatchString (selectors 293 to 297) and
 * Despacho.TextoDeEntero (selector 13) name on AsistenciaController, written from those calls: the hidden-name
 * text rules dcnn, dcnq, dcnm, dcnh, the rule DiasXl and the hidden nested class nfq. Many text
 * helpers of the controller could be them and nothing shows which, so they answer "".
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    internal static string dcnn(string a) => "";

    internal static string dcnq(string a) => "";

    internal static string DiasXl(string a) => "";

    internal static string dcnm(string a) => "";

    internal static string dcnh(string a) => "";

    internal static class nfq
    {
        internal static string dcnx(int a) => "";
    }
}
