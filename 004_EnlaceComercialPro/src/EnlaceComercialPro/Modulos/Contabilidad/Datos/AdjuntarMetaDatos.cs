/*
 * The document-repository (ADD) metadata joins of the received-CFDI data (XmlRecibidosDatos),
 * written from its callers as the older SATXMLController does each step: the company RFC and the
 * RFC's ADD metadata database come from the lookups already in the build (EmpresaAddExtensiones),
 * and the licensed SELECT template takes the metadata database in its {0} placeholder.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

public static class AdjuntarMetaDatos
{
    public static Task<string> RfcEmpresaAsync(SqlConnection db) => db.RfcPropioAsync();

    public static async Task<string> ResolverPorRfcAsync(SqlConnection db, string rfc) => await db.DbMetaDeRfcAsync(rfc) ?? "";

    public static string Envolver(string plantillaSelect, string addMetaDb) => string.Format(plantillaSelect, addMetaDb);
}
