/*
 * How support groups customers, as Crm's Empresas360Service reads it (written from its callers): the
 * RFC under which no single customer stands (the SAT's generic public RFC), so records are not joined
 * through it.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class SoporteAgrupacionOptions
{
    public const string IdExcluidosEmpresa = "XAXX010101000";
}
