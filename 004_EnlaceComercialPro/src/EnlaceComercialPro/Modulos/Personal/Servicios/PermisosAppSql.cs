/*
 * Compile-only stand-in for the statements of the worker-app centre scope (PermisosAppSql, read by
 * PermisosAppService). Their text is not in the source: every member answers "".
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

internal static class PermisosAppSql
{
    internal static string TieneFiltroCentro => "";
    internal static string CentroIdsPermitidos => "";
}
