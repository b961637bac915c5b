/*
 * Plan names as ConfiguracionServicio compares them (case-insensitively) with LicenseInfo.Plan.
 * Written from its caller: the Omega plan, whose trial counts as a full licence.
 */
namespace EnlaceComercialPro.Comun.Modulos.Planes;

public static class PlanCatalogo
{
    public const string Omega = "Omega";
}
