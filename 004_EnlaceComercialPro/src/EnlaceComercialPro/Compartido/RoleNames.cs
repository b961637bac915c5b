/*
 * Role names the finance (FinanzasController.Paquete.cs) and staff-sync controllers test with IsInRole.
 * Written from their callers: each constant is the role's own name.
 */
namespace EnlaceComercialPro;

public static class RoleNames
{
    public const string CEO = "CEO";
    public const string Ventas = "Ventas";
    public const string Compras = "Compras";
    public const string Sistemas = "Sistemas";
    public const string Coordinador = "Coordinador";
    public const string Finanzas = "Finanzas";
    public const string Interno = "Interno";
}
