/*
 * The keys an import row is re-keyed by once its headers are mapped (ImportExcelLector,
 * ImportExcelCeldas.AliasColumnas): each is the ImportRow field the cell fills, as the lector and
 * ProductoImportActualizacion name them ("ProductName", "ProductKey", "/Excluded/ServiceFlag").
 * Written from its callers.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// Holds the string keys that import rows are filed under once a spreadsheet's headers are mapped,
/// one constant per product field. The string value is the key itself. The constant name is only
/// how code refers to it, so two constants with different names but equal text would file into the
/// same key.
/// </summary>
public static class EncabezadosExcelPlantillaCompras
{
    public const string Categoria1 = "Category1";
    public const string Categoria2 = "Category2";
    public const string Categoria3 = "Category3";
    public const string Categoria4 = "Category4";
    public const string ClaveProducto = "ProductKey";
    /// <summary>
    /// Some keys are in Spanish (ClaveProdServ, ClaveUnidad, Divisa, IVA) and most are in English.
    /// Each is used exactly as written.
    /// </summary>
    public const string ClaveSAT = "ClaveProdServ";
    public const string CodigoBarras = "BarCode";
    public const string CostoPromedio = "CostPrice";
    public const string Descripcion = "ProductDescription";
    public const string Divisa = "Divisa";
    /// <summary>
    /// This key alone has a slash-separated prefix. It is kept verbatim, slashes included.
    /// </summary>
    public const string EsServicio = "/Excluded/ServiceFlag";
    public const string FechaDescontinuacion = "DiscontinuedOn";
    /// <summary>
    /// The key text is used exactly as written here, spelling included.
    /// </summary>
    public const string Garantia = "Waranty";
    public const string IVA = "IVA";
    public const string NivelMinimo = "QtyMinimum";
    public const string Nombre = "ProductName";
    public const string NuevoProducto = "NewProduct";
    public const string Precio = "PriceList";
    public const string PrecioPromocional = "PricePromo";
    public const string PrecioPromocionalVigFin = "PricePromoValidUntil";
    public const string PrecioPromocionalVigIni = "PricePromoValidFrom";
    public const string ProductoDemo = "ProductIsDemo";
    public const string StockNegativo = "CanSaleNegative";
    public const string TipoProducto = "ProductTypeID";
    public const string Unidad = "Unit";
    public const string UnidadCompra = "UnitBuy";
    public const string UnidadFiscal = "UnitFiscal";
    public const string UnidadSAT = "ClaveUnidad";
    public const string UnidadVenta = "UnitSale";
    public const string UsoLote = "UseLot";
    public const string UsoSerie = "UseSerialNumber";
    public const string VentaDisponible = "AvailableForSale";
    public const string VolumenMl = "ProductVolume";
}
