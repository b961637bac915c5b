/*
 * Reads the data behind ZIP package mailings of CFDI invoices. FacturasPendientesAsync builds its
 * WHERE clause from optional filters. It lists live, stamped invoices for a client and period that
 * no earlier mailing contains, with the columns a package row needs. The other methods read back a
 * stored mailing, the invoices it holds, and the XML path of a single invoice. Whether an invoice
 * counts as already sent depends only on rows in ceCfdiPaqueteEnvioDocumento.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>SQL del paquete (ZIP) de facturas CFDI. Solo lectura.</summary>
public static class CfdiPaqueteDatos
{
    /// <summary>Facturas (ModuleID=21) del cliente cuya FECHA FISCAL cae en [inicioDt, finExcl),
    /// con CFDI timbrado (UUID), vigentes y NO incluidas en ningún envío previo.</summary>
    public static Task<IEnumerable<object>> FacturasPendientesAsync(IDbConnection db,int? clienteId,
        DateTime? inicioDt,DateTime? finExcl)
    {
        // A FiscalDate equal to the sentinel in the NULLIF counts as missing, and DocumentDate is
        // used instead. The same expression is used for filtering, for FiscalIso and for ordering,
        // so all three always agree.
        var fecha="COALESCE(NULLIF(f.FiscalDate,'19800101'),d.DocumentDate)";
        // The fiscal table is LEFT JOINed, so requiring a non-empty UUID also drops invoices that
        // have no fiscal row.
        var w="WHERE d.ModuleID=21 AND d.DeletedOn IS NULL AND d.VoidedOn IS NULL AND ISNULL(d.IsVoid,0)=0 "+
           $"AND NULLIF(f.UUID,'') IS NOT NULL AND {fecha} IS NOT NULL ";
        // A null, zero or negative client ID applies no client filter and lists every client.
        if(clienteId.HasValue&&clienteId.Value>0)w+="AND d.BusinessEntityID=@clienteId ";
        // The range is half-open: inicioDt is inclusive. To cover a whole month, pass its first
        // day here and the first day of the next month as finExcl.
        if(inicioDt.HasValue)w+=$"AND {fecha}>=@inicioDt ";
        // The end is exclusive, so an invoice dated exactly finExcl is left out.
        if(finExcl.HasValue)w+=$"AND {fecha}<@finExcl ";
        // Excludes an invoice already linked to any mailing, whatever that mailing's client or
        // period.
        w+="AND NOT EXISTS (SELECT 1 FROM ceCfdiPaqueteEnvioDocumento pd WITH (NOLOCK) WHERE pd.ModuleID=21 AND pd.DocumentID=d.DocumentID) ";
        // FolioSae falls back to the DocumentID when Folio is blank. Rows are ordered by the same
        // fiscal date expression, then by Folio and DocumentID.
        return db.QueryAsync<object>(
            "SELECT d.DocumentID,d.BusinessEntityID AS ClienteID,COALESCE(be.cLegalName,be.cRazonSocial,be.cName) AS Cliente,"+
            "FORMAT(d.DocumentDate,'yyyy-MM-dd') AS EmisionIso,FORMAT("+fecha+",'yyyy-MM-dd') AS FiscalIso,"+
            "LTRIM(RTRIM(CAST(d.FolioPrefix AS VARCHAR(40)))) AS FolioPrefix,"+
            "LTRIM(RTRIM(CAST(d.Folio AS VARCHAR(60)))) AS Folio,"+
            "COALESCE(NULLIF(LTRIM(RTRIM(CAST(d.Folio AS VARCHAR(60)))),''),CAST(d.DocumentID AS VARCHAR(30))) AS FolioSae,"+
            "CAST(f.UUID AS VARCHAR(64)) AS Uuid,CAST(f.CFDFileXML AS VARCHAR(400)) AS CfdFileXml,"+
            "CAST(d.Total AS DECIMAL(18,2)) AS Total,d.ExchangeRate AS TipoCambio,"+
            "LTRIM(RTRIM(CAST(curr.cAbbreviation AS VARCHAR(10)))) AS Moneda,"+
            "pt.iDays AS PlazoDias,CAST(pt.cName AS VARCHAR(80)) AS CondicionPago,"+
            "d.DocumentID AS Id FROM docDocument d WITH (NOLOCK) "+
            "LEFT JOIN docDocumentFiscal f WITH (NOLOCK) ON f.DocumentID=d.DocumentID "+
            "LEFT JOIN comBusinessEntity be WITH (NOLOCK) ON be.BusinessEntityID=d.BusinessEntityID "+
            "LEFT JOIN comPaymentTermCondition pt WITH (NOLOCK) ON pt.PaymentTermID=d.PaymentTermID "+
            "LEFT JOIN fisCurrency curr WITH (NOLOCK) ON curr.CurrencyID=d.CurrencyID "+
            w+"ORDER BY "+fecha+",d.Folio,d.DocumentID",
            new{clienteId,inicioDt,finExcl});
    }
    /// <summary>Resumen del envío (Id) con el nombre del cliente.</summary>
    public static Task<object?> InfoAsync(IDbConnection db,int id)=>db.QueryFirstOrDefaultAsync<object?>(
        "SELECT TOP 1 e.Id,e.ClienteId,e.InclusionTipo,e.InclusionFolio,e.InclusionInicio,"+
        "e.InclusionFin,e.Asunto,e.NombreZip,e.TotalFacturas,e.TotalMonto,e.EnviadoEn,"+
        "e.EnviadosConEC,e.CorreosOmitidos,e.ChecksumZip,e.TamanioZip,"+
        "COALESCE(NULLIF(be.cLegalName,''),NULLIF(be.cRazonSocial,''),NULLIF(be.cName,''),'') AS ClienteNombre "+
        "FROM ceCfdiPaqueteEnvio e WITH (NOLOCK) LEFT JOIN comBusinessEntity be WITH (NOLOCK) "+
        "ON be.BusinessEntityID=e.ClienteId WHERE e.Id=@id",new{id});
    /// <summary>Facturas incluidas en el envío @id.</summary>
    public static Task<IEnumerable<object>> FacturasAsync(IDbConnection db,int id)=>db.QueryAsync<object>(
        "SELECT pd.DocumentID,pd.FolioSae,pd.FiscalDate,pd.Total,pd.Moneda "+
        "FROM ceCfdiPaqueteEnvioDocumento pd WITH (NOLOCK) WHERE pd.EnvioId=@id "+
        "ORDER BY pd.FiscalDate,pd.FolioSae",new{id});
    /// <summary>Ruta del XML de una factura.</summary>
    public static Task<string?> XmlRespaldoAsync(IDbConnection db,long docId)=>db.QueryFirstOrDefaultAsync<string?>(
        "SELECT LTRIM(RTRIM(CAST(f.CFDFileXML AS VARCHAR(400)))) FROM docDocument d WITH (NOLOCK) "+
        "LEFT JOIN docDocumentFiscal f WITH (NOLOCK) ON f.DocumentID=d.DocumentID WHERE d.DocumentID=@doc",new{doc=docId});
}
