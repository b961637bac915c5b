/*
 * Compile-only stand-in for the statements NominaRolesConcepto reads (ConceptosNominaSql): whether
 * the company's payroll XML carries the SAT concept codes, whether ISR goes on the Normal
 * concept, and the concept numbers configured by key. Their contents are not in the source: every
 * member answers "", so the concepts-by-role check does not run here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Datos;

internal static class ConceptosNominaSql
{
    internal static string ConceptosFelNominaXmlSql => "";
    internal static string IsrFelSql => "";
    internal static string NumerosPorClaveSql => "";
}
