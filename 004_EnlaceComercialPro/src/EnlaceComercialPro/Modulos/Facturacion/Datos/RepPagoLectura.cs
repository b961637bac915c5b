/*
 * Compile-only stand-in for the payment-complement read statements (RepPagoLectura, read by
 * PagosTimbrarDatos). Its contents are not in the source: every member answers "", so the
 * payment header read before stamping does not run here.
 */
namespace Kepler.Timbrado.Pagos;

internal static class RepPagoLectura
{
    internal static string CabeceraSQL => "";
}
