/*
 * Builds SQL text for the collections screen by joining fixed fragments with the expressions
 * returned by DiasCreditoSql and VenceSql, and runs it through Dapper on the caller's connection.
 * ClientesAsync pages the customer list, FacturasPendientesAsync returns one customer's rows, and
 * SaldoAsync reads one row of two totals. The connection is never opened or disposed here, so its
 * lifetime stays with the caller.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

// queries detrás de la cartera de cobranza (venta en campo): la lista de clientes
// con saldo y los detalles
public static class CarteraMovilDatos
{
    /// <summary>
    /// Serves both as the row count and as the step of the offset, so changing it moves page
    /// boundaries.
    /// </summary>
    public const int TamPagina    = 30;    // renglones por "scroll"
    public const int DiasSinCondicion = 30;

    /// <summary>
    /// T-SQL expression for today's date with the time dropped, spliced as text into VenceSql
    /// rather than sent as a parameter.
    /// </summary>
    private const string Hoy = "CAST(GETDATE() AS date)";

    // los días de crédito del documento; los que no la tienen caen a 30
    public static string DiasCreditoSql(string c)
    {
        // The argument is inserted twice, unquoted, so it must be a column name or SQL expression.
        return $"a60FisSh9f{c}okKJCei35V{c}Ktm05vEDSZ";
    }

    // cuándo vence cada factura a partir del documento y los días de crédito
    public static string VenceSql(string doc, string dias)
    {
        // Here doc is spliced in twice around the fragment, with dias between its first copy and
        // the fragment.
        return $"{doc}{dias}x-G9UskX8K{doc}";
    }

    // la lista de clientes con saldo (paginada)
    public static Task<IEnumerable<object>> ClientesAsync(IDbConnection db, long? agente, string q, string qLike, bool soloVencidos, int pagina)
    {
        IDbConnection Db = db;
        // Only q and qLike reach SQL as parameters; every interpolated piece is a constant or a
        // column name.
        string sql =
            $"1YAZJCXanH{DiasCreditoSql("Q")}x-G9UskX8K{TamPagina}OiRTcuULje{DiasCreditoSql("d.diascredito")}" +
            $"g6H92xLeIb{VenceSql("d.diascredito", Hoy)}La4200XG25{DiasCreditoSql("d.diascredito")}" +
            $"H3sfpuv7tK{"xI7RlRKaiG"}Qn6ltPcRR5";
        // paginación de SQL Server por renglones: se salta (pagina-1) y toma TamPagina
        return Db.QueryAsync(sql, new
        {
            ag = agente,
            q = q,
            ql = qLike,
            ven = soloVencidos ? 1 : 0,
            off = (pagina - 1) * TamPagina,
            tam = TamPagina
        });
    }

    // los documentos por cobrar de un cliente (los que muestra la hoja de cobranza)
    public static Task<IEnumerable<object>> FacturasPendientesAsync(IDbConnection db, int clienteId, int dias)
    {
        IDbConnection Db = db;
        string sql =
            $"jAxwJ8Ds07{"xI7RlRKaiG"}T7VEklqnhs{"xI7RlRKaiG"}5kQFPcDQU3{DiasCreditoSql("d.diascredito")}" +
            $"ebPbgaRc0y{VenceSql("d.diascredito", Hoy)}RioCyoAPWf{DiasCreditoSql("d.diascredito")}iInXXV9vZJ";
        return Db.QueryAsync(sql, new
        {
            id = clienteId,
            dias = dias
        });
    }

    // totales del cliente: lo que se debe y lo que ya vence
    public static Task<(decimal Total, decimal Vencido)> SaldoAsync(IDbConnection db, int clienteId, int dias)
    {
        IDbConnection Db = db;
        string sql =
            $"yRifUE5M8x{"xI7RlRKaiG"}kvsLVJlvKr{DiasCreditoSql("d.diascredito")}" +
            $"g6H92xLeIb{VenceSql("d.diascredito", Hoy)}RioCyoAPWf{DiasCreditoSql("d.diascredito")}sDIqZ2O5JN";
        // The first row's columns map by position to Total and Vencido; with no rows
        // QueryFirstAsync throws.
        return Db.QueryFirstAsync<(decimal Total, decimal Vencido)>(sql, new
        {
            id = clienteId,
            dias = dias
        });
    }
}
