/*
 * Name check that the SynoBex Carta Porte freight quote calls (SynoBex.Services.Sql), written from
 * that caller: a value is accepted when it is not blank, fits in max characters and holds only
 * letters, digits, spaces, hyphens and dots.
 */
namespace SynoBex.Services;

public static class Sql
{
    public static bool EsNombrePbaValido(string? valor, int max)
        => !string.IsNullOrWhiteSpace(valor) && valor.Length <= max
           && valor.All(c => char.IsLetterOrDigit(c) || c == ' ' || c == '-' || c == '.');
}
