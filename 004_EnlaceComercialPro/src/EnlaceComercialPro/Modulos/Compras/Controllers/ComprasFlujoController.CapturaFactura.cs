/*
 * Members that the ComprasFlujoController pieces XmlAdjunto and PresupuestoConsulta call and no piece declares, written from their
 * callers and joined to the module's data classes: the payment/note look-ups and the XML store of
 * ComprasXmlArchivoDatos, the flow search of the CfdisProveedor piece. The module code of a supplier credit note is not
 * in the source (compile-only 0), nor is the per-client listing statement (ComprasFlujoOcFacturasSql).
 */
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    private const int ModuloNotaCreditoId = 0;

    private static Task<long?> ObtenerProveedorDePagoAsync(SqlConnection cn, long finOpId) =>
        ComprasXmlArchivoDatos.ProveedorDelPagoAsync(cn, finOpId);

    private static Task<List<long>> ObtenerFacturasDePagoAsync(SqlConnection cn, long finOpId) =>
        ComprasXmlArchivoDatos.FacturasDelPagoAsync(cn, finOpId);

    private static Task<NotaProveedorFila?> ObtenerNotaProveedorAsync(SqlConnection cn, long docId) =>
        ComprasXmlArchivoDatos.NotaAsync(cn, docId);

    /// <summary>Guarda el XML (ligado a la factura de su primer CFDI relacionado, si la hay) y lo liga al pago o a la nota.</summary>
    private static async Task<bool> PersistirCfdiCompra(SqlConnection cn, string xml, long finOpId, long docId)
    {
        var uuid = C.UuidDe(xml);
        if (string.IsNullOrWhiteSpace(uuid)) return false;
        var raiz = System.Xml.Linq.XDocument.Parse(xml).Root;
        var uuidRel = raiz?.Descendants().Where(e => e.Name.LocalName == "CfdiRelacionado")
            .Select(e => ((string?)e.Attribute("UUID") ?? "").Trim().ToUpperInvariant())
            .FirstOrDefault(s => s.Length > 0);
        long facturaRel = uuidRel == null ? 0L : (await ComprasXmlArchivoDatos.FacturaRelacionadaAsync(cn, uuidRel)).GetValueOrDefault();
        await ComprasXmlArchivoDatos.GuardarXmlAsync(cn, uuid, xml, facturaRel);
        return await ComprasXmlArchivoDatos.LigarCfdiAsync(cn, new { UUID = uuid, FinOp = finOpId, DocId = docId }) > 0;
    }

    private static Task<List<dynamic>> BuscarRegistrosAsync(SqlConnection cn, string? search) => BuscarItemsAsync(cn, search);

    private static async Task<List<dynamic>> ListarPorClienteAsync(SqlConnection cn, int clienteId) =>
        (await Dapper.SqlMapper.QueryAsync(cn, ComprasFlujoOcFacturasSql.ListarPorCliente, new { clienteId })).ToList();

    // ── ProcesarXml: procesar-xml / historial ──
    private static Task<dynamic?> BuscarProveedorPorRfc(SqlConnection cn, string rfc) =>
        Dapper.SqlMapper.QueryFirstOrDefaultAsync(cn,
            @"SELECT TOP (1) CAST(CON_ProveedorID AS bigint) AS Id, CON_RazonSocial AS Nombre
              FROM dbo.CON_Proveedores
              WHERE UPPER(LTRIM(RTRIM(CON_RFC))) = @rfc AND CON_Activo = 1 AND ISNULL(CON_BajaLog, 0) = 0
              ORDER BY CON_ProveedorID;",
            new { rfc = (rfc ?? "").Trim().ToUpperInvariant() });

    private static Task<long?> BuscarDocumentoPorUuid(SqlConnection cn, string uuidMayus) =>
        ComprasCfdiRecibidoDatos.DocumentoAsignadoAsync(cn, uuidMayus);

    private static Task<int?> ObtenerTipoDocumentoProveedor(SqlConnection cn, long provId) =>
        ComprasCfdiRecibidoDatos.TipoDocImportacionAsync(cn, provId);

    private static async Task<List<dynamic>> ConsultarHistorial(SqlConnection cn, string? q) =>
        (await Dapper.SqlMapper.QueryAsync(cn, ComprasFlujoOcFacturasSql.HistorialCompras, new { q = (q ?? "").Trim() })).ToList();

    /// <summary>El producto del catálogo que corresponde a cada concepto (por posición), del buscador de productos del módulo.</summary>
    private async Task<List<(long? ProductoId, string? Clave, string? NombreProducto, string? Via)?>> HomologarEnBridge(long proveedorId, List<CfdiLeidoConcepto> conceptos)
    {
        var res = new List<(long? ProductoId, string? Clave, string? NombreProducto, string? Via)?>();
        using var cn = new SqlConnection(_connectionString);
        foreach (var c in conceptos)
        {
            var p = (await ComprasFlujoRepository.BuscarProductosPorDescripcionAsync(cn, c.Descripcion, c.ClaveProdServ, 1)).FirstOrDefault();
            res.Add(p == null ? null : (p.ProductID, p.Clave, p.Nombre, "descripcion"));
        }
        return res;
    }

    // ── CapturaManual: Captura/Manual ──
    private const int EstatusOcRecibida = 0;

    private static Task<long?> BuscarFacturaPorUuid(SqlConnection cn, string uuidMayus) =>
        ComprasCfdiRecibidoDatos.DocumentoAsignadoAsync(cn, uuidMayus);

    private static Task<int?> ObtenerEstatusOrdenCompra(SqlConnection cn, long ocId) =>
        Dapper.SqlMapper.QueryFirstOrDefaultAsync<int?>(cn, ComprasFlujoOcFacturasSql.EstatusOrdenCompra, new { oc = ocId });

    private static Task<long?> ObtenerIdProveedorOrdenCompra(SqlConnection cn, long ocId) =>
        Dapper.SqlMapper.QueryFirstOrDefaultAsync<long?>(cn,
            "SELECT CAST(BusinessEntityID AS bigint) FROM docDocument WHERE DocumentID = @oc;", new { oc = ocId });

    /// <summary>Entradas (recepciones) vigentes de la orden de compra.</summary>
    private static Task<int> ContarEntradasOrdenCompra(SqlConnection cn, long ocId) =>
        Dapper.SqlMapper.ExecuteScalarAsync<int>(cn,
            @"SELECT COUNT(1) FROM docDocument r
              WHERE r.SourceDocumentID = @oc AND r.ModuleID = 184
                AND ISNULL(r.DeletedOn,'1900-01-01')='1900-01-01' AND r.CancelledOn IS NULL;", new { oc = ocId });

    private static Task<BaseRecibidaFila?> ObtenerBaseRecibida(SqlConnection cn, long ocId) =>
        Dapper.SqlMapper.QueryFirstOrDefaultAsync<BaseRecibidaFila?>(cn, ComprasFlujoOcFacturasSql.BaseRecibidaOrdenCompra, new { oc = ocId });

    // ── capture writes shared by ProcesarCaptura (procesar) and CapturaManual (Captura/Manual) ──
    private async Task RegistrarCapturaFactura(long docId, string origen)
    {
        using var cn = new SqlConnection(_connectionString);
        await ComprasCfdiRecibidoDatos.RegistrarCapturaAsync(cn, docId, User?.Identity?.Name ?? "", origen);
    }

    /// <summary>El XML (texto o base64) queda en la carpeta de recibidos para que "Ver" muestre la factura.</summary>
    private static async Task PostProcesarFacturaCfdi(SqlConnection cn, long docId, string uuid, long proveedorId, string xml)
    {
        var texto = TextoXmlCfdi(xml);
        if (docId <= 0 || string.IsNullOrWhiteSpace(texto)) return;
        if (cn.State != System.Data.ConnectionState.Open) await cn.OpenAsync();
        await GuardarXmlEnCarpetaLorlerel(cn, texto, (uuid ?? "").Trim().ToUpperInvariant());
    }

    /// <summary>Referencia = Serie+Folio en el documento que el bridge devolvió (id_compra / idFactura).</summary>
    private async Task SetReferenciaCfdi(string respuestaBridge, string? serie, string? folio, string? uuid)
    {
        long id = 0;
        using (var doc = JsonDocument.Parse(respuestaBridge))
            foreach (var n in new[] { "id_compra", "idFactura" })
                if (doc.RootElement.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.Number) { id = v.GetInt64(); break; }
        if (id <= 0) return;
        using var cn = new SqlConnection(_connectionString);
        await Dapper.SqlMapper.ExecuteAsync(cn, ComprasFlujoOcFacturasSql.ReferenciaDocumento,
            new { id, referencia = (serie ?? "").Trim() + (folio ?? "").Trim(), uuid = (uuid ?? "").Trim().ToUpperInvariant() });
    }

    /// <summary>El CFDI tal cual si es XML; si no, su decodificación base64 (vacío si no es ninguna).</summary>
    internal static string TextoXmlCfdi(string? xmlOBase64)
    {
        var t = (xmlOBase64 ?? "").Trim();
        if (t.StartsWith('<') || t.StartsWith('\uFEFF')) return t;
        try { return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(t)).TrimStart('\uFEFF'); }
        catch (FormatException) { return ""; }
    }

    /// <summary>
    /// Reglas de admisión del CFDI de compra antes de capturarlo (ProcesarCaptura): moneda, receptor, emisor = proveedor
    /// y requisitos CFDI del proveedor. La regla de nomenclatura de la acción no está en la fuente.
    /// </summary>
    private async Task<string?> ValidarGatesCompra(SqlConnection db, CfdiLeido cfdi, long proveedorId, string accion,
        bool validarNomenclatura, bool dmOn)
    {
        var error = ValidarMonedaMxn(cfdi) ?? await ValidarReceptorEmpresa(cfdi)
            ?? await ValidarEmisorProveedor(db, cfdi, proveedorId, "la factura");
        if (error != null) return error;
        var requisitos = await CargarRequisitosCFDI(db, proveedorId);
        return await ValidarRequisitosCFDI(db, requisitos, cfdi);
    }
}
