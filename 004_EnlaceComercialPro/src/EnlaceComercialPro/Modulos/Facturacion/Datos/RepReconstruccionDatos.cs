/*
 * Rebuilds the data for a payment receipt from a stored financial operation, and separately reads
 * the regime and payment-method descriptions for that operation. LeerAsync runs the header query
 * first and stops if it returns nothing. It then looks up the issuer and the recipient by the ids
 * in that header and reads the paid-document lines. Where the header lacks a value it falls back
 * to the subject rows or to another stored date or string. All reads run in sequence on the one
 * connection the caller passes in.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using System.Data;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>Descripciones de catálogos SAT y lectura de DATOS para reconstruir un REP.</summary>
public static class RepReconstruccionDatos
{
    /// <summary>
    /// Takes the newest matching tax-detail row, by the highest FinancialOperationTaxDetailID,
    /// restricted to detail type 23 and tax type 1. ISNULL turns a null column into an empty
    /// string.
    /// </summary>
    private const string SqlDescripciones = """
        SELECT ISNULL(FormaRegimenFiscal,'') AS Regimen, ISNULL(FormaPagoSAT,'') AS FormaPago
        FROM docFinancialOperationTaxDetail
        WHERE FinancialOperationID = @op AND FinancialOperationTaxDetailType = 23 AND FinancialOperationTaxDetailTaxType = 1
        ORDER BY FinancialOperationTaxDetailID DESC
        """;
    /// <summary>
    /// CROSS APPLY picks one CFD row per operation and prefers one with a non-empty
    /// CFDIFolioFiscal. An operation with no CFD row, or whose best row still has no folio, is
    /// dropped, as are deleted or cancelled operations. CONVERT style 126 cut to 19 characters
    /// gives dates such as 2024-03-05T14:30:00. Currency defaults to MXN and the rate to 1.
    /// </summary>
    private const string SqlCabecera = """
        SELECT ISNULL(f.FolioPrefix,'') AS Serie, CAST(f.DocumentNumber AS varchar(20)) AS Folio, CONVERT(varchar(19), f.DateOperation, 126) AS FechaPago,
               CAST(ISNULL(f.Amount,0) AS decimal(19,6)) AS Monto, CAST(ISNULL(f.Rate,1) AS decimal(19,6)) AS TipoCambio,
               ISNULL(cur.IntlSymbol,'MXN') AS MonedaP, ISNULL(f.Reference,'') AS Referencia, ISNULL(fp.Value,'') AS FormaPago,
               ISNULL(f.RFC,'') AS RfcReceptor, ISNULL(f.RecipientName,'') AS NombreReceptor,
               CAST(f.OwnedBusinessEntityID AS bigint) AS EmisorId, CAST(f.BusinessEntityID AS bigint) AS ReceptorId,
               cfd.CFDIFolioFiscal AS Uuid, cfd.CFDISelloDigitalEmisor AS Sello, cfd.CFDCertificado AS Certificado,
               cfd.CFDISelloDigitalSAT AS SelloSAT, cfd.CFDINumSerieCertificadoSAT AS NoCertSAT, cfd.CFDCadenaOriginal AS CadenaTimbre, cfd.CFDICadenaOriginalCFDI AS CadenaTimbre2,
               cfd.CFDIFechaExpedicion AS FechaExpedicion, cfd.CFDIFechaCertificacion AS FechaCertificacion,
               ISNULL(cfd.LugarExpedicion,'') AS LugarExpedicion, ISNULL(cfd.CFDINumSerieCertificadoEmisor,'') AS NoCertEmisor
        FROM docFinancialOperation f
        CROSS APPLY (SELECT TOP 1 c.* FROM docDocumentCFD c WHERE c.FinancialOperationID = f.FinancialOperationID
                     ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'') <> '' THEN 0 ELSE 1 END) cfd
        LEFT JOIN engRefCurrency cur ON cur.CurrencyID = f.CurrencyID
        LEFT JOIN vwcboAnexo20v33_FormaPago fp ON fp.ID = f.PaymentMethodID
        WHERE f.FinancialOperationID = @op AND f.DeletedOn IS NULL AND f.CancelledOn IS NULL AND ISNULL(cfd.CFDIFolioFiscal,'') <> ''
        """;
    /// <summary>
    /// The RFC is the trimmed OfficialNumber when that is non-empty. Otherwise it is
    /// BusinessEntityKey, but only if that key contains a letter; failing both it is empty. The
    /// result is upper-cased. The LEFT JOINs keep an entity with no main-info or CFD row, with
    /// empty strings in place of the missing columns.
    /// </summary>
    private const string SqlSujeto = """
        SELECT UPPER(LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(m.OfficialNumber)),''), CASE WHEN b.BusinessEntityKey LIKE '%[A-Za-z]%' THEN LTRIM(RTRIM(b.BusinessEntityKey)) END, '')))) AS Rfc, ISNULL(b.OfficialName,'') AS Nombre, ISNULL(m.AddressFiscalZipCode,'') AS Cp,
               ISNULL(b.CompanyTypeName,'') AS Regimen, ISNULL(cfd.CSDnoCertificado,'') AS NoCert
        FROM orgBusinessEntity b
        LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID
        LEFT JOIN orgBusinessEntityCFD cfd ON cfd.BusinessEntityID = b.BusinessEntityID
        WHERE b.BusinessEntityID = @id
        """;
    /// <summary>
    /// Returns one row per non-deleted payment line in DocumentPaymentID order. OUTER APPLY keeps
    /// lines whose document has no CFD row, and their Uuid is then null. ConImpuestos is 1 when any
    /// tax detail exists for the same operation and document.
    /// </summary>
    private const string SqlDoctos = """
        SELECT dc.Uuid, ISNULL(d.FolioPrefix,'') AS Serie, CAST(d.Folio AS varchar(20)) AS Folio, ISNULL(cur.IntlSymbol,'MXN') AS MonedaDR,
               CAST(ISNULL(p.Rate,1) AS decimal(19,6)) AS Tasa, ISNULL(p.PartialityNumber,1) AS Parcialidad,
               CAST(ISNULL(p.SaldoAnterior,0) AS decimal(19,6)) AS SaldoAnterior, CAST(ISNULL(p.Amount,0) AS decimal(19,6)) AS Pagado,
               CAST(ISNULL(p.SaldoInsoluto,0) AS decimal(19,6)) AS SaldoInsoluto,
               CASE WHEN EXISTS (SELECT 1 FROM docFinancialOperationTaxDetail t WHERE t.FinancialOperationID = p.FinancialOperationID AND t.DocumentID = p.DocumentID) THEN 1 ELSE 0 END AS ConImpuestos
        FROM docDocumentPayment p
        JOIN docDocument d ON d.DocumentID = p.DocumentID
        LEFT JOIN engRefCurrency cur ON cur.CurrencyID = d.CurrencyID
        OUTER APPLY (SELECT TOP 1 c.CFDIFolioFiscal AS Uuid FROM docDocumentCFD c WHERE c.DocumentID = p.DocumentID
                     ORDER BY CASE WHEN ISNULL(c.CFDIFolioFiscal,'') <> '' THEN 0 ELSE 1 END) dc
        WHERE p.FinancialOperationID = @op AND p.DeletedOn IS NULL
        ORDER BY p.DocumentPaymentID
        """;
    /// <summary>
    /// Returns two empty strings when no matching row exists, so callers never receive null.
    /// </summary>
    public static async Task<(string Regimen, string FormaPago)> DescripcionesAsync(IDbConnection db, long operacionId)
    {
        FilaDescripcion? r = await db.QueryFirstOrDefaultAsync<FilaDescripcion>(SqlDescripciones, new { op = operacionId });
        return (r?.Regimen ?? "", r?.FormaPago ?? "");
    }
    /// <summary>
    /// Returns null only when the header query finds no stamped, live operation. An empty or
    /// missing document list still yields a result.
    /// </summary>
    public static async Task<(RepCabecera cab, List<RepDocto> doctos)?> LeerAsync(IDbConnection db, long operacionId)
    {
        var cab = await db.QueryFirstOrDefaultAsync<RepReconstruccionDatos.FilaCabecera>(SqlCabecera, new { op = operacionId });
        if (cab is null) return null;
        // A missing issuer or recipient row becomes an empty FilaSujeto. Its null properties are
        // then covered by the ?? "" fallbacks below.
        var em = await db.QueryFirstOrDefaultAsync<RepReconstruccionDatos.FilaSujeto>(SqlSujeto, new { id = cab.EmisorId }) ?? new();
        var re = await db.QueryFirstOrDefaultAsync<RepReconstruccionDatos.FilaSujeto>(SqlSujeto, new { id = cab.ReceptorId }) ?? new();
        var (fecTim, origen) = RepCfdiExtraccion.DeCfdi(cab.CadenaTimbre, 4);
        // When the first string gives no original string, both values are replaced from the second
        // string. The date and the original string therefore always come from the same source.
        if (origen.Length == 0) (fecTim, origen) = RepCfdiExtraccion.DeCfdi(cab.CadenaTimbre2, 4);
        string fecExp = RepCfdiExtraccion.Fecha(cab.FechaExpedicion);
        // Expedition date falls back to the payment date, and the stamp date to the stored
        // certification date.
        if (fecExp.Length == 0) fecExp = RepCfdiExtraccion.Fecha(cab.FechaPago);
        if (fecTim.Length == 0) fecTim = RepCfdiExtraccion.Fecha(cab.FechaCertificacion);

        // Arguments are positional and must follow the RepCabecera constructor order. Header
        // values win over lookups for the issuer certificate number, the place of issue (falling
        // back to the issuer postcode), and the recipient RFC and name, which are trimmed. The
        // issuer RFC, name and regime always come from the lookup.
        var cabecera = new RepCabecera(
            cab.Serie ?? "", cab.Folio ?? "", fecExp, cab.Sello ?? "",
            string.IsNullOrEmpty(cab.NoCertEmisor) ? em.NoCert ?? "" : cab.NoCertEmisor, cab.Certificado ?? "",
            string.IsNullOrEmpty(cab.LugarExpedicion) ? (em.Cp ?? "") : cab.LugarExpedicion,
            em.Rfc ?? "", em.Nombre ?? "", RepCfdiExtraccion.Limpiar(em.Regimen),
            string.IsNullOrEmpty(cab.RfcReceptor) ? (re.Rfc ?? "") : cab.RfcReceptor.Trim(),
            string.IsNullOrEmpty(cab.NombreReceptor) ? (re.Nombre ?? "") : cab.NombreReceptor.Trim(), re.Cp ?? "",
            RepCfdiExtraccion.Limpiar(re.Regimen),
            RepCfdiExtraccion.Fecha(cab.FechaPago), RepCfdiExtraccion.Limpiar(cab.FormaPago), cab.MonedaP ?? "MXN", cab.TipoCambio, cab.Monto, cab.Referencia ?? "",
            cab.Uuid ?? "", fecTim, cab.SelloSAT ?? "", cab.NoCertSAT ?? "", origen);

        // The rate is forced to 1 when the document currency equals the payment currency. For
        // example, an MXN invoice paid in MXN with a stored Tasa of 17.5 gets 1, while a USD
        // invoice paid in MXN keeps 17.5. The tax flag 1 maps to "02" and anything else to "01".
        var doctos = (await db.QueryAsync<FilaDocto>(SqlDoctos, new { op = operacionId })).Select(d => new RepDocto(
            d.Uuid ?? "", d.Serie ?? "", d.Folio ?? "", d.MonedaDR ?? "MXN", d.MonedaDR == cabecera.MonedaP ? 1 : d.Tasa,
            d.Parcialidad, d.SaldoAnterior, d.Pagado, d.SaldoInsoluto, d.ConImpuestos == 1 ? "02" : "01")).ToList();

        return (cabecera, doctos);
    }

    /// <summary>
    /// Dapper fills these properties by matching column aliases in SqlCabecera, so renaming either
    /// side breaks the mapping. EmisorId and ReceptorId are long to match the bigint casts.
    /// </summary>
    private sealed class FilaCabecera
    {
        public string Serie { get; set; }
        public string Folio { get; set; }
        public string FechaPago { get; set; }
        public decimal Monto { get; set; }
        public decimal TipoCambio { get; set; }
        public string MonedaP { get; set; }
        public string Referencia { get; set; }
        public string FormaPago { get; set; }
        public string RfcReceptor { get; set; }
        public string NombreReceptor { get; set; }
        public long EmisorId { get; set; }
        public long ReceptorId { get; set; }
        public string Uuid { get; set; }
        public string Sello { get; set; }
        public string Certificado { get; set; }
        public string SelloSAT { get; set; }
        public string NoCertSAT { get; set; }
        public string CadenaTimbre { get; set; }
        public string CadenaTimbre2 { get; set; }
        public string FechaExpedicion { get; set; }
        public string FechaCertificacion { get; set; }
        public string LugarExpedicion { get; set; }
        public string NoCertEmisor { get; set; }
    }
    /// <summary>
    /// Shared by the issuer and recipient reads, and also built empty as the fallback when no row
    /// is found.
    /// </summary>
    private sealed class FilaSujeto
    {
        public string Rfc { get; set; }
        public string Nombre { get; set; }
        public string Cp { get; set; }
        public string Regimen { get; set; }
        public string NoCert { get; set; }
    }
    /// <summary>
    /// Parcialidad and ConImpuestos are int to match ISNULL(...,1) and the CASE result in
    /// SqlDoctos.
    /// </summary>
    private sealed class FilaDocto
    {
        public string Uuid { get; set; }
        public string Serie { get; set; }
        public string Folio { get; set; }
        public string MonedaDR { get; set; }
        public decimal Tasa { get; set; }
        public int Parcialidad { get; set; }
        public decimal SaldoAnterior { get; set; }
        public decimal Pagado { get; set; }
        public decimal SaldoInsoluto { get; set; }
        public int ConImpuestos { get; set; }
    }
    /// <summary>
    /// Column aliases Regimen and FormaPago in SqlDescripciones bind to these properties.
    /// </summary>
    private sealed class FilaDescripcion
    {
        public string Regimen { get; set; }
        public string FormaPago { get; set; }
    }
}
