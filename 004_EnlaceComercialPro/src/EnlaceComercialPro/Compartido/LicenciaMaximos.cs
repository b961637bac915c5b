/*
 * Stand-in for ILicenseService.ObtenerMaximo, the licence's limit for a ClaveUso (null = no limit).
 * The licence's limits are not in the source; as every licence check here, this stand-in refuses:
 * the limit is 0, so no seat is granted.
 */
namespace EnlaceComercialPro.Services;

public static class LicenciaMaximos
{
    public static int? ObtenerMaximo(this ILicenseService licencia, ClaveUso clave) => 0;
}
