/*
 * The licence limits asked for through ILicenseService.ObtenerMaximo (LicenciaMaximos). Written from
 * its caller, ExpedientesAppTrabajadorController (the worker-app seat limit).
 */
namespace EnlaceComercialPro.Services;

public enum ClaveUso
{
    CupoAppTrabajador,
}
