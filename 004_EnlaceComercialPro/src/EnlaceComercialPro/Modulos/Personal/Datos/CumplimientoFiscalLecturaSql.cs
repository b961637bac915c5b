/*
 * Compile-only stand-in for the statements of the compliance checks (CumplimientoFiscalLecturaSql,
 * read by CumplimientoFiscalLecturaDatos). Its contents are not in the source: every member answers
 * "", so these checks do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class CumplimientoFiscalLecturaSql
{
    internal static string ExistenciaExpedienteFiscal => "";
    internal static string ExistenciaConstanciaInfonavit => "";
    internal static string RfcEmpresaComercial => "";
}
