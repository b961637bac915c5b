/*
 * Permission keys that the staff-sync controller (SincroniaPersonalController) names, written from
 * that caller: each is the permission string the module's other controllers spell out.
 */
namespace EnlaceComercialPro.Security;

public static class PermClaves
{
    public const string ModNomina = "Nomina";
    public const string EmpExpedientes = "Empleados.Expedientes";
    public const string EmpCentros = "Empleados.Centros";
}
