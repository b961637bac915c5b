/*
 * EnlaceIam.Seguridad.Permisos.Claims, written from its caller (Finanzas Print, FinanzasController.Imprimir.cs):
 * the claim type of one granted permission. The login's claim names are hidden, so the value is
 * chosen, as for the payroll claims in EnlaceSuite.Shared.
 */
namespace EnlaceIam.Seguridad.Permisos;

public static class Claims
{
    public const string TipoPermiso = "permiso";
}
