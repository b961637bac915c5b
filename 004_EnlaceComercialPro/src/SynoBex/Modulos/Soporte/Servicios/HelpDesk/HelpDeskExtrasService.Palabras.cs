/*
 * The title words that merge suggestions compare (written from its caller): like the similar-ticket
 * search, words of four or more characters; here lower-cased, so titles that differ only in case
 * share their words.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

public partial class HelpDeskExtrasService
{
    private static HashSet<string> PalabrasAsuntoParaMerge(string? titulo)
        => (titulo ?? "").Split(' ', StringSplitOptions.RemoveEmptyEntries)
            .Where(p => p.Length >= 4).Select(p => p.ToLowerInvariant()).ToHashSet();
}
