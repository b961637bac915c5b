/*
 * Compile-only stand-in for the hidden text table TextosCifrados (read by PestanasFijasDatos and
 * RespaldosDatos). Its contents are not in the source: every entry answers "".
 */
namespace EnlaceComercialPro;

internal static class TextosCifrados
{
    internal static string Leer(int id) => "";
}
