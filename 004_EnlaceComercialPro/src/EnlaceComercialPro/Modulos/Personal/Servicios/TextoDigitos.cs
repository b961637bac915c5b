/*
 * string.Digits(), called by AppTrabajadorService: only the digits of a phone number or PIN.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

internal static class TextoDigitos
{
    internal static string Digits(this string s) => new((s ?? "").Where(char.IsDigit).ToArray());
}
