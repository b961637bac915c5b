/*
 * Stores bank reconciliation matches in ceConciliacionBancaria, pairing one deposit movement with
 * one received payment. The write-side methods run on the caller's transaction and lock what they
 * read. A caller can take the app lock, read the deposit and the payment, check that neither is
 * already matched, and then insert or undo, all before committing. The listing methods read with
 * NOLOCK to feed screens. Unique indexes allow only one match per movement and one per payment.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>
/// The trx-taking methods hold their row and range locks until the caller's transaction ends, so
/// they only protect one another when they share that transaction.
/// </summary>
public static class ConciliacionDatos
{
    /// <summary>
    /// Creates the table and its indexes only when the table is absent, so running it again does
    /// nothing. Once the table exists, a second insert for the same IdMovBanco or the same
    /// IdPagoRecibido fails on a unique index.
    /// </summary>
    public static Task AsegurarTablaAsync(IDbConnection db)=>db.ExecuteAsync(
        "IF OBJECT_ID('dbo.ceConciliacionBancaria','U') IS NULL "+
        "BEGIN "+
        "CREATE TABLE dbo.ceConciliacionBancaria("+
        "Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_ceConciliacionBancaria PRIMARY KEY CLUSTERED,"+
        "IdMovBanco INT NOT NULL,"+
        "IdPagoRecibido INT NOT NULL,"+
        "FolioFinanciero NVARCHAR(50) NULL,"+
        "TipoMatch NVARCHAR(20) NOT NULL,"+
        "Diferencia NUMERIC(18,4) NULL,"+
        "Notas NVARCHAR(MAX) NULL,"+
        "ConciliadoPor NVARCHAR(100) NULL,"+
        "ConciliadoEn DATETIME2(0) NOT NULL CONSTRAINT DF_ceConciliacionBancaria_ConciliadoEn DEFAULT SYSDATETIME()"+
        "); "+
        "CREATE UNIQUE INDEX UX_ceConciliacionBancaria_IdMovBanco ON dbo.ceConciliacionBancaria(IdMovBanco); "+
        "CREATE UNIQUE INDEX UX_ceConciliacionBancaria_IdPagoRecibido ON dbo.ceConciliacionBancaria(IdPagoRecibido); "+
        "CREATE INDEX IX_ceConciliacionBancaria_Fecha ON dbo.ceConciliacionBancaria(ConciliadoEn) INCLUDE(IdMovBanco,IdPagoRecibido,TipoMatch); "+
        "END");
    /// <summary>
    /// Requests an exclusive application lock owned by the transaction, waiting up to 10000 ms.
    /// sp_getapplock returns 0 or 1 when the lock is granted and a negative value on timeout,
    /// cancel, deadlock or error, so the caller must check for a value of 0 or more. The lock is
    /// released when the transaction ends.
    /// </summary>
    public static Task<int> CandadoAsync(IDbConnection db,IDbTransaction trx,string recurso)=>
        db.ExecuteScalarAsync<int>("DECLARE @r INT;EXEC @r=sp_getapplock @Resource=@res,@LockMode='Exclusive',@LockOwner='Transaction',@LockTimeout=10000;SELECT @r;",new{res=recurso},trx);
    /// <summary>
    /// Locks the movement row for the rest of the transaction. Returns null when the movement does
    /// not exist or its Abono is null.
    /// </summary>
    public static Task<decimal?> AbonoAsync(IDbConnection db,IDbTransaction trx,int idMovBanco)=>
        db.QueryFirstOrDefaultAsync<decimal?>("SELECT Abono FROM dbo.ecMovimientoBanco WITH (UPDLOCK,ROWLOCK) WHERE IdMovBanco=@id",new{id=idMovBanco},trx);
    /// <summary>
    /// HOLDLOCK keeps a range lock, so no other transaction can insert a match for this movement
    /// before commit, even when no match exists yet.
    /// </summary>
    public static Task<int?> ConciliacionDelMovimientoAsync(IDbConnection db,IDbTransaction trx,int idMovBanco)=>
        db.QueryFirstOrDefaultAsync<int?>("SELECT Id FROM dbo.ceConciliacionBancaria WITH (UPDLOCK,HOLDLOCK) WHERE IdMovBanco=@id",new{id=idMovBanco},trx);
    /// <summary>
    /// Returns the default tuple, with Importe and Folio both null, when no payment has that ID.
    /// </summary>
    public static Task<(decimal?Importe,string Folio)> PagoRecibidoAsync(IDbConnection db,IDbTransaction trx,int idPago)=>
        db.QueryFirstOrDefaultAsync<(decimal?,string)>("SELECT Importe,Folio FROM dbo.ceCobrosPagosRecibidos WITH (UPDLOCK,ROWLOCK) WHERE IdPago=@id",new{id=idPago},trx);
    /// <summary>
    /// Reads a payment from the financial operations instead, only when it belongs to the given
    /// module. Here Folio is a label that falls back from razón social to name, then to
    /// identification number, then to the operation ID.
    /// </summary>
    public static Task<(decimal?Importe,string Folio)> CobroBritevexAsync(IDbConnection db,IDbTransaction trx,int financialOperationId,int moduloCobros)=>
        db.QueryFirstOrDefaultAsync<(decimal?,string)>(
            "SELECT fo.Amount,COALESCE(be.cRazonSocial,be.cName,be.cIdentificationNumber,CAST(fo.FinancialOperationID AS VARCHAR(30))) AS Folio FROM dbo.docFinancialOperation fo WITH (UPDLOCK,ROWLOCK) LEFT JOIN dbo.comBusinessEntity be WITH (NOLOCK) ON be.BusinessEntityID=fo.BusinessEntityID WHERE fo.FinancialOperationID=@fid AND fo.ModuleID=@modCobros",
            new{fid=financialOperationId,modCobros=moduloCobros},trx);
    /// <summary>
    /// Takes the newest match (highest Id) for the payment and range-locks it the same way as the
    /// movement lookup.
    /// </summary>
    public static Task<int?> MovimientoDelPagoAsync(IDbConnection db,IDbTransaction trx,int idPago)=>
        db.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 IdMovBanco FROM dbo.ceConciliacionBancaria WITH (UPDLOCK,HOLDLOCK) WHERE IdPagoRecibido=@id ORDER BY Id DESC",new{id=idPago},trx);
    /// <summary>
    /// ConciliadoEn is left to its column default.
    /// </summary>
    public static Task InsertarAsync(IDbConnection db,IDbTransaction trx,int idMovBanco,int idPagoRecibido,string? folioFinanciero,string tipoMatch,decimal diferencia,string? notas,string? usuario)=>
        db.ExecuteAsync("INSERT INTO dbo.ceConciliacionBancaria(IdMovBanco,IdPagoRecibido,FolioFinanciero,TipoMatch,Diferencia,Notas,ConciliadoPor) VALUES(@IdMovBanco,@IdPagoRecibido,@FolioFinanciero,@TipoMatch,@Diferencia,@Notas,@usuario)",new{IdMovBanco=idMovBanco,IdPagoRecibido=idPagoRecibido,FolioFinanciero=folioFinanciero,TipoMatch=tipoMatch,Diferencia=diferencia,Notas=notas,usuario},trx);
    /// <summary>
    /// Stamps only a match that has not been undone yet. The returned row count is 0 when the Id is
    /// unknown or the match was already undone.
    /// </summary>
    public static Task<int> RegistrarDeshacerAsync(IDbConnection db,IDbTransaction trx,int id,string? motivo,string? usuario)=>
        db.ExecuteAsync("UPDATE dbo.ceConciliacionBancaria SET DeshechaEn=SYSDATETIME(),DeshechaPor=@usuario,MotivoDeshacer=@motivo WHERE Id=@id AND DeshechaEn IS NULL",new{id,motivo,usuario},trx);
    /// <summary>
    /// Removes the match row outright.
    /// </summary>
    public static Task BorrarAsync(IDbConnection db,IDbTransaction trx,int id)=>
        db.ExecuteAsync("DELETE FROM dbo.ceConciliacionBancaria WHERE Id=@id",new{id},trx);
    /// <summary>
    /// Lists only movements with Cargo 0. The date range includes both ends, compared on the date
    /// part. Conciliado is 1 when a match row exists for the movement.
    /// </summary>
    public static Task<IEnumerable<dynamic>> AbonosAsync(IDbConnection db,DateTime ini,DateTime fin,int maxFilas)=>
        db.QueryAsync<dynamic>("SELECT TOP (@maxFilas) m.IdMovBanco,CONVERT(DATE,m.Fecha) AS Fecha,CONVERT(DATE,m.FechaOptimaConciliacion) AS FechaOptima,m.Origen,m.Descripcion,CAST(m.Abono AS DECIMAL(18,2)) AS Abono,c.IdPagoRecibido,c.FolioFinanciero,CASE WHEN c.Id IS NULL THEN 0 ELSE 1 END AS Conciliado FROM dbo.ecMovimientoBanco m WITH (NOLOCK) LEFT JOIN dbo.ceConciliacionBancaria c WITH (NOLOCK) ON c.IdMovBanco=m.IdMovBanco WHERE m.Cargo=0 AND CONVERT(DATE,m.Fecha)>=@ini AND CONVERT(DATE,m.Fecha)<=@fin ORDER BY m.Fecha DESC,m.IdMovBanco DESC",new{ini,fin,maxFilas});
    /// <summary>
    /// Joins captured payments with live collections operations whose Status is 1 or 2. An
    /// operation's date is the earliest FiscalDate of its detail lines, so an operation with no
    /// detail lines fails the HAVING test and drops out. The end date is exclusive here, unlike
    /// AbonosAsync. Each branch has its own TOP, so the result can hold up to twice maxFilas rows.
    /// </summary>
    public static Task<IEnumerable<dynamic>> PagosAsync(IDbConnection db,DateTime ini,DateTime fin,int maxFilas,int moduloCobros)=>
        db.QueryAsync<dynamic>("SELECT TOP (@maxFilas) IdPago,FechaCaptura,FolioFinanciero,Folio,Factura,Importe,Empresa,BusinessEntityID FROM dbo.ceCobrosPagosRecibidos WITH (NOLOCK) WHERE FechaCaptura>=@ini AND FechaCaptura<@fin UNION ALL SELECT TOP (@maxFilas) fo.FinancialOperationID AS IdPago,MIN(CONVERT(DATE,d.FiscalDate)) AS FechaCaptura,CAST(fo.FinancialOperationID AS VARCHAR(30)) AS FolioFinanciero,CAST(fo.DocumentNumber AS VARCHAR(50)) AS Folio,'' AS Factura,fo.Amount AS Importe,COALESCE(be.cRazonSocial,be.cName,be.cIdentificationNumber) AS Empresa,fo.BusinessEntityID FROM dbo.docFinancialOperation fo WITH (NOLOCK) LEFT JOIN dbo.comBusinessEntity be WITH (NOLOCK) ON be.BusinessEntityID=fo.BusinessEntityID LEFT JOIN dbo.docDocumentDetail d WITH (NOLOCK) ON d.FinancialOperationID=fo.FinancialOperationID WHERE fo.ModuleID=@modCobros AND fo.DeletedOn IS NULL AND fo.Status IN(1,2) AND fo.FinancialOperationID>0 GROUP BY fo.FinancialOperationID,fo.DocumentNumber,fo.Amount,be.cRazonSocial,be.cName,be.cIdentificationNumber,fo.BusinessEntityID HAVING MIN(CONVERT(DATE,d.FiscalDate))>=@ini AND MIN(CONVERT(DATE,d.FiscalDate))<@fin ORDER BY FechaCaptura DESC,IdPago DESC",new{ini,fin,maxFilas,modCobros=moduloCobros});
    /// <summary>
    /// Lists matches whose movement is missing from ecMovimientoBanco or whose IdPagoRecibido is
    /// missing from ceCobrosPagosRecibidos, newest first.
    /// </summary>
    public static Task<IEnumerable<dynamic>> HuerfanasAsync(IDbConnection db,int maxFilas)=>
        db.QueryAsync<dynamic>("SELECT TOP (@maxFilas) c.Id,c.IdMovBanco,c.IdPagoRecibido,c.FolioFinanciero,c.TipoMatch,c.Diferencia FROM dbo.ceConciliacionBancaria c WITH (NOLOCK) LEFT JOIN dbo.ecMovimientoBanco m WITH (NOLOCK) ON m.IdMovBanco=c.IdMovBanco LEFT JOIN dbo.ceCobrosPagosRecibidos p WITH (NOLOCK) ON p.IdPago=c.IdPagoRecibido WHERE m.IdMovBanco IS NULL OR p.IdPago IS NULL ORDER BY c.ConciliadoEn DESC",new{maxFilas});
    public static Task<IEnumerable<dynamic>> RepsBritevexAsync(IDbConnection db,DateTime ini,DateTime fin,string? clienteLike,int maxFilas)
    {
        // The client filter is added only when clienteLike is not null. Any wildcards must already
        // be in the value, which is bound as a parameter rather than spliced into the text.
        var filtroCliente=clienteLike is null?"":"AND COALESCE(c.cRazonSocial,c.cName,c.cRFC,CAST(d.BusinessEntityID AS VARCHAR(30))) LIKE @cliente ";
        // Lists live, non-void invoices in module 21 whose DocumentTypeID is 21 or null and whose
        // fiscal row has a non-blank UUID. The INNER JOIN requires a fiscal row. The fiscal-date
        // range includes both ends, and the newest invoices come first.
        var sql=$"SELECT TOP (@maxFilas) d.DocumentID,CONVERT(DATE,d.FiscalDate) AS FechaFiscal,LTRIM(RTRIM(CAST(fd.Titulo AS VARCHAR(50)))) AS Serie,LTRIM(RTRIM(CAST(d.Folio AS VARCHAR(50)))) AS Folio,LTRIM(RTRIM(fd.UUID)) AS Uuid,d.Total AS Monto,d.BalanceSigned AS Saldo,COALESCE(c.cRazonSocial,c.cName,c.cRFC,CAST(d.BusinessEntityID AS VARCHAR(30))) AS Cliente FROM dbo.docDocument d WITH (NOLOCK) INNER JOIN dbo.docDocumentFiscal fd WITH (NOLOCK) ON fd.DocumentID=d.DocumentID LEFT JOIN dbo.comBusinessEntity c WITH (NOLOCK) ON c.BusinessEntityID=d.BusinessEntityID WHERE d.ModuleID=21 AND ISNULL(d.DocumentTypeID,21)=21 AND d.DeletedOn IS NULL AND d.VoidedOn IS NULL AND ISNULL(d.IsVoid,0)=0 AND CONVERT(DATE,d.FiscalDate)>=@ini AND CONVERT(DATE,d.FiscalDate)<=@fin AND NULLIF(LTRIM(RTRIM(ISNULL(fd.UUID,''))),'') IS NOT NULL {filtroCliente}ORDER BY d.FiscalDate DESC,d.Folio DESC";
        // @cliente is always bound, and it is null when the filter is off.
        return db.QueryAsync<dynamic>(sql,new{ini,fin,cliente=clienteLike,maxFilas});
    }
}
