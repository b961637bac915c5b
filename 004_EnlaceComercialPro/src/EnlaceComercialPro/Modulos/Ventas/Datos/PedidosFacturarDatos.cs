/*
 * Invoices a sales order as a CFDI. Each method runs one Dapper statement on the caller's open
 * connection and never opens, commits or rolls back anything itself. Reads of NETSAT_Pedidos use
 * NOLOCK and can see uncommitted values, so the deciding writes are conditional updates that only
 * fill FacturaRelacionadaID or CfdiDocId while it is null or 0, and their row count tells the
 * caller whether it won. CandadoFacturarAsync serializes invoicing per resource name, and
 * MarcarFacturadoAsync finally stores the document, the 'facturado' status and the newest
 * non-cancelled record's Folio_Fiscal_. RollupTotalesAsync rebuilds Doc_Ventas totals from active
 * lines times 0.16: lines worth 1234.56 with Flete 10 give ImpuestoTraslado 197.53 and Total
 * ROUND(1442.09, 0) = 1442.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>Capa de datos del flujo de facturación CFDI desde pedidos.</summary>
    public static class PedidosFacturarDatos
    {
        /// <summary>
        /// Returns null when no order has that id; the result is dynamic, so callers read columns
        /// by name and a misspelled column only fails at run time.
        /// </summary>
        public static Task<dynamic?> PedidoAsync(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>("SELECT BusinessEntityID, Total, DetalleJSON, FacturaRelacionadaID, EstatusTExtra, CfdiUuid, CfdiDocId, UsuarioCierreAuto, IntentoFacturaJSON FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@ID", new { id = idPedido });

        /// <summary>
        /// Re-reads just CfdiDocId and EstatusTExtra, still under NOLOCK, so a value written by
        /// another open transaction can show up here.
        /// </summary>
        public static Task<dynamic?> PedidoReleidoAsync(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>("SELECT CfdiDocId, EstatusTExtra FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@ID", new { id = idPedido });

        /// <summary>
        /// The scalar is sp_getapplock's return code. With LockTimeout=0 it never waits, giving 0
        /// when granted and a negative code such as -1 when another owner holds the resource.
        /// Because the owner is the transaction, the call needs an open transaction, and the lock
        /// lasts until that transaction commits or rolls back.
        /// </summary>
        public static Task<int> CandadoFacturarAsync(IDbConnection db, string res)
            => db.ExecuteScalarAsync<int>("DECLARE @rc int; EXEC @rc = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockTimeout=0, @LockOwner='Transaction'; SELECT @rc;", new { res });

        public static Task<string?> EstatusAsync(IDbConnection db, int idPedido)
            => db.ExecuteScalarAsync<string?>("SELECT EstatusTExtra FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@ID", new { id = idPedido });

        public static Task<long?> FacturaAsync(IDbConnection db, int idPedido)
            => db.ExecuteScalarAsync<long?>("SELECT FacturaRelacionadaID FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@ID", new { id = idPedido });

        /// <summary>
        /// MAX picks the highest Doc_ID among the order's line rows in the view; null when the
        /// order has none.
        /// </summary>
        public static Task<long?> DocPedidoAsync(IDbConnection db, int idPedido)
            => db.ExecuteScalarAsync<long?>("SELECT MAX(Doc_ID) FROM vJiiM_PedidosVentasPartidas WHERE pedidoID=@id", new { id = idPedido });

        /// <summary>
        /// Fills FacturaRelacionadaID only while it is null or 0, so an existing link is never
        /// overwritten; a result of 0 means the order was already linked or does not exist.
        /// </summary>
        public static Task<int> RellenarDocPedidoAsync(IDbConnection db, int idPedido, long doc)
            => db.ExecuteAsync("UPDATE NETSAT_Pedidos SET FacturaRelacionadaID=@doc WHERE PedidoID=@id AND (FacturaRelacionadaID IS NULL OR FacturaRelacionadaID=0)", new { id = idPedido, doc });

        /// <summary>
        /// Same conditional update as RellenarDocPedidoAsync, with the same meaning for a result of
        /// 0.
        /// </summary>
        public static Task<int> LigarFacturaSiVaciaAsync(IDbConnection db, int idPedido, long doc)
            => db.ExecuteAsync("UPDATE NETSAT_Pedidos SET FacturaRelacionadaID=@doc WHERE PedidoID=@id AND (FacturaRelacionadaID IS NULL OR FacturaRelacionadaID=0)", new { id = idPedido, doc });

        public static Task<long?> ProductoPorCodigoAsync(IDbConnection db, string codigo)
            => db.ExecuteScalarAsync<long?>("SELECT id FROM viJiiM_Productos WHERE Codigo=@codigo", new { codigo });

        /// <summary>
        /// Totals captured quantity per ProdServ_ID for one document; Dapper fills the value tuple
        /// by column position, not by the names IdOCodigo and Ent.
        /// </summary>
        public static Task<IEnumerable<(long IdOCodigo, decimal Ent)>> EntregadoPorProductoAsync(IDbConnection db, long doc)
            => db.QueryAsync<(long, decimal)>("SELECT ProdServ_ID, SUM(Cantidad_Capturada) FROM dbo.vJiiM_VentasPartidas WHERE Doc_ID=@doc GROUP BY ProdServ_ID", new { doc });

        /// <summary>
        /// A missing order yields the default tuple, with both members null.
        /// </summary>
        public static Task<(string? Intento, long? Doc)> IntentoAsync(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<(string? Intento, long? Doc)>("SELECT IntentoFacturaJSON, CfdiDocId FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@id", new { id = idPedido });

        /// <summary>
        /// Sets the document and the 'facturado' status in one statement only while CfdiDocId is
        /// empty, so the first caller wins and later ones get 0.
        /// </summary>
        public static Task<int> AdoptarFacturaAsync(IDbConnection db, int idPedido, long doc)
            => db.ExecuteAsync("UPDATE NETSAT_Pedidos SET CfdiDocId=@doc, EstatusTExtra='facturado' WHERE PedidoID=@id AND (CfdiDocId IS NULL OR CfdiDocId=0)",
                     new { id = idPedido, doc });

        /// <summary>
        /// Writes the server's current time as ISO 8601 text (style 126) into IntentoFacturaJSON,
        /// overwriting any earlier mark.
        /// </summary>
        public static Task<int> MarcarIntentoAsync(IDbConnection db, int idPedido)
            => db.ExecuteAsync("UPDATE NETSAT_Pedidos SET IntentoFacturaJSON=CONVERT(nvarchar(33), SYSDATETIME(), 126) WHERE PedidoID=@id", new { id = idPedido });

        /// <summary>
        /// Changes at most one row: among the document's non-cancelled records with CfdiUsu 'S02',
        /// the earliest by fecha_Tim, with cfd_Id breaking ties, becomes 'S01'.
        /// </summary>
        public static Task<int> CorregirUsoCfdiAsync(IDbConnection db, long docId)
            => db.ExecuteAsync(@"UPDATE CFDI_S SET CfdiUsu='S01'
                        WHERE Tfd_Id IN
                         (SELECT TOP 1 tfd_Id FROM CFDI_S
                            WHERE doc_Id=@docId AND CfdiUsu='S02' AND can_FE=0 AND can_SD=0
                            ORDER BY fecha_Tim ASC, cfd_Id ASC)",
                new { docId });

        /// <summary>
        /// Unlike the conditional updates above, this one overwrites both document columns and the
        /// status unconditionally. limpiarIntento appends the clearing of IntentoFacturaJSON, and
        /// CfdiUuid becomes null when the document has no non-cancelled record.
        /// </summary>
        public static Task<int> MarcarFacturadoAsync(IDbConnection db, int idPedido, long doc, string json, string parcial, bool limpiarIntento)
            => db.ExecuteAsync(
                   "UPDATE NETSAT_Pedidos SET FacturaRelacionadaID=@doc, CfdiDocId=@doc, EstatusTExtra='facturado'" + (limpiarIntento ? ", IntentoFacturaJSON=NULL" : "") +
                   ", CfdiUuid=(SELECT TOP 1 Folio_Fiscal_ FROM CFDI_S WHERE doc_Id=@doc " +
                   "AND can_FE=0 AND can_SD=0 ORDER BY fecha_Tim DESC, cfd_Id DESC) " +
                   "WHERE PedidoID=@id",
                   new { id = idPedido, doc, json, parcial });

        /// <summary>Recalcula los totales del documento de venta desde sus partidas activas
        /// (`Estado=1 AND Borrado=0`) más el flete.</summary>
        public static Task<int> RollupTotalesAsync(IDbConnection db, long doc)
            => db.ExecuteAsync(@"UPDATE p SET
        p.SubtotalNeto   = s.Lin,
        p.ImpuestoTraslado = ROUND(s.Lin * 0.16, 2),
        p.ImporteBruto   = ROUND(s.Lin, 2) + ISNULL(p.Flete, 0),
        p.Total          = ROUND(ROUND(s.Lin * 0.16, 2) + s.Lin + ISNULL(p.Flete, 0), 0)
      FROM Doc_Ventas p
      JOIN (SELECT Doc_ID, ROUND(SUM(Cantidad*Precio), 2) AS Lin
              FROM Doc_Ventas_Partidas WHERE Estado=1 AND Borrado=0 AND Doc_ID=@doc GROUP BY Doc_ID) s ON s.Doc_ID = p.Doc_ID
      WHERE p.Doc_ID=@doc", new { doc });
    }
}
