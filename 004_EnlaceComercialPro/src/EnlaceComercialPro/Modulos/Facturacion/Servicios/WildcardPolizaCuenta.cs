/*
 * The account text of an entry definition as PolizaCobroDefinicion reads it, written from that
 * caller on PolizaCobroReglas.ParsearCuenta: the account digits before "|" and the wildcard code
 * after it (null without one). The codes of the bank and customer wildcards are not in the source:
 * compile-only, each answers "", so no code matches them and such a line is refused.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static class WildcardPolizaCuenta
{
    public static string Banco => "";
    public static string ClientesCxc => "";

    public static (string Raiz, string? Code) Split(string cuentaDef) => PolizaCobroReglas.ParsearCuenta(cuentaDef);
}
