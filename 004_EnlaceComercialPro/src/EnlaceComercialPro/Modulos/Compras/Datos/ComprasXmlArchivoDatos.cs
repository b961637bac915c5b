/*
 * Thin async wrappers that each run one named statement from VentasSql.ComprasXmlArchivo on a
 * connection the caller supplies and owns. Nothing here opens or closes that connection or starts
 * a transaction. Single-value reads use QueryFirstOrDefaultAsync, so a query with no rows gives
 * null instead of throwing. Writes return the affected row count. No state is kept between calls,
 * so the caller decides the order of lookups and writes.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// Datos del módulo ComprasXmlArchivo.
public static class ComprasXmlArchivoDatos
{
    /// <summary>
    /// The property names of the anonymous object become the SQL parameter names, so u here and the
    /// other names below must match the placeholders in each statement.
    /// </summary>
    public static Task<string?> XmlGuardadoAsync(IDbConnection db, string u) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.XmlGuardado, new { u });
    public static Task<string?> NombreArchivoAsync(IDbConnection db, string u) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.NombreArchivo, new { u });
    public static Task<string?> RutaXmlFisicaAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.RutaXmlFisica);
    public static Task<long?> ProveedorDelPagoAsync(IDbConnection db, long finOpId) =>
        db.QueryFirstOrDefaultAsync<long?>(VentasSql.ComprasXmlArchivo.ProveedorDelPago, new { id = finOpId });
    /// <summary>
    /// ToList reads every id before returning, so an operation with no matching rows gives an empty
    /// list and not null.
    /// </summary>
    public static async Task<List<long>> FacturasDelPagoAsync(IDbConnection db, long finOpId) =>
        (await db.QueryAsync<long>(VentasSql.ComprasXmlArchivo.FacturasDelPago, new { id = finOpId })).ToList();
    public static Task<NotaProveedorFila?> NotaAsync(IDbConnection db, long docId) =>
        db.QueryFirstOrDefaultAsync<NotaProveedorFila?>(VentasSql.ComprasXmlArchivo.Nota, new { id = docId });
    public static Task<long?> LigadoAOtroAsync(IDbConnection db, string uuid, long finOpId, long documentId) =>
        db.QueryFirstOrDefaultAsync<long?>(VentasSql.ComprasXmlArchivo.LigadoAOtro, new { UUID = uuid, FinOp = finOpId, DocId = documentId });
    public static Task<long?> FacturaRelacionadaAsync(IDbConnection db, string uuidRel) =>
        db.QueryFirstOrDefaultAsync<long?>(VentasSql.ComprasXmlArchivo.FacturaRelacionada, new { u = uuidRel });
    /// <summary>
    /// The affected row count is returned, so 0 means the statement changed nothing.
    /// </summary>
    public static Task<int> GuardarXmlAsync(IDbConnection db, string uuid, string xml, long facturaRelId) =>
        db.ExecuteAsync(VentasSql.ComprasXmlArchivo.GuardarXml, new { u = uuid, xml, frel = facturaRelId });
    public static Task<long?> LigadoAOtroEnCampoAsync(IDbConnection db, string uuid, long finOpId, long documentId) =>
        db.QueryFirstOrDefaultAsync<long?>(VentasSql.ComprasXmlArchivo.LigadoAOtroEnCampo, new { UUID = uuid, FinOp = finOpId, DocId = documentId });
    /// <summary>
    /// p is handed straight to Dapper, so the caller's object must carry a property named after
    /// every parameter that LigarCfdi uses.
    /// </summary>
    public static Task<int> LigarCfdiAsync(IDbConnection db, object p) =>
        db.ExecuteAsync(VentasSql.ComprasXmlArchivo.LigarCfdi, p);
    public static Task<string?> RfcEmpresaAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.RfcEmpresa);
    public static Task<string?> RutaCfdiLorlerelAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.RutaCfdiLorlerel);
    public static Task<string?> ArchivoDatosAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<string?>(VentasSql.ComprasXmlArchivo.ArchivoDatos);
}
