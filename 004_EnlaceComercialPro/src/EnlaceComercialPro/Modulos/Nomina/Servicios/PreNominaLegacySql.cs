/*
 * PreNominaLegacySql, the reads and writes of the ALIAS pre-payroll (MotorPrenomina.VariablesAlias.cs) and of
 * the loan concepts (MotorPrenomina.ConceptosPrestamo.cs), written from their calls. Their statements are not in
 * the source: each statement member is a compile-only stand-in answering "", so these steps do
 * not run against a database here; the values go as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class PreNominaLegacySql
{
    internal static string Conjuntos => "";
    internal static string Variables => "";
    internal static string PersonalMovimientos => "";
    internal static string VarCached => "";
    internal static string ConceptoNomenclaturas => "";
    internal static string InsertarPreNomina => "";
    internal static string ConfiguracionNomina => "";
    internal static string ReglasConceptos => "";
    internal static string TiposConcepto => "";
    internal static string ConceptosOpcionales => "";
    internal static string DetallesPeriodo => "";
    internal static string InsertarDetalles => "";

    /// <summary>Conjuntos: Tipo, IdCpt y signo (Sg) de cada miembro.</summary>
    internal static Task<IEnumerable<dynamic>> GetConjuntosAsync(SqlConnection db, SqlTransaction? tx) =>
        db.QueryAsync(Conjuntos, transaction: tx);

    /// <summary>Variables: Alias, IdCpt y fórmula (Nom).</summary>
    internal static Task<IEnumerable<dynamic>> GetVariablesAsync(SqlConnection db, SqlTransaction? tx) =>
        db.QueryAsync(Variables, transaction: tx);

    /// <summary>Importes por movimiento: IdVar, IdCpt, Gravado, Exento, Calculo, Grupo y Cantidad.</summary>
    internal static Task<IEnumerable<dynamic>> GetPersonalMovimientosAsync(SqlConnection db, SqlTransaction? tx, int idPeriodo) =>
        db.QueryAsync(PersonalMovimientos, new { p = idPeriodo }, tx);

    /// <summary>Cotizaciones guardadas: IdVar, Tipo y Valor de las variables indicadas.</summary>
    internal static Task<IEnumerable<dynamic>> ReadVarCachedAsync(SqlConnection db, SqlTransaction? tx, int ejercicio, List<int> ids, int claveMes) =>
        db.QueryAsync(VarCached, new { ejercicio, ids, claveMes }, tx);

    internal static Task<IEnumerable<(int, string)>> GetConceptoNomenclaturesAsync(SqlConnection db, SqlTransaction? tx) =>
        db.QueryAsync<(int, string)>(ConceptoNomenclaturas, transaction: tx);

    /// <summary>Inserta las papeletas (p, e, c, i) en una sola llamada.</summary>
    internal static Task<int> InsertPreNominaAsync(SqlConnection db, SqlTransaction? tx, List<object> papeletas) =>
        db.ExecuteAsync(InsertarPreNomina, papeletas, tx);
}
