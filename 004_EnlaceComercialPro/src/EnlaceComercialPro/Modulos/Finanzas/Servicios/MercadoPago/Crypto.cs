/*
 * Compile-only stand-in for the code's hidden string table (Crypto.Kv). Its contents are not in
 * the source: every id answers "", so the token setting, secrets file name and search suffix the
 * client reads from it are empty here and the client stays unconfigured.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

internal static class Crypto
{
    internal static string Kv(int id) => "";
}
