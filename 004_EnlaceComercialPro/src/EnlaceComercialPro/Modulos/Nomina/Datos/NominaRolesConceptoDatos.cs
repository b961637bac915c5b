/*
 * Concept numbers configured by key in the commercial database, for NominaRolesConcepto.EstadoAsync.
 * The statement is one of ConceptosNominaSql's, whose text is not in the source.
 */
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class NominaRolesConceptoDatos
{
    public static Task<IEnumerable<(string Clave, string Numero)>> NumerosPorClaveAsync(System.Data.IDbConnection ecp, List<string> claves) =>
        ecp.QueryAsync<(string Clave, string Numero)>(ConceptosNominaSql.NumerosPorClaveSql, new { claves });
}
