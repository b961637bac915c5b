/*
 * Queries for the purchasing module: company and accounting RFCs, purchase order checks in
 * CatOrdComp, and received invoices in databases whose names are spliced into the SQL text while
 * values travel as Dapper parameters. A received invoice counts as linked when its UUID appears in
 * OrdComCfdi.UUIDCASE of the commercial database, and both the unlinked list and the
 * reconciliation view rest on that test. Line items, transferred taxes and withholdings are
 * separate queries keyed by a header GUID the caller supplies.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using System.Data;
using System.Linq;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class ComprasAddDatos
{

    public static async Task<string?> RfcEmpresaAsync(System.Data.IDbConnection dbComercial)
        => await dbComercial.RfcEmpresaAsync(empresaId: 0);

    public static async Task<List<string>> AliasContabilidadAsync(System.Data.IDbConnection dbInstancia)
    {
        // Lists every alias sorted, without the Accion filter that RfcContabilidadAsync applies,
        // so an alias listed here may still yield null there.
        const string sqlAliases = @"SELECT Alias FROM EmpresaAdd ORDER BY Alias";
        var aliases = await dbInstancia.QueryAsync<string>(sqlAliases);
        return aliases.ToList();
    }

    /// <summary>
    /// Returns null when no row for the alias has Accion = 0.
    /// </summary>
    public static Task<string?> RfcContabilidadAsync(System.Data.IDbConnection dbInstancia, string alias)
        => dbInstancia.QueryFirstOrDefaultAsync<string>(
            @"SELECT RFC FROM EmpresaAdd WHERE Alias = @alias AND Accion = 0", new { @alias = alias });

    /// <summary>True si la OC existe y esta viva (Accion != 2). Valida que el cliente no manipule el id.</summary>
    public static async Task<bool> EsOcVivaAsync(System.Data.IDbConnection db, long ocId)
    {
        // Any non-zero count gives true, so duplicate Ids still count as one existing order.
        var n = await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(1) FROM CatOrdComp WHERE Id = @d AND Accion <> 2", new { d = ocId });
        return n != 0;
    }

    /// <summary>
    /// Reads CC and Cons without checking Accion, so it also answers for orders that EsOcVivaAsync
    /// rejects, and returns null when the Id does not exist.
    /// </summary>
    public static Task<dynamic?> OcReferenciaAsync(System.Data.IDbConnection db, long ocId)
        => db.QueryFirstOrDefaultAsync<dynamic>(@"SELECT CC, Cons FROM CatOrdComp WHERE Id = @d", new { d = ocId });

        /// <summary>
        /// Returns at most the 400 newest invoices from the supplier RFC to the company RFC that
        /// are limited to the listed voucher types, have a UUID and have no row in OrdComCfdi. The
        /// filter values are parameters, but both database names are inserted as text.
        /// </summary>
        public static Task<IEnumerable<dynamic>> CfdisSinLigarDelProveedorAsync(
        IDbConnection dbAdd, string dbMeta, string comercialDb,
        string provRfc, string empRfc)
    {
        var sql = $@"
            SELECT TOP (400)
                   R.UUID, R.Serie, R.Folio, R.FechaEmision, R.Total,
                   E.Beneficiario, E.RFCReceptor
            FROM {dbMeta}.dbo.RecepcionCFDI R
            INNER JOIN {dbMeta}.dbo.EncabezadoRecibido E ON E.UUID = R.UUID
            WHERE E.RFCEmisor = @prov
              AND E.RFCReceptor = @emp
              AND E.TipoComprobante IN ('I','E','T')
              AND E.TipoCFDI NOT IN ('P','B')
              AND R.UUID IS NOT NULL
              AND NOT EXISTS (
                  SELECT 1 FROM {comercialDb}.dbo.OrdComCfdi D WHERE D.UUIDCASE = R.UUID)
            ORDER BY R.FechaEmision DESC";
        return dbAdd.QueryAsync<dynamic>(sql, new { prov = provRfc, emp = empRfc });
    }

    /// <summary>
    /// The stored UUID is upper-cased before comparing, so the caller must pass an upper-cased UUID
    /// or nothing matches. If several documents match, whichever content row the server returns
    /// first is used.
    /// </summary>
    public static Task<string?> ContenidoRecibidoAsync(System.Data.IDbConnection dbAdd,
        string dbContent, string dbMeta, string uuidMayus, string empRfc)
    {
        var sql = $@"
                SELECT C.ContenidoComprobante
                FROM {dbContent}.dbo.ContenidoRecibido C
                WHERE C.IdDocumento IN (
                    SELECT D.IdDocumento
                    FROM {dbMeta}.dbo.DocumentoRecibido D
                    WHERE UPPER(D.UUID) = @u
                      AND D.RFCReceptor = @emp
                )";
        return dbAdd.QueryFirstOrDefaultAsync<string>(sql, new { u = uuidMayus, emp = empRfc });
    }

    public static async Task<(int Total, IEnumerable<dynamic> Filas)> ConciliacionAsync(System.Data.IDbConnection dbAdd,
        string dbMeta, string comercialDb, string empRfc, string? search, string? estado,
        DateTime? desde, DateTime? hasta, int pagina, int porPagina)
    {
        var where = new StringBuilder(" WHERE E.RFCReceptor = @emp");
        var p = new DynamicParameters();
        p.Add("emp", empRfc);
        if (!string.IsNullOrWhiteSpace(search))
        {
            where.Append(" AND (E.UUID LIKE @q OR E.RFCEmisor LIKE @q OR E.Beneficiario LIKE @q)");
            // The search is trimmed and wrapped in wildcards, so " ABC " becomes "%ABC%", and it
            // matches the UUID, issuer RFC or payee.
            p.Add("q", "%" + search.Trim() + "%");
        }
        if (desde.HasValue)
        {
            where.Append(" AND E.FechaEmision >= @desde");
            p.Add("desde", desde.Value);
        }
        if (hasta.HasValue)
        {
            where.Append(" AND E.FechaEmision < @hasta");
            // The upper bound is exclusive and moved one day on, so hasta = 31 March keeps every
            // invoice emitted on 31 March and stops before 1 April.
            p.Add("hasta", hasta.Value.AddDays(1));
        }
        // Any other estado value adds no link condition, so both linked and pending invoices are
        // listed.
        if (estado == "ligadas")
        {
            where.Append(" AND L.UUIDCASE IS NOT NULL");
        }
        else if (estado == "pendientes")
        {
            where.Append(" AND L.UUIDCASE IS NULL");
        }
        // OUTER APPLY with TOP (1) keeps exactly one row per header even when several OrdComCfdi
        // rows share its UUID, so neither the count nor the page is inflated.
        var sqlBase = $@"
            FROM {dbMeta}.dbo.EncabezadoRecibido E
            OUTER APPLY (
                SELECT TOP (1) D.UUIDCASE
                FROM {comercialDb}.dbo.OrdComCfdi D
                WHERE D.UUIDCASE = E.UUID) L" + where.ToString();
        // The count runs before the paging parameters are added and uses the same filters as the
        // page.
        var total = await dbAdd.QuerySingleAsync<int>("SELECT COUNT(1)" + sqlBase, p);
        // Page numbers below 1 are treated as page 1: pagina 3 with porPagina 20 skips 40 rows,
        // and pagina 0 skips none.
        p.Add("saltar", (Math.Max(1, pagina) - 1) * porPagina);
        p.Add("tomar", porPagina);
        var filas = await dbAdd.QueryAsync<dynamic>(
            @"SELECT E.UUID, E.RFCEmisor, E.Beneficiario, E.TipoComprobante, E.Total, E.FechaEmision,
                     CAST(CASE WHEN L.UUIDCASE IS NULL THEN 0 ELSE 1 END AS bit) AS Ligada" + sqlBase
            + @" ORDER BY E.FechaEmision DESC OFFSET @saltar ROWS FETCH NEXT @tomar ROWS ONLY", p);
        return (total, filas);
    }

    public static Task<dynamic?> EncabezadoRecibidoAsync(System.Data.IDbConnection dbAdd,
        string dbMeta, string uuidMayus, string empRfc)
    {
        // Uses the same upper-cased UUID match as ContenidoRecibidoAsync and returns null when no
        // header belongs to the company RFC.
        var sql = $@"SELECT Id, TipoComprobante, RFCEmisor, Total
                     FROM {dbMeta}.dbo.EncabezadoRecibido
                     WHERE UPPER(UUID) = @u AND RFCReceptor = @emp";
        return dbAdd.QueryFirstOrDefaultAsync<dynamic>(sql, new { u = uuidMayus, emp = empRfc });
    }
    public static Task<IEnumerable<dynamic>> ConceptosAsync(System.Data.IDbConnection dbAdd,
        string dbMeta, Guid guid)
    {
        // Lines come back in NumConcepto order, while the two tax queries below apply no ORDER BY.
        var sql = $@"SELECT NoIdentificacion, Cantidad, Descripcion, ValorUnitario,
                            Unidad, ObjetoImpuesto, Descuento
                     FROM {dbMeta}.dbo.ConceptoRecibido
                     WHERE EncabezadoGUID = @g
                     ORDER BY NumConcepto";
        return dbAdd.QueryAsync<dynamic>(sql, new { g = guid });
    }
    public static Task<IEnumerable<dynamic>> TrasladosAsync(System.Data.IDbConnection dbAdd,
        string dbMeta, Guid guid)
    {
        var sql = $@"SELECT Impuesto, TipoFactor, TasaOcuota, Base, Importe
                     FROM {dbMeta}.dbo.TrasladosConceptoRecibidos
                     WHERE EncabezadoGUID = @g";
        return dbAdd.QueryAsync<dynamic>(sql, new { g = guid });
    }
    public static Task<IEnumerable<dynamic>> RetencionesAsync(System.Data.IDbConnection dbAdd,
        string dbMeta, Guid guid)
    {
        var sql = $@"SELECT Impuesto, TipoFactor, TasaOcuota, Base, Importe
                     FROM {dbMeta}.dbo.RetencionesConceptoRecibidos
                     WHERE EncabezadoGUID = @g";
        return dbAdd.QueryAsync<dynamic>(sql, new { g = guid });
    }
}
