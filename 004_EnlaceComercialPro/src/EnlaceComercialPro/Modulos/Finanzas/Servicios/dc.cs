/*
 * Compile-only stand-in for the code's hidden constant table (dc). Its contents are not in the
 * source: every name answers "", so the role, claim and column it names are not found here.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

internal static class dc
{
    internal static class Roles { internal const string Owner = ""; }
    internal static class Auth { internal const string ClaimSociedad = ""; }
    internal static class ClienteCampos { internal const string DiasCondiciones = ""; }
}
