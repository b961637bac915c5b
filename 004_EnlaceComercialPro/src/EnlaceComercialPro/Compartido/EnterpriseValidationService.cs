/*
 * Written from its caller (Personal's RrhhNominaEmpresaController): the system key under which the
 * HR screens check a company. HR works on the payroll companies, so it is the payroll catalogue's
 * key in CentroEmpresas.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class EnterpriseValidationService
{
    public const string AccessModuleRrhh = "nomina";
}
