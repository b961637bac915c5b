/*
 * Compile-only piece for the five hidden-name members the dispatcher Despacho.DispatchString (selectors
 * 234 to 238) names on FinanzasController. Five helpers of the controller have their shape and
 * nothing shows which is which, so each answers the empty value.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

public partial class FinanzasController
{
    internal static string cfjn(string? a) => "";

    internal static string cfjo(string? a) => "";

    internal static string cfjp(string? a) => "";

    internal static string cfjq(string? a) => "";

    internal static string cfjr(string? a) => "";
}
