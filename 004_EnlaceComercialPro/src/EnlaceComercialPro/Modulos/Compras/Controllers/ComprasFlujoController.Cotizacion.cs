/*
 * Members of ComprasFlujoController that the ImportarCfdi piece (CFDI of a sent quotation, CFDI references of a
 * purchase order) calls and that stand in no piece, written from their callers: XML reading without
 * DTDs or outside resolution, attribute and amount reading, the duplicate check (the module's
 * "linked to another" lookup) and the order/CFDI links (QRequests), whose statements are not in the
 * source (ComprasFlujoSql, compile-only), so those do not run here.
 */
using System.Globalization;
using System.Xml;
using System.Xml.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static XDocument CargarXmlSeguro(string xml)
    {
        var ajustes = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
        using var lector = XmlReader.Create(new StringReader(xml.TrimStart('\uFEFF')), ajustes);
        return XDocument.Load(lector);
    }

    private static string Attr(XElement? e, string nombre) => e?.Attribute(nombre)?.Value ?? "";

    private static decimal Dec(string? s) =>
        decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;
}

internal static class FlujoDuplicados
{
    internal static async Task<long> Documento(SqlConnection db, string uuid, long finOpId, long documentId) =>
        await ComprasXmlArchivoDatos.LigadoAOtroAsync(db, uuid, finOpId, documentId) ?? 0L;
}

internal static class QRequests
{
    internal static Task<long?> PedidoPorUUID(SqlConnection db, string uuid) =>
        db.ExecuteScalarAsync<long?>(ComprasFlujoSql.PedidoPorUuid, new { uuid });

    internal static Task<int> GuardarPedidoFromXml(SqlConnection db, string uuid, string xml, long orderId) =>
        db.ExecuteAsync(ComprasFlujoSql.PedidoGuardarXml, new { uuid, xml, orderId });

    internal static Task<int> InsertarCfdiFlujo(SqlConnection db, object fila) =>
        db.ExecuteAsync(ComprasFlujoSql.CfdiFlujoInsertar, fila);

    internal static Task<int> VincularFinOpPedido(SqlConnection db, long finOpId, long orderId) =>
        db.ExecuteAsync(ComprasFlujoSql.PedidoVincularFinOp, new { finOpId, orderId });

    internal static Task<dynamic?> DocumentoLorlerel(SqlConnection db, long docId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.DocumentoLorlerel, new { docId });

    internal static Task<int> VincularDocumentoPedido(SqlConnection db, long orderId, long docId, string serie, int? folioDoc, int folio, string usuario) =>
        db.ExecuteAsync(ComprasFlujoSql.PedidoVincularDocumento, new { orderId, docId, serie, folioDoc, folio, usuario });
}
