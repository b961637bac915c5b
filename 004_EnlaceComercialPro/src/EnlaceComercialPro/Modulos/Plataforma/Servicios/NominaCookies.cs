/*
 * Name of the cookie that remembers the payroll database chosen for one bridge company.
 * Written from its caller, NominaCompanyContext.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class NominaCookies
{
    public static string NombreParaBridge(string bridgeId)
        => EnlaceComercialPro.Modulos.Nomina.Servicios.NominaCompanySelectionFlow.Cookie + "_" + bridgeId.Trim();
}
