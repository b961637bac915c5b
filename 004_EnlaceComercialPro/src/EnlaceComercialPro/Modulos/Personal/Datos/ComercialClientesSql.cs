/*
 * Compile-only stand-in for the statements of the commercial-client lookups (ComercialClientesSql,
 * read by ComercialClientesDatos). Its contents are not in the source: every member answers "", so
 * the client search and name lookup do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class ComercialClientesSql
{
    internal static string Buscar => "";
    internal static string Nombre => "";
}
