/*
 * Compile-only stand-in for the compressed string literals of the IDSE tasks (their date formats).
 * They are hidden values: nothing is decompressed and every call answers "", so the run times are
 * written in the default date format.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

internal static class StringCompressor
{
    internal static string Decompress(byte[] datos) => "";
}
