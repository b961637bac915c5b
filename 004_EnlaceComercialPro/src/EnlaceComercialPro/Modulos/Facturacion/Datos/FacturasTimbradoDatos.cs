/*
 * Static Dapper queries that report a document's stamping state before an invoice is stamped: the
 * stored stamp value, the action and dates, waybill counts, a linked trip document, the pre-stamp
 * CFDI settings and the module type. Each method takes its own connection and id, shares no state
 * with the others and needs no call order.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasTimbradoDatos
{
    // Verifica si un DocumentId ya tiene un folio fiscal válido
    public static Task<string?> FolioSiYaTimbradaAsync(IDbConnection db, long documentId)
    {
        // Follows the email row's CFDI_Id through the property, property-value and comprobante
        // tables, and returns the first non-null Value whose property is 41. With no match the
        // result is null.
        const string sql = @"
SELECT TOP (1)
    cce.Value
FROM dbo.dtl_documents_SAT_CFDI_Email e
JOIN dbo.cat_rel_SAT_CFDI_Properties prop
    ON prop.Id = e.CFDI_Id
JOIN dbo.cat_rel_SAT_CFDI_Properties_Values v
    ON v.Id = prop.Id_SAT_CFDI_Properties_Values
JOIN dbo.cat_rel_SAT_CFDI_Comprobante cce
    ON cce.Id = v.Id_SAT_CFDI_Comprobante
WHERE e.Documents_Id = @id
  AND v.IdSATProperty = 41
  AND cce.Value IS NOT NULL";

        return db.ExecuteScalarAsync<string?>(sql, new { id = documentId });
    }

    //obtener estado del doc
    public static Task<(int? Action, DateTime? StartDate, DateTime? EndDate)>
    EstadoDocumentoAsync(IDbConnection db, long documentId)
    {
        const string sql = @"
SELECT TOP (1)
    Action,
    StartDate,
    EndDate
FROM dtl_documents
WHERE Id = @id;
";

        // Dapper maps the three columns to the tuple by position. When the document id is absent,
        // the default tuple comes back with all three values null.
        return db.QueryFirstOrDefaultAsync<(int?, DateTime?, DateTime?)>(
            sql,
            new { id = documentId }
        );
    }

public static Task<int> CartasPorteAsync(IDbConnection db, long documentId)
{
    // Counts the waybill links for the document, so zero means it has none.
    const string sql = @"
SELECT COUNT(1)
FROM dtl_documents_TMSAuthorization_TransportDocumentWaybill t 
WHERE t.Documents_Id = @id;
";

    return db.ExecuteScalarAsync<int>(sql, new { id = documentId });
}

    public static Task<int> ViajeTmsDeLaFacturaAsync(IDbConnection db, long documentId)
    {
        // Reaches the trip document through the waybill's trip detail rows with module 11, then
        // through the module 9 document that references that detail. With no such chain the scalar
        // comes back as 0.
        const string sql = @"
SELECT TOP (1)
    doc.Id
FROM dtl_documents_TMSAuthorization_TransportDocumentWaybill datp 
JOIN cob_TMS_Waybill_Trip_Detail ttd 
  ON ttd.Id_TransportDocumentWaybill = datp.Id_TransportDocumentWaybill
 AND ttd.ModuleId = 11 
JOIN dtl_documents doc 
  ON doc.ModuleId = 9 
 AND doc.ModuleReferencedId = ttd.Id_Trip_Detail
WHERE datp.Documents_Id = @id;
";

        return db.ExecuteScalarAsync<int>(sql, new { id = documentId });
    }

    //obtener los datos previos al timbrado
    public static Task<object?> DatosPretimbreAsync(IDbConnection db, long documentId)
    {
        // The LEFT JOIN keeps a document that has no CFDI email row and returns it with all five
        // columns null. A missing document gives null.
        const string sql = @"
SELECT TOP (1)
	e.InvoiceType,
	e.DefinitionCFDIId,
	e.PaymentWayAccount,
	e.PaymentMethod,
	e.PropertyId
FROM dtl_documents d 
LEFT JOIN dtl_documents_SAT_CFDI_Email e ON e.Documents_Id=d.Id
--LEFT JOIN dtl_documents_TMSAuthorization_TransportDocumentWaybill	t ON t.Documents_Id=d.Id
WHERE d.Id= @id;
";
        return db.QueryFirstOrDefaultAsync<object>(
            sql,
            new { id = documentId }
        );
    }

    public static Task<int> CartasPorteTrasladoAsync(IDbConnection db, long documentId)
    {
        const string sql = @"
SELECT COUNT(1)
FROM dtl_documents_TMSAuthorization_TransportDocumentWaybill
WHERE Documents_Id = @id;
";

        return db.ExecuteScalarAsync<int>(sql, new { id = documentId });
    }
    public static Task<int> ModuloEsTrasladoAsync(
        IDbConnection db,
        int moduleId
    )
    {
        // A count above zero means the module is registered with entry 3.
        const string sql = @"
SELECT COUNT(1)
FROM cat_modules_factura
WHERE ModuleId = @m
  AND ModuleEntry = 3 /* traslado es el 3 */;
";

        return db.ExecuteScalarAsync<int>(sql, new { m = moduleId });
    }

    public static Task<object?> EstadoParaValidarAsync(IDbConnection db, long documentId)
    {
        // e.Id is null when the document exists but has no CFDI email row. A missing document
        // makes the whole result null.
        const string sql = @"
SELECT TOP (1)
    d.ModuleId,
    e.Id
FROM dtl_documents d 
LEFT JOIN dtl_documents_SAT_CFDI_Email e ON e.Documents_Id=d.Id
WHERE d.Id = @id;
";

        return db.QueryFirstOrDefaultAsync<object>(sql, new { id = documentId });
    }
}
