/*
 * The concept of a purchase order sent to the ERP bridge for validation, and the bridge's answer for
 * it, as ComprasFlujoController's AnalizarOcHistorica piece builds and reads them.
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal sealed class ConceptoOcReq
{
    public string? NoIdentificacion { get; set; }
    public string? Descripcion { get; set; }
}

internal sealed class ProveedorValidarConceptoOcResponse
{
    public long? IdCatCxpConcepto { get; set; }
    public string? Estado { get; set; }
    public string? Primary { get; set; }
    public string? Secondary { get; set; }
}

/// <summary>
/// Supplier and product lookups and the price save that the AnalizarOcHistorica piece (analizar-oc) calls on its
/// connection, joined to ComprasPreciosDatos (the supplier's portal id, the product by key, the current
/// price, the price upsert procedure; that procedure keeps no unit, so the unit is not stored).
/// </summary>
internal static class AnalisisOcConexion
{
    internal static Task<long> ResolveProveedorDbIdAsync(this Microsoft.Data.SqlClient.SqlConnection db, long proveedorId) =>
        Datos.ComprasPreciosDatos.SupplierIdAsync(db, proveedorId);

    internal static Task<long> ResolveConceptoIdsAsync(this Microsoft.Data.SqlClient.SqlConnection db, string clave) =>
        Datos.ComprasPreciosDatos.ProductoIdPorClaveAsync(db, clave.Trim());

    internal static Task<double?> ObtenerPrecioAnteriorAsync(this Microsoft.Data.SqlClient.SqlConnection db, long productoId, long supplierId,
        Microsoft.Data.SqlClient.SqlTransaction? tx) =>
        Datos.ComprasPreciosDatos.CostoActualAsync(db, productoId, supplierId, tx);

    internal static Task GuardarPrecioProveedorAsync(this Microsoft.Data.SqlClient.SqlConnection db, long supplierId, long productoId, double precio, string unidad) =>
        Datos.ComprasPreciosDatos.UpsertPrecioProveedorAsync(db, supplierId, productoId, precio, "");
}
