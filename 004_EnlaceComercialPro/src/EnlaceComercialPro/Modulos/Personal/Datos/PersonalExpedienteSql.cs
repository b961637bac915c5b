/*
 * Compile-only stand-in for the statements of an employee file's documents (PersonalExpedienteSql,
 * read by DocumentosDatos). Its contents are not in the source: every member answers "", so the
 * document list, upload and removal do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class PersonalExpedienteSql
{
    internal static string DocumentosDeExpediente => "";
    internal static string DocumentoDuplicado => "";
    internal static string InsertarDocumento => "";
    internal static string ArchivoDocumento => "";
    internal static string DocumentoParaQuitar => "";
    internal static string QuitarDocumento => "";
}
