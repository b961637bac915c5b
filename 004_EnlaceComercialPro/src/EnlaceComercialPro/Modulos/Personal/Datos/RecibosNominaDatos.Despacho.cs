/*
 * Compile-only piece for the two hidden-name members the dispatcher Despacho.DispatchString (selectors
 * 200, 201) names on RecibosNominaDatos, written from those calls. The class holds one text rule of
 * that shape (SatDesc) for two names, and nothing shows which is which, so both answer "".
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static partial class RecibosNominaDatos
{
    internal static string brvh(string a) => "";

    internal static string brvg(string a) => "";
}
