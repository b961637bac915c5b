/*
 * Compile-only piece for the hidden-name member the dispatcher Despacho.DispatchString (selector 28)
 * names on PublicUrlHelper, written from that call. The class holds no text-to-text rule it could
 * be, so it answers "".
 */
namespace EnlaceComercialPro.Services;

public static partial class PublicUrlHelper
{
    internal static string apbf(string a) => "";
}
