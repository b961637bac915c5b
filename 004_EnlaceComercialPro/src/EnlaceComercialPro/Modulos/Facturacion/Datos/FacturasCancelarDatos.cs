/*
 * Reads the facts needed before cancelling an invoice: its status fields, how many payment
 * applications on it are still live, and which invoice carries a given stamped UUID.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

// Datos de facturasDocumento y cxcPagoAplicacion para la cancelación: el
// estado, los pagos y la factura que sustituye.
public static class FacturasCancelarDatos
{
    /// <summary>
    /// Returns null when the document id has no row.
    /// </summary>
    public static Task<dynamic?> EstadoAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT Status, FiscalStatus, FiscalStampedUUID FROM facturasDocumento WHERE DocumentID=@id",
            new { id = documentId });

    /// <summary>
    /// Only applications with IsCanceled=0 are counted. A result of zero means no live payment is
    /// applied to the document.
    /// </summary>
    public static Task<int> PagosVigentesAsync(IDbConnection db, long documentId) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM cxcPagoAplicacion WHERE DocumentID=@id AND IsCanceled=0",
            new { id = documentId });

    // La factura por su UUID.
    public static Task<dynamic?> SustitutoAsync(IDbConnection db, string uuid) =>
        db.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT DocumentID, FiscalSerie, FiscalFolio FROM facturasDocumento WHERE FiscalStampedUUID=@u",
            new { u = uuid });
}
