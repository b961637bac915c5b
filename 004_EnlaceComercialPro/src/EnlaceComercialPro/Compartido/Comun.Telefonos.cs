/*
 * Phone helpers as ConfiguracionServicio calls them (Comun.Utilidades.Telefonos): Digitos keeps only
 * the digits of a number; null gives "".
 */
namespace EnlaceComercialPro.Comun.Utilidades;

public static class Telefonos
{
    public static string Digitos(string? numero) =>
        new string((numero ?? "").Where(char.IsDigit).ToArray());
}
