/*
 * Reads a document's XML path and records its generated PDF path in dbo.documentos; the XML path
 * is read first to build the PDF, whose path is then written back.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasPdfDatos
{
    /// <summary>Ruta del XML (ruta_xml) de un documento, para generar el PDF.</summary>
    public static Task<string?> RutaXmlAsync(IDbConnection db, long documentId)
    {
        const string sql = "SELECT ruta_xml FROM dbo.documentos WHERE id = @id";
        // Returns null both when no document has that id and when its ruta_xml is NULL.
        return db.QueryFirstOrDefaultAsync<string?>(
            new CommandDefinition(sql, new { id = documentId }));
    }

    /// <summary>Anota la ruta del PDF en el registro del documento (solo si aún está vacía).</summary>
    public static Task AnotarRutaPdfSiVaciaAsync(IDbConnection db, long documentId, string pdfPath)
    {
        // LEN ignores trailing spaces, so a blank path counts as empty too; an existing path is
        // never overwritten, so repeated calls change nothing.
        const string sql = """
            UPDATE dbo.documentos
               SET ruta_pdf = @p
             WHERE id = @id
               AND (ruta_pdf IS NULL OR LEN(ruta_pdf) = 0);
            """;
        return db.ExecuteAsync(new CommandDefinition(sql, new { p = pdfPath, id = documentId }));
    }
}
