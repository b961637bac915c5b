/*
 * Looks up electronic tax invoices (CFDI) by folio and reads the header, parties, lines and taxes
 * of an invoice document. Folio lookups come in three forms: against sales documents, against
 * financial operations (returned with EsRep 1), and a combined fallback that ranks both sources in
 * one query. Each lookup returns a CfdiRef whose XmlPath and Uuid come from docDocumentCFD,
 * preferring a row with a non-empty CFDIFolioFiscal when a record has several. The remaining
 * methods each run one read by ID and return a dynamic row or list. Everything reads with NOLOCK
 * and nothing writes.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>
/// Holds no state. Every method takes an open IDbConnection from the caller and runs a single
/// Dapper query on it, so the caller owns the connection's lifetime.
/// </summary>
public static class CfdiDatos
{
    private const string SqlPorDocumento="""

                    SELECT CAST(d.DocumentID AS BIGINT) AS DocumentID, CAST(NULL AS BIGINT) AS FinancialOperationID,
                           CAST(d.BusinessEntityID AS BIGINT) AS BusinessEntityID, CAST(d.ModuleID AS BIGINT) AS ModuleID,
                           CAST(cfd.CFDFileXML AS NVARCHAR(MAX)) AS XmlPath, CAST(cfd.CFDIFolioFiscal AS NVARCHAR(100)) AS Uuid,
                           CASE WHEN ISNULL(cfd.CFDIFolioFiscal,'') <> '' THEN 1 ELSE 0 END AS Timbrada, 0 AS EsRep
                    FROM docDocument d WITH(NOLOCK)
                    OUTER APPLY (
                        SELECT TOP 1 c.DocumentID, c.CFDFileXML, c.CFDIFolioFiscal FROM docDocumentCFD c WITH(NOLOCK)
                        WHERE c.DocumentID = d.DocumentID
                        ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'') <> '' THEN 0 ELSE 1 END
                    ) cfd
                    WHERE d.DeletedOn IS NULL
                      AND (d.ModuleID = 21 OR cfd.DocumentID IS NOT NULL)
                      AND (d.Folio = @folio OR ISNULL(d.FolioPrefix,'') + ISNULL(d.Folio,'') = @folio)
                      AND (@documentId IS NULL OR d.DocumentID = @documentId)
""";
    /// <summary>
    /// Matches an operation's DocumentNumber either bare or with 'REP' in front, so operation
    /// number 55 answers to both "55" and "REP55". Because of the CROSS APPLY, an operation with no
    /// CFD row is never returned. DocumentID and ModuleID always come back null.
    /// </summary>
    private const string SqlPorOperacion="""

                    SELECT CAST(NULL AS BIGINT) AS DocumentID, CAST(f.FinancialOperationID AS BIGINT) AS FinancialOperationID,
                           CAST(f.BusinessEntityID AS BIGINT) AS BusinessEntityID, CAST(NULL AS BIGINT) AS ModuleID,
                           CAST(cfd.CFDFileXML AS NVARCHAR(MAX)) AS XmlPath, CAST(cfd.CFDIFolioFiscal AS NVARCHAR(100)) AS Uuid,
                           CASE WHEN ISNULL(cfd.CFDIFolioFiscal,'') <> '' THEN 1 ELSE 0 END AS Timbrada, 1 AS EsRep
                    FROM docFinancialOperation f WITH(NOLOCK)
                    CROSS APPLY (
                        SELECT TOP 1 c.CFDFileXML, c.CFDIFolioFiscal FROM docDocumentCFD c WITH(NOLOCK)
                        WHERE c.FinancialOperationID = f.FinancialOperationID
                        ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'') <> '' THEN 0 ELSE 1 END
                    ) cfd
                    WHERE f.DeletedOn IS NULL
                      AND ('REP' + CAST(f.DocumentNumber AS VARCHAR(50)) = @folio OR CAST(f.DocumentNumber AS VARCHAR(50)) = @folio)
                      AND (@operacionId IS NULL OR f.FinancialOperationID = @operacionId)
""";
    /// <summary>
    /// Returns null when no live document matches the folio.
    /// </summary>
    public static Task<CfdiRef?> PorDocumentoAsync(IDbConnection db,string folio,long? documentId) =>
        db.QueryFirstOrDefaultAsync<CfdiRef>(SqlPorDocumento,new{folio,documentId});
    /// <summary>
    /// Returns null when no live operation with a CFD row matches the folio.
    /// </summary>
    public static Task<CfdiRef?> PorOperacionAsync(IDbConnection db,string folio,long? operacionId) =>
        db.QueryFirstOrDefaultAsync<CfdiRef>(SqlPorOperacion,new{folio,operacionId});
    /// <summary>Última resolución de fallback: localiza el CFDI por folio sin importar módulo ni si es REP.</summary>
    public static Task<CfdiRef?> PorFolioAsync(IDbConnection db,string folio) =>
        db.QueryFirstOrDefaultAsync<CfdiRef>("""
                SELECT TOP 1 CAST(NULL AS BIGINT) AS DocumentID, CAST(NULL AS BIGINT) AS FinancialOperationID,
                       CAST(x.BusinessEntityID AS BIGINT) AS BusinessEntityID, CAST(x.ModuleID AS BIGINT) AS ModuleID,
                       CAST(x.CFDFileXML AS NVARCHAR(MAX)) AS XmlPath, CAST(x.CFDIFolioFiscal AS NVARCHAR(100)) AS Uuid,
                       CASE WHEN ISNULL(x.CFDIFolioFiscal,'') <> '' THEN 1 ELSE 0 END AS Timbrada,
                       CAST(0 AS BIT) AS EsRep
                FROM (
                    SELECT d.DocumentID, d.BusinessEntityID, d.ModuleID, cfd.CFDFileXML, cfd.CFDIFolioFiscal,
                           10 AS Orden
                    FROM docDocument d WITH(NOLOCK)
                    OUTER APPLY (SELECT TOP 1 c.CFDFileXML,c.CFDIFolioFiscal FROM docDocumentCFD c WITH(NOLOCK)
                                 WHERE c.DocumentID=d.DocumentID ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'')<>'' THEN 0 ELSE 1 END) cfd
                    WHERE d.DeletedOn IS NULL
                      AND (d.Folio = @folio OR CAST(ISNULL(d.FolioPrefix,'') AS VARCHAR(60)) + CAST(ISNULL(d.Folio,'') AS VARCHAR(60)) = @folio)
                    UNION ALL
                    SELECT NULL, f.BusinessEntityID, NULL, cfd.CFDFileXML, cfd.CFDIFolioFiscal,
                           CASE WHEN 'REP' + CAST(f.DocumentNumber AS VARCHAR(50)) = @folio THEN 20 ELSE 30 END AS Orden
                    FROM docFinancialOperation f WITH(NOLOCK)
                    CROSS APPLY (SELECT TOP 1 c.CFDFileXML,c.CFDIFolioFiscal FROM docDocumentCFD c WITH(NOLOCK)
                                 WHERE c.FinancialOperationID=f.FinancialOperationID
                                 ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'')<>'' THEN 0 ELSE 1 END) cfd
                    WHERE f.DeletedOn IS NULL
                      AND (CAST(f.DocumentNumber AS VARCHAR(50)) = @folio OR 'REP' + CAST(f.DocumentNumber AS VARCHAR(50)) = @folio)
                ) x
                ORDER BY CASE WHEN x.CFDFileXML IS NULL AND x.CFDIFolioFiscal IS NULL THEN 1 ELSE 0 END, x.Orden,
                         CASE WHEN ISNULL(x.CFDIFolioFiscal,'')<>'' THEN 0 ELSE 1 END,
                         CASE WHEN ISNULL(x.CFDFileXML,'')<>'' THEN 0 ELSE 1 END
                """,new{folio});
    /// <summary>
    /// Returns distinct, trimmed CFD file paths that contain a "cfds" folder segment between
    /// slashes or backslashes and end in .xml or .pdf. The LIKE tests run on lowercased text, so
    /// letter case does not matter. Null and blank paths are skipped before the pattern test.
    /// </summary>
    public static Task<IEnumerable<string?>> RutasCfdAsync(IDbConnection db)=>db.QueryAsync<string?>("""
                SELECT DISTINCT LTRIM(RTRIM(CAST(CFDFileXML AS NVARCHAR(MAX)))) AS ruta
                FROM docDocumentCFD WITH (NOLOCK)
                WHERE CFDFileXML IS NOT NULL AND RTRIM(CFDFileXML) <> ''
                  AND LOWER(CAST(CFDFileXML AS NVARCHAR(MAX))) LIKE '%[/\]cfds[/\]%'
                  AND (LOWER(CAST(CFDFileXML AS NVARCHAR(MAX))) LIKE '%.xml' OR LOWER(CAST(CFDFileXML AS NVARCHAR(MAX))) LIKE '%.pdf')
                """);
    /// <summary>
    /// Builds a display reference for one document. The folio falls back to FolioPrefix and then to
    /// the DocumentID as text. The client falls back through the name columns to "CLIENTE "
    /// followed by the entity ID. The LEFT JOINs keep the row even when the entity or fiscal data
    /// is missing. For an unknown docId the result is the default tuple, with every element null.
    /// </summary>
    public static Task<(string Folio,string Cliente,string? Titulo)> ReferenciaAsync(IDbConnection db,long docId)=>db.QueryFirstOrDefaultAsync<(string Folio,string Cliente,string? Titulo)>("""
                SELECT COALESCE(NULLIF(LTRIM(RTRIM(CAST(d.Folio AS VARCHAR(80)))),''),
                       NULLIF(LTRIM(RTRIM(CAST(d.FolioPrefix AS VARCHAR(80)))),''),
                       CAST(d.DocumentID AS VARCHAR(30))) AS Folio,
                       CAST(COALESCE(be.cName,be.cRazonSocial,be.cLegalName,CONCAT('CLIENTE ',be.BusinessEntityID)) AS VARCHAR(250)) AS Cliente,
                       CAST(df.Titulo AS VARCHAR(120)) AS Titulo
                FROM docDocument d WITH (NOLOCK)
                LEFT JOIN comBusinessEntity be WITH (NOLOCK) ON be.BusinessEntityID=d.BusinessEntityID
                LEFT JOIN docDocumentFiscal df WITH (NOLOCK) ON df.DocumentID=d.DocumentID
                WHERE d.DocumentID=@docId
                """,new{docId});
    /// <summary>
    /// Returns a row only for a live document in module 21. A null result means the ID is not such
    /// a document.
    /// </summary>
    public static Task<object?> FacturaParaTokensAsync(IDbConnection db,long documentId)=>db.QueryFirstOrDefaultAsync<object?>("SELECT d.DocumentID AS Id, d.ModuleID, d.BusinessEntityID FROM docDocument d WITH (NOLOCK) WHERE d.DocumentID = @documentId AND d.ModuleID = 21 AND d.DeletedOn IS NULL",new{documentId});
    /// <summary>
    /// Picks one regime for the entity. Enabled regimes come first, then the default regime, then
    /// the highest regime code as the tie-breaker.
    /// </summary>
    public static Task<object?> RegimenAsync(IDbConnection db,long id)=>db.QueryFirstOrDefaultAsync<object?>("SELECT TOP 1 tr.cTaxRegimeCode AS Clave, tr.cName AS Descripcion FROM fisBusinessEntityRegime x WITH (NOLOCK) JOIN fisTaxRegime tr WITH (NOLOCK) ON tr.TaxRegimeID=x.TaxRegimeID WHERE x.BusinessEntityID=@id ORDER BY x.IndEnabled DESC, x.DefaultRegime DESC, tr.cTaxRegimeCode DESC",new{id});
    /// <summary>
    /// Uses the entity's address with the highest BusinessEntityAddressID. The postal code falls
    /// back from cZipCode to cIndex. The regime comes from the postal-code table, or else from an
    /// enabled regime tied to that same address.
    /// </summary>
    public static Task<object?> DomicilioReceptorAsync(IDbConnection db,long id)=>db.QueryFirstOrDefaultAsync<object?>("""
            SELECT TOP 1 ISNULL(a.cZipCode,a.cIndex) AS CodigoPostal, ISNULL(cp.FiscalRegimenCode,r.cTaxRegimeCode) AS RegimenFiscal
            FROM comAddress a WITH (NOLOCK) LEFT JOIN fisCountryPostalCodeISO cp WITH (NOLOCK) ON cp.CountryPostalCodeID=a.CountryPostalCodeID
            LEFT JOIN fisBusinessEntityRegime er WITH (NOLOCK) ON er.BusinessEntityID=a.BusinessEntityID AND er.BusinessEntityAddressID=a.BusinessEntityAddressID AND er.IndEnabled=1
            LEFT JOIN fisTaxRegime r WITH (NOLOCK) ON r.TaxRegimeID=er.TaxRegimeID
            WHERE a.BusinessEntityID=@id ORDER BY a.BusinessEntityAddressID DESC
            """,new{id});
    /// <summary>
    /// Reads the document header and fills missing fiscal values with fixed defaults, including
    /// CurrencyID 1 and ExchangeRate 1. Uuid carries the document ID as text, not a stamped folio
    /// fiscal. A document with no fiscal row still returns a row: the ISNULL columns take their
    /// defaults and the other fiscal columns are null.
    /// </summary>
    public static Task<object?> EncabezadoAsync(IDbConnection db,long documentId)=>db.QueryFirstOrDefaultAsync<object?>("""
            SELECT TOP 1 d.BusinessEntityID, d.BranchID AS BranchOfficeID,
                   CAST(@documentId AS VARCHAR(100)) AS Uuid, f.FiscalVoucherTypeID,
                   'Factura' AS TipoCfdi, ISNULL(f.FormatCode,'98') AS FormatCode,
                   f.IndApplyImplicitRetention, ISNULL(f.InvoiceTypeID,2) AS InvoiceTypeID,
                   ISNULL(f.TaxExemptionReasonID,13) AS TaxExemptionReasonID,
                   ISNULL(d.CurrencyID,1) AS CurrencyID, ISNULL(f.ExchangeRate,1) AS ExchangeRate
            FROM docDocument d WITH (NOLOCK) LEFT JOIN docDocumentFiscal f WITH (NOLOCK) ON f.DocumentID=d.DocumentID
            WHERE d.DocumentID=@documentId
            """,new{documentId});
    /// <summary>
    /// The name skips empty strings: legal name first, then razón social, and cName last.
    /// </summary>
    public static Task<object?> EmisorAsync(IDbConnection db,long id)=>db.QueryFirstOrDefaultAsync<object?>("SELECT TOP 1 be.IdentificationNumber AS BusinessEntityRFC, COALESCE(NULLIF(be.cLegalName,''),NULLIF(be.cRazonSocial,''),be.cName) AS ComercialName FROM comBusinessEntity be WITH (NOLOCK) WHERE be.BusinessEntityID=@id",new{id});
    /// <summary>
    /// Uses the same name precedence as the issuer query. A null result means no entity has that
    /// ID.
    /// </summary>
    public static Task<object?> ReceptorAsync(IDbConnection db,long id)=>db.QueryFirstOrDefaultAsync<object?>("SELECT TOP 1 be.IdentificationNumber AS BusinessEntityRFC, COALESCE(NULLIF(be.cLegalName,''),NULLIF(be.cRazonSocial,''),be.cName) AS ComercialName FROM comBusinessEntity be WITH (NOLOCK) WHERE be.BusinessEntityID=@id",new{id});
    /// <summary>
    /// Returns null when no currency has that ID.
    /// </summary>
    public static Task<string?> MonedaAsync(IDbConnection db,int currencyId)=>db.QueryFirstOrDefaultAsync<string?>("SELECT TOP 1 c.cAbbreviation FROM fisCurrency c WITH (NOLOCK) WHERE c.CurrencyID=@c",new{c=currencyId});
    /// <summary>
    /// Returns null when no payment term matches the given value.
    /// </summary>
    public static Task<string?> CondicionPagoAsync(IDbConnection db,object? paymentTermId)=>db.QueryFirstOrDefaultAsync<string?>("SELECT TOP 1 pt.cShortName FROM comPaymentTerm pt WITH (NOLOCK) WHERE pt.PaymentTermID=@p",new{p=paymentTermId});
    /// <summary>
    /// Returns lines in DocumentDetailID order. ClaveProdServ comes from m.cKey with a fallback
    /// literal, while ClaveUnidad is always 'E48' to match the Unidad text.
    /// Cantidad defaults to 1 when Quantity is null.
    /// </summary>
    public static Task<IEnumerable<object>> PartidasAsync(IDbConnection db,long docId)=>db.QueryAsync<object>("""
            SELECT 'Unidad de servicio' AS Unidad, ISNULL(m.cKey,'84111506') AS ClaveProdServ,
                   ISNULL(m.cName,'Servicio') AS Descripcion, 'E48' AS ClaveUnidad,
                   ISNULL(d.Quantity,1) AS Cantidad, d.Price AS ValorUnitario, d.Subtotal AS Importe
            FROM docDocumentDetail d WITH (NOLOCK) LEFT JOIN fisMasterKeyMap mm WITH (NOLOCK)
              ON mm.FMKMID=d.FMKMID LEFT JOIN fisMasterKey m WITH (NOLOCK) ON m.FMKID=mm.FMKID
            WHERE d.DocumentID=@doc ORDER BY d.DocumentDetailID
            """,new{doc=docId});
    /// <summary>
    /// Keeps only lines with a non-zero transferred or withheld tax. A line that carries only
    /// TaxFixedFee is left out, even though that column is returned.
    /// </summary>
    public static Task<IEnumerable<object>> ImpuestosAsync(IDbConnection db,long docId)=>db.QueryAsync<object>("""
            SELECT ISNULL(d.TaxTax,0) AS ImpuestoTraslado, ISNULL(d.TaxRetention,0) AS ImpuestoRetencion,
                   ISNULL(d.TaxFixedFee,0) AS TaxFixedFee
            FROM docDocumentDetail d WITH (NOLOCK) WHERE d.DocumentID=@doc AND (ISNULL(d.TaxTax,0)<>0 OR ISNULL(d.TaxRetention,0)<>0)
            """,new{doc=docId});
}
