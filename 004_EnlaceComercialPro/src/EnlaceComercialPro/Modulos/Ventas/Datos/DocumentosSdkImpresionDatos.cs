/*
 * Reads for the order preview (pedidos-sdk vista-previa) and the sale reprint (ventas-sdk
 * reimprimir), written from their callers over the tables and views the built pdf actions of those
 * controllers read: the order and sale list views, docDocumentItem, the owned business entity and
 * vwCPPrintFormat. Column aliases are the names the callers read. No column of these views holds a
 * surcharge, retentions or a unit factor: those are not selected (they print 0) and each line's
 * factor is 1.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class DocumentosSdkImpresionDatos
{
    public static Task<dynamic?> PedidoAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(@"
            SELECT v.DocFolio AS Folio, v.DateDocument AS Fecha, v.BusinessEntityName AS ClienteNombre,
                   v.RFC_Cliente AS ClienteNif, v.FormaPago, v.SalesRep AS Vendedor, v.DepotName AS Almacen,
                   v.IntlSymbol AS Moneda, v.SubTotal AS BaseImponible, v.TotalTax AS Iva,
                   v.TotalDiscount AS Descuento, v.Total, v.Comments AS Observaciones
            FROM vwLBSDocCustomerOrderList v WHERE v.DocumentID = @id", new { id });

    public static Task<dynamic?> VentaAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(@"
            SELECT v.DocFolio AS SerieFolio, v.DateDocument AS Fecha, v.BusinessEntityName AS ClienteNombre,
                   v.RFC_Cliente AS ClienteRfc, v.SalesRep AS Vendedor, v.PaymentTermName AS CondicionesPago,
                   v.FormaPago, v.IntlSymbol AS Moneda, v.SubTotal AS Subtotal, v.TotalDiscount AS Descuento,
                   v.TotalTax AS Impuestos, v.Total, v.Comments AS Observaciones
            FROM vwLBSDocCustomerSaleList v WHERE v.DocumentID = @id", new { id });

    /// <summary>The customer that owns the order (<paramref name="venta"/> false) or sale; null if none.</summary>
    public static Task<long?> ClienteDelDocumentoAsync(IDbConnection db, long id, bool venta) =>
        db.ExecuteScalarAsync<long?>(venta
            ? "SELECT OwnedBusinessEntityID FROM vwLBSDocCustomerSaleList WHERE DocumentID = @id"
            : "SELECT OwnedBusinessEntityID FROM vwLBSDocCustomerOrderList WHERE DocumentID = @id", new { id });

    public static async Task<List<dynamic>> LineasAsync(IDbConnection db, long id) =>
        (await db.QueryAsync(@"
            SELECT i.ProductKey AS Codigo, i.Description AS Descripcion, i.Quantity AS Cantidad,
                   i.ClaveUnidad AS Unidad, i.UnitPrice AS Precio, i.DiscountPerc AS Descuento, 1 AS Factor
            FROM docDocumentItem i WITH(NOLOCK)
            WHERE i.DocumentID = @id
            ORDER BY i.LineNumber", new { id })).ToList();

    public static Task<dynamic?> EmpresaAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(@"
            SELECT TOP 1
                be.OfficialName AS Nombre, be.OfficialName AS RazonSocial,
                ISNULL(info.OfficialNumber, '') AS Nif, ISNULL(info.OfficialNumber, '') AS Rfc,
                ISNULL(be.CompanyTypeName, '') AS RegimenFiscal,
                ISNULL(cfd.LogoEmpresa, '') AS Logo,
                LTRIM(RTRIM(ISNULL(info.AddressFiscalStreet, '') + ' ' + ISNULL(info.AddressFiscalExtNumber, '') + ' ' + ISNULL(info.AddressFiscalIntNumber, ''))) AS Direccion,
                ISNULL(info.AddressFiscalZipCode, '') AS CodigoPostal,
                ISNULL(info.AddressFiscalMunicipality, '') AS Poblacion, ISNULL(info.AddressFiscalMunicipality, '') AS Ciudad,
                ISNULL(info.AddressFiscalStateProvince, '') AS Provincia, ISNULL(info.AddressFiscalStateProvince, '') AS Estado,
                ISNULL(info.BusinessEntityPhone, '') AS Telefono,
                ISNULL(info.BusinessEntityEmail, '') AS Email
            FROM orgBusinessEntity be WITH(NOLOCK)
            LEFT JOIN orgBusinessEntityMainInfo info WITH(NOLOCK) ON info.BusinessEntityID = be.BusinessEntityID
            LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = be.BusinessEntityID
            WHERE be.IsOwned = 1");

    /// <summary>
    /// The print template of the given document types, default template first; with
    /// <paramref name="soloPredeterminada"/> only a template marked default.
    /// </summary>
    public static Task<string?> RutaPlantillaAsync(IDbConnection db, int[] tipos, bool soloPredeterminada = false) =>
        db.QueryFirstOrDefaultAsync<string?>(@"
            SELECT TOP 1 FileName FROM vwCPPrintFormat
            WHERE DocumentType IN @tipos AND FileName IS NOT NULL AND FileName <> ''
              AND (@solo = 0 OR DefaultTemplate = 1)
            ORDER BY DefaultTemplate DESC, TemplateID DESC", new { tipos, solo = soloPredeterminada ? 1 : 0 });
}
