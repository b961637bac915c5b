/*
 * Compile-only stand-in for the code's hidden text table TextosCifrados.Leer (SQL texts of
 * RespaldosDatos and PestanasFijasDatos). Its contents are not in the source: every id answers "",
 * so a job that needs one of these texts does not work here.
 */
internal static class TextosCifrados
{
    internal static string Leer(int id) => "";
}
