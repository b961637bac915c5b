/*
 * Static Dapper queries and writes for one external portal account, identified everywhere by the
 * Portal_Proveedores row Id passed as be, on a connection the caller opens and owns. The identity
 * lookups resolve the account's tax ID, name and header through its linked supplier, client or
 * business entity. The order listings join requisitions to purchase orders and count their lines
 * and active attachments. Before InsertarCargaAsync stores an upload as 'Pendiente',
 * CargasConUuidAsync counts earlier uploads whose stored UUID, uppercased and stripped of dashes,
 * equals the given text, so the caller must pass the UUID already in that form. Uploads are later
 * listed without file bytes, and their bytes are returned only when both the upload id and the
 * owning account match.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>Consultas/escrituras del portal de proveedor (vista del PROVEEDOR externo, no del área Compras).</summary>
public static class PortalProveedorDatos
{
    /// <summary>RFC fiscal del proveedor/cliente ligado a esta cuenta de portal. Vacío si no hay entidad ligada o no tiene RFC capturado.</summary>
    public static async Task<string> RfcProveedorAsync(IDbConnection db, long be)
    {
        // COALESCE prefers the supplier's RFC and falls back to the client's, so an account linked
        // to both returns the supplier value, while an inactive or unknown account yields no row
        // at all.
        var r = await db.QueryFirstOrDefaultAsync<string>(@"
            SELECT COALESCE(pr.RFC, cl.RFC)
            FROM dbo.Portal_Proveedores pp
            LEFT JOIN dbo.CTT_Proveedores pr ON pr.ID_Proveedor=pp.ProveedorId
            LEFT JOIN dbo.CTT_Clientes    cl ON cl.ID_ClienteCliente=pp.ClienteId
            WHERE pp.Id=@be AND pp.Estado='Activo'", new { be });
        // A missing row or a NULL RFC becomes an empty string, and padding is trimmed, so ' ABC123
        // ' comes back as 'ABC123'.
        return (r ?? "").Trim();
    }

    /// <summary>RFCs de las empresas PROPIAS de este sistema (CTT_Empresas.RFC) con su nombre.</summary>
    public static Task<IEnumerable<(string RFC, string Nombre)>> RfcsEmpresaPropiaAsync(IDbConnection db) =>
        db.QueryAsync<(string, string)>(@"SELECT RFC, NombreEmpresa FROM dbo.CTT_Empresas WHERE RFC IS NOT NULL AND LTRIM(RTRIM(RFC))<>''");

    /// <summary>
    /// Unlike the other account lookups this one ignores pp.Estado, so an inactive account still
    /// returns its header with that state, while the inner join returns nothing for an account
    /// without a business entity.
    /// </summary>
    public static Task<dynamic?> CabeceraAsync(IDbConnection db, long be) =>
        db.QueryFirstOrDefaultAsync<dynamic>(@"SELECT be.Id,be.Rfc,be.RazonSocial,be.Email,pp.Estado FROM dbo.Portal_Proveedores pp JOIN dbo.RH_BusinessEntities be ON be.Id=pp.BeId WHERE pp.Id=@be", new { be });

    /// <summary>Órdenes/requerimientos ligados al proveedor del portal. Buscador server-side opcional sobre ID/Folio, fecha yyyy-MM-dd, descripción y estado.</summary>
    public static async Task<List<dynamic>> MisOrdenesAsync(IDbConnection db, long be, string? search)
    {
        // The search text is always bound as @s, never spliced in. IDs must match exactly, while
        // folios, yyyy-MM-dd dates (style 120), description and states match as substrings, so a
        // year-month prefix finds every requisition required or created in that month.
        var extra = string.IsNullOrWhiteSpace(search) ? "" : "AND (CAST(rm.ID AS nvarchar(30))=@s OR rm.REQ_Folio LIKE '%'+@s+'%' OR oc.OC_Folio LIKE '%'+@s+'%' OR CAST(oc.ID_OrdenCompra AS nvarchar(30))=@s OR CONVERT(nvarchar(10),rm.REQ_FechaRequerida,120) LIKE '%'+@s+'%' OR CONVERT(nvarchar(10),rm.CreatedAt,120) LIKE '%'+@s+'%' OR rm.REQ_DescripcionObra LIKE '%'+@s+'%' OR rm.REQ_Estado LIKE '%'+@s+'%' OR oc.OC_Estado LIKE '%'+@s+'%')";
        // The LEFT JOIN keeps requisitions without an order (OC columns NULL, both counts 0), and
        // a requisition with several orders appears once per order. The OR join links the account
        // through either its business entity or its client, and attachments are counted by folio
        // rather than by id.
        var sql = $@"SELECT rm.ID,rm.REQ_Folio,rm.REQ_FechaRequerida,rm.REQ_DescripcionObra,rm.REQ_Estado,oc.ID_OrdenCompra,oc.OC_Folio,oc.OC_Estado,oc.OC_Total,
            (SELECT COUNT(*) FROM dbo.CTT_Linea_Compra_Prov l WHERE l.ID_OrdenCompra=oc.ID_OrdenCompra) Lineas,
            (SELECT COUNT(*) FROM dbo.CTT_Req_Adjuntos_Det a WHERE a.NumeroOrdenCompra=oc.OC_Folio AND a.Activo=1) Adjuntos,
            rm.CreatedAt
            FROM dbo.REQ_MasterRequisiciones rm LEFT JOIN dbo.CTT_OrdenCompra oc ON oc.ID_RequisicionCompras=rm.ID JOIN dbo.Portal_Proveedores pp ON (pp.BeId IS NOT NULL AND pp.BeId=rm.beProveedorId) OR (rm.clienteId IS NOT NULL AND pp.ClienteId=rm.clienteId)
            WHERE pp.Id=@be
            {extra}
            ORDER BY rm.ID DESC";
        // Rows come back newest requisition first, and the list is materialized before returning.
        return (await db.QueryAsync<dynamic>(sql, new { be, s = search ?? "" })).ToList();
    }

    /// <summary>
    /// Yields null when the order doesn't exist, has no requisition, or its requisition has no
    /// beProveedorId, so a caller comparing the result to an account treats all three the same way.
    /// </summary>
    public static Task<long?> DuenoOcAsync(IDbConnection db, long ocId) => db.ExecuteScalarAsync<long?>(@"SELECT rm.beProveedorId FROM dbo.CTT_OrdenCompra oc LEFT JOIN dbo.REQ_MasterRequisiciones rm ON rm.ID=oc.ID_RequisicionCompras WHERE oc.ID_OrdenCompra=@oc", new { oc = ocId });

    /// <summary>
    /// Returns the lines of any order id, ordered by line id, with the unit name aliased as UM,
    /// which stays NULL when the line's unit isn't found.
    /// </summary>
    public static async Task<List<dynamic>> RenglonesOcAsync(IDbConnection db, long ocId) => (await db.QueryAsync<dynamic>(@"SELECT l.ID_LineaCompra,l.LC_Descripcion,l.CO_Cantidad,l.CO_PrecioUnitario,l.CO_Subtotal,u.UM_Nombre UM FROM dbo.CTT_Linea_Compra_Prov l LEFT JOIN dbo.CTT_Unidad_Medida u ON u.ID_UnidadMedida=l.UnidadId WHERE l.ID_OrdenCompra=@oc ORDER BY l.ID_LineaCompra", new { oc = ocId })).ToList();

    /// <summary>
    /// The order belongs to the account by the same link as MisOrdenesAsync (its business entity or
    /// its client); an order with no requisition, or one of another account, returns null.
    /// </summary>
    public static Task<dynamic?> OcPropiaAsync(IDbConnection db, long ocId, long be) => db.QueryFirstOrDefaultAsync<dynamic>(@"SELECT oc.ID_OrdenCompra, oc.OC_Folio FROM dbo.CTT_OrdenCompra oc JOIN dbo.REQ_MasterRequisiciones rm ON rm.ID=oc.ID_RequisicionCompras JOIN dbo.Portal_Proveedores pp ON (pp.BeId IS NOT NULL AND pp.BeId=rm.beProveedorId) OR (rm.clienteId IS NOT NULL AND pp.ClienteId=rm.clienteId) WHERE oc.ID_OrdenCompra=@oc AND pp.Id=@be", new { oc = ocId, be });

    /// <summary>Cargas propias del proveedor (sin los bytes de los archivos), con el folio de la OC ligada.</summary>
    public static async Task<List<dynamic>> MisCargasAsync(IDbConnection db, long be) => (await db.QueryAsync<dynamic>(@"SELECT c.Id,c.Tipo,c.Uuid,c.Serie,c.Folio,c.Total,c.FechaEmision,c.XmlNombre,c.PdfNombre,c.Estado,c.CreatedAt,c.UploadedBy,o.OC_Folio FROM dbo.Portal_ProveedorCargas c LEFT JOIN dbo.CTT_OrdenCompra o ON o.ID_OrdenCompra=c.OcId WHERE c.BeId=@be ORDER BY c.Id DESC", new { be })).ToList();

    /// <summary>
    /// Cancels every upload tied to an order whose state is 'Cancelada', skipping uploads already
    /// cancelled or rejected, and stamps the change with 'Sistema' and the UTC time.
    /// </summary>
    public static async Task OcultarCargasDeOcsEliminadasAsync(IDbConnection db)
    {
        try
        {
            // NULLIF turns an empty reason into NULL so ISNULL supplies the default text, while a
            // non-empty reason is kept unchanged.
            await db.ExecuteAsync(@"UPDATE c SET c.Estado='Cancelada', c.MotivoRechazo=ISNULL(NULLIF(c.MotivoRechazo,''),'Cancelada: orden de compra eliminada'),
                c.StatusChangedAt=SYSUTCDATETIME(), c.StatusChangedByUsername='Sistema', c.StatusChangedByName='Sistema'
                FROM dbo.Portal_ProveedorCargas c JOIN dbo.CTT_OrdenCompra oc ON oc.ID_OrdenCompra=c.OcId
                WHERE oc.OC_Estado='Cancelada' AND (c.Estado IS NULL OR c.Estado NOT IN ('Cancelada','Rechazada'))");
        }
        catch { /* best-effort */ }
    }

    /// <summary>Cuenta las cargas del proveedor con ese UUID (detecta duplicados antes del insert).</summary>
    public static Task<int> CargasConUuidAsync(IDbConnection db, long be, string uuid) =>
        db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.Portal_ProveedorCargas WHERE BeId=@be AND REPLACE(UPPER(ISNULL(Uuid,'')),'-','')=@u", new { be, u = uuid });

    /// <summary>Registra una carga. Devuelve las filas afectadas. ocId/ocFolio opcionales.</summary>
    public static Task<int> InsertarCargaAsync(IDbConnection db, long be, string rfcEmisor, string uuid, string serie, string folio, decimal total,
        DateTime? fecha, string xmlNombre, byte[] xmlBytes, string? pdfNombre, byte[]? pdfBytes, string user, string tipo, long? ocId, string? ocFolio) =>
        db.ExecuteAsync(@"INSERT INTO dbo.Portal_ProveedorCargas (BeId,RfcEmisor,Uuid,Serie,Folio,Total,FechaEmision,XmlNombre,XmlBytes,PdfNombre,PdfBytes,UploadedBy,Estado,Tipo,OcId,OcFolio)
            VALUES (@be,@rfcEmisor,@uuid,@serie,@folio,@total,@fecha,@xmlNombre,@xmlBytes,@pdfNombre,@pdfBytes,@user,'Pendiente',@tipo,@ocId,@ocFolio)", new { be, rfcEmisor, uuid, serie, folio, total, fecha, xmlNombre, xmlBytes, pdfNombre, pdfBytes, user, tipo, ocId, ocFolio });

    /// <summary>
    /// An id that belongs to another account returns null, exactly like an unknown id. PdfNombre
    /// and PdfBytes may be NULL, since the PDF is optional at insert.
    /// </summary>
    public static Task<dynamic?> ArchivosCargaAsync(IDbConnection db, long id, long be) => db.QueryFirstOrDefaultAsync<dynamic>("SELECT XmlNombre,XmlBytes,PdfNombre,PdfBytes FROM dbo.Portal_ProveedorCargas WHERE Id=@id AND BeId=@be", new { id, be });

    /// <summary>Nombre del cliente o proveedor ligado a la cuenta del portal: el portal de cliente lee la tabla de clientes, el de proveedor la de proveedores.</summary>
    public static Task<string?> NombreEntidadPortalAsync(IDbConnection db, long be, bool esCliente)
    {
        // The supplier branch matches CTT_Proveedores on be.Id through the business entity,
        // whereas RfcProveedorAsync matches on pp.ProveedorId, so the two lookups can resolve
        // different rows.
        var sql = esCliente
            ? @"SELECT TOP 1 cl.RazonSocial FROM dbo.Portal_Proveedores pp JOIN dbo.CTT_Clientes cl ON cl.ID_ClienteCliente=pp.ClienteId WHERE pp.Id=@be AND pp.Estado='Activo'"
            : @"SELECT TOP 1 pr.Proveedor FROM dbo.Portal_Proveedores pp JOIN dbo.RH_BusinessEntities be ON be.Id=pp.BeId JOIN dbo.CTT_Proveedores pr ON pr.ID_Proveedor=be.Id WHERE pp.Id=@be AND pp.Estado='Activo'";
        // Returns null when the account is inactive or unlinked, or when it lacks the matching
        // client or supplier row.
        return db.QueryFirstOrDefaultAsync<string>(sql, new { be });
    }
}
