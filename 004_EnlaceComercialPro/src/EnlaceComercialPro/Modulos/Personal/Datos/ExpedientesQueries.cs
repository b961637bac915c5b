/*
 * The queries ExpedientesRecibosNominaController names, written from its calls: they join the
 * built data classes (ExpedientesDatos, RecibosNominaDatos) and read dbo.ExpedientesEmpleados and
 * dbo.NominasSat with the columns the module's own SQL uses for them; every value is a parameter.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

internal static class ExpedientesQueries
{
    public static Task<bool> TablasExisten(SqlConnection db) => ExpedientesDatos.TablasAsync(db);

    /// <summary>RFC y nombre del expediente; (null, null) si no existe.</summary>
    public static Task<(string? Rfc, string? Nombre)> EmpleadaPorId(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? Rfc, string? Nombre)>(
            "SELECT Rfc, NombreCompleto FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id });

    /// <summary>Trae a la caché los recibos de la empresa comercial de mismo RFC; cuántos llegaron.</summary>
    public static Task<int> EmpresaComercialId(SqlConnection db, string? comercialDb) =>
        RecibosNominaDatos.SincronizarAsync(db, comercialDb);

    public static async Task<bool> SoportaImporteLiquido(SqlConnection db) =>
        await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('dbo.NominasSat', 'ImporteLiquido') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>Recibos del empleado por RFC, del más reciente al más antiguo (todas las columnas de NominasSat).</summary>
    public static Task<IEnumerable<dynamic>> RecibosProducto(SqlConnection db, string? rfc, string? nombre, bool soportaImporteLiquido) =>
        RecibosNominaDatos.DeEmpleadoAsync(db, null, string.IsNullOrWhiteSpace(rfc) ? null : rfc.Trim(), true);

    public static Task<DateTime?> UltimoRecibo(SqlConnection db) => RecibosNominaDatos.UltimaFechaPagoAsync(db);

    public static Task<(byte[]? Xml, string? Uuid)> XmlReciboInfo(SqlConnection db, int reciboId) =>
        db.QueryFirstOrDefaultAsync<(byte[]? Xml, string? Uuid)>(
            "SELECT XmlTimbrado AS Xml, UUID AS Uuid FROM dbo.NominasSat WHERE Id = @reciboId", new { reciboId });
}
