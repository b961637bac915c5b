/*
 * Reads invoice collection data: the owner of an invoice, its payments, balances for a list of
 * invoices, the bank list, and invoices found by counter-receipt or by folio. AjenasAsync returns
 * a single int count for an id list and a customer. List arguments such as ids and folios are
 * passed whole to Dapper, which expands them into one parameter per element.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasCobranzaDatos
{
    /// <summary>
    /// Yields null when the query returns no row.
    /// </summary>
    public static Task<long?> DuenoAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<long?>(ObtenerDuenoFacturaCobranzaSql.PorDocumento, new { id = documentId });

    public static Task<IEnumerable<dynamic>> PagosAsync(IDbConnection db, long documentId) =>
        db.QueryAsync<dynamic>(ObtenerPagosFacturaSql.PorDocumento, new { id = documentId });

    public static Task<int> AjenasAsync(IDbConnection db, List<long> ids, long cliente) =>
        db.ExecuteScalarAsync<int>(ContarFacturasAjenasSql.Conteo, new { ids, cli = cliente });

    public static Task<IEnumerable<dynamic>> SaldosAsync(IDbConnection db, List<long> ids) =>
        db.QueryAsync<dynamic>(ObtenerSaldosFacturasSql.PorIds, new { ids });

    public static Task<IEnumerable<dynamic>> BancosAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>(ObtenerBancosCobranzaSql.Todos);

    /// <summary>
    /// cliente may be null and is bound as cli either way; crId is bound as an int.
    /// </summary>
    public static Task<IEnumerable<dynamic>> FacturasContraReciboAsync(IDbConnection db, int crId, long? cliente) =>
        db.QueryAsync<dynamic>(
            ObtenerFacturasContraReciboSql.PorContraReciboYFiltroCliente,
            new { crId, cli = cliente });

    public static Task<IEnumerable<dynamic>> PorFoliosAsync(IDbConnection db, List<string> folios, long? cliente) =>
        db.QueryAsync<dynamic>(
            ObtenerFacturasPorFoliosCobranzaSql.ConFiltroCliente,
            new { folios, cli = cliente });
}
