/*
 * Written from its caller (Intermediarios.CaracterDispmag): the one character the DISPMAG rules take
 * from a text, i.e. the initial of its first word after the format's normalisation (Tokens, Inicial);
 * X when there is no word, as for a missing second surname.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class DispmagFormato
{
    public static char Caracter(string texto)
    {
        var toks = Tokens(texto);
        return toks.Length == 0 ? 'X' : Inicial(toks[0]);
    }
}
