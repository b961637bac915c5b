/*
 * Runs single Dapper queries on caller-supplied connections: payroll concepts and constants
 * through nom, named settings through ecp. Each method returns Dapper's task directly, so the
 * caller owns the connection.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class ConceptosNominaDatos
{
    /// <summary>
    /// Yields null when dbo.Conceptos has no rows or the first row's ClaveSAT is NULL.
    /// </summary>
    public static Task<int?> TieneClaveSatAsync(System.Data.IDbConnection nom) =>
        nom.ExecuteScalarAsync<int?>("SELECT TOP 1 ClaveSAT FROM dbo.Conceptos");

    /// <summary>
    /// conSat picks the column set, so T must map Concepto and Titulo, plus NaturalezaSAT and
    /// Clasificacion when true.
    /// </summary>
    public static Task<IEnumerable<T>> CatalogoAsync<T>(System.Data.IDbConnection nom, bool conSat) =>
        nom.QueryAsync<T>(conSat
            ? "SELECT Concepto, Titulo, NaturalezaSAT, Clasificacion FROM dbo.tblConceptosNomina WITH (NOLOCK) WHERE Status = 1 ORDER BY Concepto"
            : "SELECT Concepto, Titulo FROM dbo.tblConceptosNomina WITH (NOLOCK) WHERE Status = 1 ORDER BY Concepto");

    public static Task<int?> TipoCalculoIsrAsync(System.Data.IDbConnection nom) =>
        nom.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 TipoCalculoIsr FROM dbo.Constantes");

    /// <summary>
    /// Dapper expands claves into one parameter per name, and names missing from dbo.Configuracion
    /// are simply absent from the result.
    /// </summary>
    public static Task<IEnumerable<(string Nombre, string Valor)>> ConfiguracionAsync(System.Data.IDbConnection ecp, List<string> claves) =>
        ecp.QueryAsync<(string, string)>("SELECT Nombre, Valor FROM dbo.Configuracion WHERE Nombre IN @claves", new { claves });
}
