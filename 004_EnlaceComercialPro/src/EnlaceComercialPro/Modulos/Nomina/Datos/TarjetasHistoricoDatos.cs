/*
 * The CPQ history reads CpqHistoricoController calls: periods not imported yet, the receipts of a
 * period and the cards of one receipt, each filtered by classification. The statements are
 * TarjetasHistoricoSql's, whose text is not in the source, so the history does not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class TarjetasHistoricoDatos
{
    public static Task<IEnumerable<dynamic>> PeriodosSinImportarAsync(SqlConnection db, string clasificacion) =>
        db.QueryAsync(TarjetasHistoricoSql.PeriodosSinImportar, new { clasificacion });

    public static Task<IEnumerable<dynamic>> RecibosPorPeriodoAsync(SqlConnection db, int idPeriodo, string clasificacion) =>
        db.QueryAsync(TarjetasHistoricoSql.RecibosPorPeriodo, new { idPeriodo, clasificacion });

    public static Task<IEnumerable<dynamic>> TarjetasPorReciboAsync(SqlConnection db, int idPeriodo, string? codigo) =>
        db.QueryAsync(TarjetasHistoricoSql.TarjetasPorRecibo, new { idPeriodo, codigo });
}

/// <summary>Compile-only stand-in: the statements of the CPQ history are not in the source; every member answers "".</summary>
internal static class TarjetasHistoricoSql
{
    internal static string PeriodosSinImportar => "";
    internal static string RecibosPorPeriodo => "";
    internal static string TarjetasPorRecibo => "";
}
