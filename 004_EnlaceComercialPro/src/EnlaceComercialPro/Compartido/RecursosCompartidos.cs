/*
 * RecursosCompartidos, written from its caller (FinanzasController.Cobranza.cs): Texto and Numero are a
 * hidden string/number table (contents not in the source): compile-only, they answer "" and 0.
 * SanitizeToken keeps a value safe as a file-path segment: what the pattern matches is replaced.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

public static class RecursosCompartidos
{
    public static string Texto(int id) => "";

    public static int Numero(int id) => 0;

    // With no pattern given (the hidden table answers ""), anything but letters, digits, '-' and '_' is replaced.
    public static string SanitizeToken(string? valor, string? patron, string? reemplazo)
        => Regex.Replace(valor ?? "", string.IsNullOrEmpty(patron) ? "[^A-Za-z0-9_-]" : patron, reemplazo ?? "");
}
