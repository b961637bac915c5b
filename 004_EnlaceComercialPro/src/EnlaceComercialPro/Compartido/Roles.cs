/*
 * The portal role names DashboardScopeResolver tests. Written from its callers.
 */
namespace EnlaceComercialPro.Data;

public static class Roles
{
    public const string Administrador = "Administrador";
    public const string RepresentanteLegal = "RepresentanteLegal";
    public const string Facturacion = "Facturacion";
    public const string SuperAdministrador = "SuperAdministrador";
}
