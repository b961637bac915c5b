/*
 * The entry reads and writes that FacturasSDKController.GenerarPolizas (generar-polizas) calls, under the names
 * it uses, joined to the members that do that work. The next number reads the entry log this class
 * writes (PolizasLog: plTipoPoliza, plAno, plMes, plNumero). The invoice read and the line-to-invoice
 * link name columns that are not in the source: FacturasPolizaGenerarSql is a compile-only stand-in
 * (every member ""), so those do not run here.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static partial class FacturasPolizaDatos
{
    public static Task<PolizaDefinitionEngine.PolizaDefinitionMeta> GetDefinicionMetaAsync(SqlConnection db, int defId, SqlTransaction? trx)
        => PolizaDefinitionEngine.ObtenerDefinitionMetaAsync(db, defId, trx);

    public static Task<PolizaExistente?> GetPolizaExistenteAsync(IDbConnection db, IDbTransaction? tx, long documentId, int defId)
        => PolizaExistenteAsync(db, tx, documentId, defId);

    public static Task<dynamic?> GetFacturaAsync(IDbConnection db, IDbTransaction tx, long id, string? bdComercial)
        => db.QueryFirstOrDefaultAsync<dynamic?>(new CommandDefinition(FacturasPolizaGenerarSql.Factura, new { id, bdComercial }, tx));

    public static Task<long> SiguienteFolioAsync(IDbConnection db, IDbTransaction tx, int tipo, int ejercicio, int periodo)
        => db.ExecuteScalarAsync<long>(new CommandDefinition(
            "SELECT ISNULL(MAX(plNumero),0)+1 FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog WHERE plTipoPoliza = @tipo AND plAno = @ejercicio AND plMes = @periodo AND plStatus = 'A'",
            new { tipo, ejercicio, periodo }, tx));

    public static Task<int> VincularMovimientoAsync(IDbConnection db, IDbTransaction tx, long movimientoId, long documentId)
        => db.ExecuteAsync(new CommandDefinition(FacturasPolizaGenerarSql.VincularMovimiento, new { movimientoId, documentId }, tx));
}

/* Compile-only stand-in: these statements are not in the source; each answers "". */
internal static class FacturasPolizaGenerarSql
{
    internal static string Factura => "";
    internal static string VincularMovimiento => "";
}
