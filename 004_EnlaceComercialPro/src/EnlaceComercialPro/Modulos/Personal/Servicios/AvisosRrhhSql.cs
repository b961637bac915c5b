/*
 * Compile-only stand-in for the statement that lists a company's HR users (AvisosRrhhSql, read by
 * AvisosRrhh). Its text is not in the source: the member answers "", so HR notices are not sent here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

internal static class AvisosRrhhSql
{
    internal static string Destinatarios => "";
}
