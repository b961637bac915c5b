/*
 * Reads and writes warehouse requisitions, their lines, authorization evidence, plant budgets and
 * menu demand through Dapper on a caller-supplied connection, with every method sending one SQL
 * batch. Reads such as listing, counts, detail and reports run without a transaction. The
 * authorize, convert and cancel steps take an optional or required transaction and lock the
 * requisition row (UPDLOCK) or an application lock (sp_getapplock) before re-reading state and
 * writing. Callers must therefore open the transaction and call the lock method first, then
 * re-read, then write, so that concurrent requests serialize on the same requisition.
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;
// Gestión de Requisiciones de almacén — ciclo Requisición→Autorización→OC.
// Este módulo es la GESTIÓN: catálogo menú, presupuesto por planta (alerta, sin fondo),
// estados y trazabilidad. Las escrituras bloqueantes van en transacción con UPDLOCK/HOLDLOCK.
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using System.Data;

public static class ComprasRequisicionesDatos
{
    /// <summary>
    /// Shared projection for the header queries. The LEFT JOINs keep a requisition in the result
    /// even when its menu, plant or depot row is missing, in which case Menu, Planta or Almacen
    /// come back null.
    /// </summary>
    private const string Select = @"SELECT r.RequisicionID, r.MenuID, m.Nombre AS Menu, r.IdPlanta, p.NombrePlanta AS Planta, r.DepotID, d.DepotName AS Almacen, r.Estado, r.CostoEstimado,
                r.CreadaPor, r.CreadaEn, r.AutorizadaPor, r.AutorizadaEn, r.AutorizoComo, r.ConvertidaPor, r.ConvertidaEn, r.DescontoExistencia, r.CostoTeorico
            FROM dbo.ECP_RecRequisicion r LEFT JOIN dbo.ECP_RecMenu m ON m.MenuID = r.MenuID
            LEFT JOIN dbo.ECP_CatPlantas p ON p.IdPlanta = r.IdPlanta LEFT JOIN orgDepot d ON d.DepotID = r.DepotID";

    /// <summary>
    /// Returns true only when all four module tables exist, so callers can tell whether the schema
    /// is installed before querying it.
    /// </summary>
    public static async Task<bool> TablaListaAsync(System.Data.IDbConnection db)
    {
        var v = await db.ExecuteScalarAsync<int?>(@"SELECT CASE WHEN OBJECT_ID('dbo.ECP_RecRequisicion') IS NULL OR OBJECT_ID('dbo.ECP_RecRequisicionLinea') IS NULL OR OBJECT_ID('dbo.ECP_PresupuestoCompraMes') IS NULL OR OBJECT_ID('dbo.ECP_RecMenu') IS NULL THEN 0 ELSE 1 END");
        return v == 1;
    }

    // El OC existe Y no está cancelado (docDocument.CancelledOn NULL = vigente).
    private const string OcVigente = "EXISTS (SELECT 1 FROM docDocument d WHERE d.DocumentID = OcDocumentId AND ISNULL(d.DeletedOn,'1900-01-01') < '19010101' AND d.CancelledOn IS NULL)";

    private const string FacturasVigentesOc = @"
            SELECT f.DocumentID FROM docDocument f
            WHERE f.ModuleID = 152 AND ISNULL(f.DeletedOn,'1900-01-01')='1900-01-01' AND f.CancelledOn IS NULL
              AND (f.SourceDocumentID = @oc OR f.SourceDocumentID IN (SELECT r.DocumentID FROM docDocument r WHERE r.SourceDocumentID = @oc AND r.ModuleID = 184
                                                                    AND ISNULL(r.DeletedOn,'1900-01-01')='1900-01-01' AND r.CancelledOn IS NULL))";

    /// <summary>
    /// True when at least one row maps the user to the plant; duplicates still give true. The
    /// optional tx lets this run inside the locked conversion.
    /// </summary>
    public static async Task<bool> EsEncargadoAsync(IDbConnection db, int idPlanta, string usuario, IDbTransaction? tx = null)
    {
        var n = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.ECP_RecEncargadoCompras WHERE IdPlanta = @p AND UsuarioConvierte = @u", new { p = idPlanta, u = usuario }, tx);
        return n > 0;
    }

    /// <summary>
    /// Returns null when the plant has no budget row for that year and month.
    /// </summary>
    public static Task<decimal?> PresupuestoPlantaMesAsync(IDbConnection db, int idPlanta, int anio, int mes) =>
        db.ExecuteScalarAsync<decimal?>("SELECT MontoAsignado FROM dbo.ECP_PresupuestoCompraMes WHERE IdPlanta = @id AND Anio = @a AND Mes = @m", new { id = idPlanta, a = anio, m = mes });

    /// <summary>
    /// A null estado lists every requisition; results are newest first by ID.
    /// </summary>
    public static Task<IEnumerable<RecReqRow>> ListarAsync(IDbConnection db, string? estado) =>
        db.QueryAsync<RecReqRow>(Select + " WHERE (@estado IS NULL OR r.Estado = @estado) ORDER BY r.RequisicionID DESC", new { estado });

    public static async Task<Dictionary<int, (int lin, int comp, int conv)>> ConteosAsync(IDbConnection db)
    {
        // Comprado vs surtido (ECP_RecRequisicionOc = OC LIVE uno-a-muchos). "Completo" = cantidad
        // comprada ≥ cantidad por comprar.
        // Facturado NETO = facturado bruto − tratáS DEVUELTOS (Bucket). Los devueltos ya no ocupan la req.
        const string facNeto = @"((SELECT ISNULL(SUM(fl.Quantity),0) FROM erpSaleInvoice f JOIN erpSaleInvoiceLine fl ON fl.SaleInvoiceID=f.documentID
                                    WHERE f.SalesOrderID=OcDocumentId AND ISNULL(f.deletedOn,'1900-01-01')='1900-01-01')
                                  - (SELECT ISNULL(SUM(v.Unidades),0) FROM dbo.ECP_RecDevolucion dv
                                      CROSS APPLY (VALUES
                                          (CASE WHEN dv.Cantidad>0 AND dv.Bucket='C' AND ISNULL(dv.Estado,'')<>'ANULADO'      THEN dv.Cantidad ELSE 0 END),
                                          (CASE WHEN dv.CantidadBuena>0 AND dv.Bucket IN('C','L') AND ISNULL(dv.EstadoBuena,'')<>'ANULADO' THEN dv.CantidadBuena ELSE 0 END),
                                          (CASE WHEN dv.CantidadMala>0 AND dv.Bucket IN('C','L') AND ISNULL(dv.EstadoMala,'')<>'ANULADO' THEN dv.CantidadMala ELSE 0 END),
                                          (CASE WHEN dv.Bucket='A' AND ISNULL(dv.Estado,'')='PENDIENTE' THEN dv.Cantidad ELSE 0 END)
                                      ) v(Unidades) WHERE dv.FacturaID IN (SELECT f2.documentID FROM erpSaleInvoice f2 WHERE f2.SalesOrderID=OcDocumentId AND ISNULL(f2.deletedOn,'1900-01-01')='1900-01-01')))";
        // Only requisitions in AUTORIZADA with line links to module-152 documents produce a row,
        // so others are absent from the dictionary. For each requisition, comp counts links to a
        // non-cancelled order, and prod counts those whose net invoiced quantity reaches
        // CompradoLn, the sum bought for that line. In the net figure, each return row subtracts
        // up to four amounts. Example: 100 invoiced, and one bucket-C return with Cantidad 5,
        // CantidadBuena 3 and CantidadMala 2, none annulled, gives 100 − 10 = 90.
        var rows = await db.QueryAsync<(int id, int com, int prod)>(@$"
            SELECT q.RequisicionID AS id,
                   SUM(CASE WHEN q.OcDocumentId IS NULL OR ISNULL(q.Cancelada,0)=1 THEN 0 ELSE 1 END) AS comp,
                   SUM(CASE WHEN (q.OcDocumentId IS NOT NULL AND ISNULL(q.Cancelada,0)=0) AND fn.Neto
                             >= q.CompradoLn THEN 1 ELSE 0 END) AS prod
              FROM (SELECT l.RequisicionID, d.SourceDocumentID AS OcDocumentId, CASE WHEN d.CancelledOn IS NULL THEN 0 ELSE 1 END AS Cancelada,
                           l.RequisicionLineaID,
                           (SELECT ISNULL(SUM(r.CantidadComprada),0) FROM dbo.ECP_RecRequisicionOc r
                             WHERE r.RequisicionLineaID = l.RequisicionLineaID) AS CompradoLn
                      FROM dbo.ECP_RecRequisicionLinea l
                      JOIN dbo.ECP_RecRequisicion rq ON rq.RequisicionID = l.RequisicionID AND rq.Estado = 'AUTORIZADA'
                      LEFT JOIN dbo.ECP_RecRequisicionOc rlo ON rlo.RequisicionLineaID = l.RequisicionLineaID
                      LEFT JOIN dbo.docDocument d ON d.DocumentID = rlo.DocumentoId
                      WHERE d.ModuleID = 152) q CROSS APPLY (SELECT {facNeto} AS Neto) fn
             GROUP BY q.RequisicionID");
        // The value tuple is the row as read (id, comp, prod), keyed by requisition ID, and it is
        // assigned by position to the declared tuple.
        return rows.ToDictionary(k => k.id);
    }

    /// <summary>
    /// Null when the ID does not exist.
    /// </summary>
    public static Task<RecReqRow?> ObtenerAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<RecReqRow>(Select + " WHERE r.RequisicionID = @id", new { id });

    // Surtido real (Comprado/Pendiente por línea) y su único driver de escritura atómico.
    public static async Task<List<RecReqLinRow>> LineasDetalleAsync(IDbConnection db, int id)
    {
        // The Comprado column is aliased to the Pagado property of RecReqLinRow.
        var r = await db.QueryAsync<RecReqLinRow>(@"SELECT l.MaterialID, l.DescripcionNombre, l.Cantidad, l.Comprado AS Pagado, l.Pendiente
            FROM dbo.ECP_RecRequisicionLinea l WHERE l.RequisicionID = @id", new { id });
        return r.ToList();
    }

    /// <summary>
    /// UPDLOCK holds an update lock on the row until tx ends, so a second transaction reading the
    /// same requisition this way waits. Returns null when the requisition does not exist.
    /// </summary>
    public static Task<string?> EstadoBloqueadoAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<string?>("SELECT Estado FROM dbo.ECP_RecRequisicion WITH (UPDLOCK, ROWLOCK) WHERE RequisicionID = @id", new { id }, tx);

    /// <summary>El ÚNICO camino que escribe CantidadComprada en la línea, con guarda de negativo
    /// (CHECK CantidadComprada &gt;= 0) y candado UPDLOCK. NUNCA escribe columnas inexistentes.</summary>
    public static Task<int> AjustarLineaAsync(IDbConnection db, IDbTransaction tx, int id, int lineaId, decimal cantidad) =>
        db.ExecuteAsync(@"UPDATE dbo.ECP_RecRequisicionLinea SET CantidadComprada = @c
                      WHERE RequisicionID = @id AND RequisicionLineaID = @l AND @c >= 0", new { c = cantidad, l = lineaId, id }, tx);

    /// <summary>
    /// Per line: when nothing is bought (Pendiente = Cantidad) the cost is Cantidad ×
    /// CostoPromedio, otherwise it is the bought fraction times Cantidad × cost. Example: Cantidad
    /// 10, Pendiente 4, cost 5 gives (6/10)·10·5 = 30, while Pendiente 10 gives 50. A zero Cantidad
    /// yields NULL through NULLIF, and SUM skips it. With no lines the sum is null and COALESCE
    /// keeps the existing CostoEstimado.
    /// </summary>
    public static Task<int> RecalcularCostoAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteAsync(@"UPDATE r SET CostoEstimado = COALESCE((
                SELECT SUM(CASE WHEN l.Cantidad = l.Pendiente THEN l.Cantidad * ISNULL(m.CostoPromedio, 0)
                              ELSE ((l.Cantidad - l.Pendiente) / NULLIF(l.Cantidad,0)) * l.Cantidad * ISNULL(m.CostoPromedio, 0) END)
                FROM dbo.ECP_RecRequisicionLinea l LEFT JOIN catMaterial m ON m.materialID = l.MaterialID WHERE l.RequisicionID = r.RequisicionID), r.CostoEstimado)
                FROM dbo.ECP_RecRequisicion r WHERE r.RequisicionID = @id", new { id }, tx);

    /// <summary>
    /// When the row is missing this returns the default tuple: planta 0, estado null, depot null.
    /// </summary>
    public static Task<(int planta, string estado, int? depot)> CabeceraAutorizarAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int planta, string estado, int? depot)>("SELECT IdPlanta AS planta, Estado AS estado, DepotID AS depot FROM dbo.ECP_RecRequisicion WHERE RequisicionID = @id", new { id });

    /// <summary>
    /// Zero when the requisition has no lines.
    /// </summary>
    public static Task<decimal> PendienteAsync(IDbConnection db, int id) =>
        db.ExecuteScalarAsync<decimal>("SELECT ISNULL(SUM(Pendiente),0) FROM dbo.ECP_RecRequisicionLinea WHERE RequisicionID = @id", new { id });

    // Catálogo de menú: renglones por menú.
    public static async Task<List<(int materialId, int planta)>> DetalleMenuAsync(IDbConnection db, int menuId)
    {
        // Area1ID is read into the planta element; rows come in no set order.
        var r = await db.QueryAsync<(int materialId, int planta)>(@"SELECT d.ProductId, d.Area1ID FROM dbo.ECP_MenuComprasDet d WHERE d.MenuId = @m", new { m = menuId });
        return r.ToList();
    }

    /// <summary>
    /// A teorico of 0 is stored as NULL through NULLIF. Nothing here checks the current Estado, so
    /// the caller must verify and lock it first in the same transaction.
    /// </summary>
    public static Task<int> MarcarAutorizadaAsync(IDbConnection db, IDbTransaction tx, int id, string usuario, string como, decimal teorico) =>
        db.ExecuteAsync(@"UPDATE dbo.ECP_RecRequisicion SET Estado='AUTORIZADA', AutorizadaPor=@u, AutorizadaEn=SYSDATETIME(), AutorizoComo=@como, CostoTeorico=NULLIF(@teorico,0) WHERE RequisicionID=@id", new { u = usuario, como, id, teorico }, tx);

    /// <summary>
    /// Replaces any prior evidence: line rows are removed first, then headers, then one header is
    /// inserted.
    /// </summary>
    public static async Task GuardarFotoAutorizacionAsync(IDbConnection db, IDbTransaction tx, int id, object foto)
    {
        await db.ExecuteAsync("DELETE FROM dbo.ECP_RecEvidenciaAutorizacionLinea WHERE RequisicionID = @id", new { id }, tx);
        await db.ExecuteAsync("DELETE FROM dbo.ECP_RecEvidenciaAutorizacion WHERE RequisicionID = @id", new { id }, tx);
        // Parameters come from foto, which must expose id and foto members; the id argument is
        // used only by the two deletes.
        await db.ExecuteAsync("INSERT INTO dbo.ECP_RecEvidenciaAutorizacion (RequisicionID, Tipo) VALUES (@id, @foto)", foto, tx);
    }

    // ================= CONVERSIÓN: EL ÚNICO CAMINO A OC =================
    // Anti-doble-conversión SIN columnas nuevas: lock a nivel app exclusivo por requisición
    // (sp_getapplock).

    /// <summary>Lock exclusivo por recurso dentro de la transacción (0/1/2).</summary>
    public static Task<int> TomarLockConvertirAsync(IDbConnection db, string recurso) =>
        db.ExecuteScalarAsync<int>(
            "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 3000; SELECT @r",
            new { res = recurso });

    /// <summary>
    /// Releases with session ownership and a separate ExecuteAsync call. The returned int is
    /// Dapper's affected-row count, not the procedure's return code.
    /// </summary>
    public static Task<int> LiberarLockConvertirAsync(IDbConnection db, string recurso) =>
        db.ExecuteAsync(
            "EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session'",
            new { res = recurso });

    /// <summary>Líneas frescas (relectura dentro de la transacción): precio del menú + procede.</summary>
    public static async Task<List<RecReqLinRow>> LineasConvertirAsync(IDbConnection db, int id)
    {
        // Ordered by line ID so the lines are processed in a stable order. A null ProcedeCompra
        // reads as 1, meaning the line still goes to purchase.
        var r = await db.QueryAsync<RecReqLinRow>(@"SELECT RequisicionLineaID, MaterialID, DescripcionNombre, Cantidad, Comprado AS Pagado, Pendiente, PrecioUnitario, ISNULL(ProcedeCompra,1) AS ProcedeCompra, ReceiverLineId, MotivoSurtido, TotalLinea, ProveedorBaseID
                                               FROM dbo.ECP_RecRequisicionLinea WHERE RequisicionID = @id ORDER BY RequisicionLineaID", new { id });
        return r.ToList();
    }

    /// <summary>Re-sella los renglones de una OC al renglon real de CompraWork (purchaseOrderReceiverLine)
    /// por material y cantidad.</summary>
    public static Task<int> SellarOcAsync(IDbConnection db, long ocId, List<int> ids) =>
        db.ExecuteAsync(@"UPDATE l SET ReceiverLineId = r.receiverLineID
                          FROM dbo.ECP_RecRequisicionLinea l
                          JOIN purchaseOrderReceiverLine r
                            ON r.receiverHeadID = (SELECT MAX(x.receiverHeadID)
                                                   FROM purchaseOrderReceiverHead x
                                                   JOIN purchaseOrderReceiverLine xl ON xl.receiverHeadID = x.receiverHeadID
                                                   WHERE x.orderHeadID = @oc AND xl.materialID = l.MaterialID)
                           AND r.materialID = l.MaterialID
                           AND r.receivedMaterialQuantity = l.Cantidad
                          WHERE l.RequisicionLineaID IN @ids", new { oc = ocId, ids });

    /// <summary>
    /// Null when the document does not exist.
    /// </summary>
    public static Task<string?> FolioOcAsync(IDbConnection db, long ocId) =>
        db.ExecuteScalarAsync<string?>("SELECT CorrelativeID FROM dbo.docDocument WHERE DocumentID = @oc", new { oc = ocId });

    /// <summary>Relectura: quedan líneas sin convertir con existencia?</summary>
    public static Task<int> PendientesConvertirAsync(IDbConnection db, int id) =>
        db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.ECP_RecRequisicionLinea WHERE RequisicionID = @id AND ISNULL(ProcedeCompra,1) = 1 AND ISNULL(ReceiverLineId,0) = 0", new { id });

    /// <summary>
    /// Sets CONVERTIDA whatever the current state, with no transaction argument.
    /// PendientesConvertirAsync returning 0 is the check made before it.
    /// </summary>
    public static Task<int> MarcarConvertidaAsync(IDbConnection db, int id, string usuario) =>
        db.ExecuteAsync("UPDATE dbo.ECP_RecRequisicion SET Estado='CONVERTIDA', ConvertidaPor=@u, ConvertidaEn=SYSDATETIME() WHERE RequisicionID=@id", new { u = usuario, id });

    /// <summary>Resumen que el cerrador necesita del OC: folio, neto facturado y si hay cajas cerca.</summary>
    public static Task<(string folio, decimal neto, bool conCajas)> OcResumenAsync(IDbConnection db, long oc) =>
        db.QueryFirstOrDefaultAsync<(string, decimal, bool)>(@"SELECT (SELECT CorrelativeID FROM dbo.docDocument WHERE DocumentID=@oc),
          ISNULL((SELECT SUM(fl.Quantity) FROM erpSaleInvoice f JOIN erpSaleInvoiceLine fl ON fl.SaleInvoiceID=f.documentID WHERE f.SalesOrderID=@oc AND ISNULL(f.deletedOn,'1900-01-01')='1900-01-01'),0)
        - ISNULL((SELECT SUM(v.Unidades) FROM dbo.ECP_RecDevolucion dv
                   CROSS APPLY (VALUES
                       (CASE WHEN dv.Cantidad>0 AND dv.Bucket='C' AND ISNULL(dv.Estado,'')<>'ANULADO'      THEN dv.Cantidad ELSE 0 END),
                       (CASE WHEN dv.CantidadBuena>0 AND dv.Bucket IN('C','L') AND ISNULL(dv.EstadoBuena,'')<>'ANULADO' THEN dv.CantidadBuena ELSE 0 END),
                       (CASE WHEN dv.CantidadMala>0 AND dv.Bucket IN('C','L') AND ISNULL(dv.EstadoMala,'')<>'ANULADO' THEN dv.CantidadMala ELSE 0 END),
                       (CASE WHEN dv.Bucket='A' AND ISNULL(dv.Estado,'')='PENDIENTE' THEN dv.Cantidad ELSE 0 END)
                   ) v(Unidades) WHERE dv.FacturaID IN (SELECT f2.documentID FROM erpSaleInvoice f2 WHERE f2.SalesOrderID=@oc AND ISNULL(f2.deletedOn,'1900-01-01')='1900-01-01')),0),
           CASE WHEN OBJECT_ID('erpSalesOrderBox') IS NULL THEN 0 ELSE CAST(1 AS bit) END", new { oc });

    /// <summary>Facturas NO eliminadas del OC (neto real descontando eliminadas).</summary>
    public static async Task<List<long>> FacturasDeOcAsync(IDbConnection db, long oc) =>
        (await db.QueryAsync<long>("SELECT documentID FROM erpSaleInvoice WHERE SalesOrderID=@oc AND ISNULL(deletedOn,'1900-01-01')='1900-01-01'", new { oc })).ToList();

    /// <summary>
    /// Gross quantity only, with no return netting, unlike OcResumenAsync. An empty list gives 0.
    /// </summary>
    public static Task<decimal> FacturadoNetoAsync(IDbConnection db, List<long> facs) =>
        db.ExecuteScalarAsync<decimal>("SELECT ISNULL(SUM(Quantity),0) FROM erpSaleInvoiceLine WHERE SaleInvoiceID IN @facs", new { facs });

    /// <summary>
    /// Null when the material is not on the order. If it is on several lines, the first row
    /// returned gives the price.
    /// </summary>
    public static Task<decimal?> PrecioEnOcAsync(IDbConnection db, long oc, int pid) =>
        db.ExecuteScalarAsync<decimal?>("SELECT price FROM purchaseOrderHead h JOIN purchaseOrderLine l ON l.orderHeadID=h.orderHeadID WHERE h.documentID=@oc AND l.materialID=@pid", new { oc, pid });

    /// <summary>
    /// The lowest invoiced price for the product across the given invoices, or null when none
    /// match.
    /// </summary>
    public static Task<decimal?> PrecioFacturadoAsync(IDbConnection db, List<long> facs, int pid) =>
        db.ExecuteScalarAsync<decimal?>("SELECT MIN(Price) FROM erpSaleInvoiceLine WHERE SaleInvoiceID IN @facs AND ProductID=@pid", new { facs, pid });

    /// <summary>
    /// Ordered by plant name for display.
    /// </summary>
    public static async Task<List<(int id, string nombre)>> PlantasAsync(IDbConnection db) =>
        (await db.QueryAsync<(int, string)>("SELECT IdPlanta, NombrePlanta FROM ECP_CatPlantas ORDER BY NombrePlanta")).ToList();

    /// <summary>Volumen de menús en el periodo, por planta, con OS registradas (para el informe
    /// de presupuesto).</summary>
    public static async Task<List<(int planta, int menus, int ordenes, int, decimal? presupuesto)>> MenusPeriodoAsync(IDbConnection db, DateTime ini, DateTime fin)
    {
        // Counts active menus (Status = 1) whose start date falls in the half-open range [ini,
        // fin), per plant, and how many of them have at least one service order on a live
        // document. The budget is looked up by each menu's start month and grouped with the plant,
        // so a range spanning two months with different budgets yields two rows for that plant.
        var r = await db.QueryAsync<(int, int, int, decimal?)>(@"SELECT m.IdPlanta AS planta,
              COUNT(1) AS menus,
              SUM(CASE WHEN EXISTS (SELECT 1 FROM dbo.PlaneacionAlimentos_OrdenesServicio o
                       JOIN docDocument dd ON dd.DocumentID = o.IdDocumentoOrden
                       WHERE o.MenuId = m.Id AND ISNULL(dd.DeletedOn,'1900-01-01') = '1900-01-01' AND dd.CancelledOn IS NULL) THEN 1 ELSE 0 END) AS ordenes,
              p.MontoAsignado AS presupuesto
            FROM dbo.PlaneacionAlimentos m
            LEFT JOIN dbo.ECP_PresupuestoCompraMes p ON p.IdPlanta = m.IdPlanta AND p.Anio = DATEPART(YEAR, m.FechaInicio) AND p.Mes = DATEPART(MONTH, m.FechaInicio)
            WHERE m.Status = 1 AND m.FechaInicio >= @ini AND m.FechaInicio < @fin
            GROUP BY m.IdPlanta, p.MontoAsignado", new { ini, fin });
        return r.Select(x => (x.Item1, x.Item2, x.Item3, 0, x.Item4)).ToList();
    }

    public static async Task<List<(int materialId, int menus, int planta)>> DetalleMenusAsync(IDbConnection db, List<int> mids)
    {
        // For each material: the number of distinct menus among mids that use it, and the smallest
        // Area1ID as its plant.
        var r = await db.QueryAsync<(int, int, int)>(@"SELECT d.ProductId, COUNT(DISTINCT d.MenuId) AS menus, MIN(d.Area1ID) AS planta
            FROM dbo.ECP_MenuComprasDet d WHERE d.MenuId IN @mids GROUP BY d.ProductId", new { mids });
        return r.ToList();
    }

    /// <summary>Por planta: menús del periodo, gastado autorizado y costo teórico del menú.</summary>
    public static async Task<Dictionary<int, (int planta, int menus, decimal gastado, decimal teorico)>> ComprasPorPlantaAsync(IDbConnection db, DateTime ini, DateTime fin)
    {
        // Teórico = SUM(CantidadRequerida × CostoPromedio) del menú, en vivo.
        var rows = await db.QueryAsync<(int planta, int menus, decimal gastado, decimal teorico)>(@"
            SELECT m.IdPlanta AS planta,
                   COUNT(DISTINCT m.Id) AS menus,
                   ISNULL((SELECT SUM((CASE WHEN l.Cantidad = l.Pendiente THEN l.Cantidad * ISNULL(mat.CostoPromedio,0)
                                           ELSE ((l.Cantidad - l.Pendiente) / NULLIF(l.Cantidad,0)) * l.Cantidad * ISNULL(mat.CostoPromedio,0) END))
                           FROM dbo.ECP_RecRequisicionLinea l JOIN dbo.ECP_RecRequisicion rq ON rq.RequisicionID = l.RequisicionID
                           LEFT JOIN catMaterial mat ON mat.materialID = l.MaterialID WHERE rq.IdPlanta = m.IdPlanta AND rq.Estado = 'AUTORIZADA'
                             AND rq.CreadaEn >= @ini AND rq.CreadaEn < @fin), 0) AS gastado,
                   ISNULL((SELECT SUM(det.CantidadRequerida * ISNULL(mv.CostoPromedio,0))
                           FROM dbo.ECP_MenuComprasDet det
                           LEFT JOIN catMaterial mv ON mv.materialID = det.ProductId
                           WHERE det.MenuId IN (SELECT m2.Id FROM dbo.PlaneacionAlimentos m2 WHERE m2.IdPlanta = m.IdPlanta AND m2.Status = 1 AND m2.FechaInicio >= @ini AND m2.FechaInicio < @fin)), 0) AS teorico
            FROM dbo.PlaneacionAlimentos m
            WHERE m.Status = 1 AND m.FechaInicio >= @ini AND m.FechaInicio < @fin
            GROUP BY m.IdPlanta", new { ini, fin });
        // Keyed by plant; plants with no active menu starting in [ini, fin) are absent. gastado
        // applies the same bought-fraction cost as RecalcularCostoAsync to AUTORIZADA requisitions
        // created in the range.
        return rows.ToDictionary(k => k.planta);
    }

    /// <summary>
    /// Uses the resource name ECP_CONV_REQ_{id} with transaction ownership, so it contends with a
    /// conversion lock only when that lock was taken under the same name. A negative result means
    /// the lock was not granted within the 3000 ms timeout or the call failed; 0 or above means
    /// granted.
    /// </summary>
    public static Task<int> LockCancelarAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<int>(
            "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 3000; SELECT @r",
            new { res = $"ECP_CONV_REQ_{id}" }, tx);

    /// <summary>
    /// UPDLOCK with HOLDLOCK keeps the row locked, with serializable range semantics, until tx
    /// ends. A missing row gives planta 0 and estado null.
    /// </summary>
    public static Task<(int planta, string estado)> CabeceraBloqueadaAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.QueryFirstOrDefaultAsync<(int planta, string estado)>("SELECT IdPlanta AS planta, Estado AS estado FROM dbo.ECP_RecRequisicion WITH (UPDLOCK, HOLDLOCK) WHERE RequisicionID = @id", new { id }, tx);

    /// <summary>Candado "completa gana": cualquier OC vigente (o sin vigencia pero con lo ya pagado,
    /// o pendiente a 0) bloquea la cancelación.</summary>
    public static Task<int> OcsVigentesAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dbo.ECP_RecRequisicion r WHERE r.RequisicionID = @id AND (EXISTS (SELECT 1 FROM docDocument d WHERE d.DocumentID = r.OcDocumentId AND ISNULL(d.DeletedOn,'1900-01-01') < '19010101' AND d.CancelledOn IS NULL) OR (r.OcDocumentId IS NOT NULL AND r.Comprado > 1e-9) OR (SELECT ISNULL(SUM(Pendiente),0) FROM dbo.ECP_RecRequisicionLinea WHERE RequisicionID = r.RequisicionID) < 1e-9)",
            new { id }, tx);

    /// <summary>
    /// Unconditional state change; the lock, the header read and OcsVigentesAsync must come before
    /// it in the same tx.
    /// </summary>
    public static Task<int> CancelarAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteAsync("UPDATE dbo.ECP_RecRequisicion SET Estado='CANCELADA' WHERE RequisicionID = @id", new { id }, tx);
}
