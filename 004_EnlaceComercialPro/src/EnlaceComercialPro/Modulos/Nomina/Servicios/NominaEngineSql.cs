/*
 * Compile-only stand-in for the statements of the payroll calculation reads (NominaEngineSql, read
 * by NominaEngineService): a calculation's header, its detail records and the company name. Their
 * contents are not in the source: every member answers "", so the payroll register does not run here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class NominaEngineSql
{
    internal static string Calculo => "";
    internal static string Detalles => "";
    internal static string NombreEmpresa => "";
}
