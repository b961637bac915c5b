/*
 * Compile-only stand-in for the code's hidden text table TextosCifrados (SQL texts of RespaldosDatos
 * and PestanasFijasDatos through Leer; ImportFitController.Restaurar.cs through Obtener). Its contents are not
 * in the source: every id answers "", so a job that needs one of these texts does not work here.
 */
internal static class TextosCifrados
{
    internal static string Leer(int id) => "";
    internal static string Obtener(int id) => "";
}
