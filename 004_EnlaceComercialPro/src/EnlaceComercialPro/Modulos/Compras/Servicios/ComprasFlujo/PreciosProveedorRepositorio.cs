/*
 * The supplier-price store ComprasFlujoController writes through, joined to the module's data class
 * (ComprasPreciosDatos.UpsertMetaYHistAsync: current row plus history, in one transaction).
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class PreciosProveedorRepositorio
{
    internal static Task<int> GuardarPrecioProveedorAsync(SqlConnection db, long supplierId, long productoId, double precio,
        double? precioPrev, string? vigencia, string unidad, double? minimo, string? moneda, string origen)
    {
        DateTime? vig = DateTime.TryParse(vigencia, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d.Date : null;
        return ComprasPreciosDatos.UpsertMetaYHistAsync(db, supplierId, productoId, precio, precioPrev, vig,
            unidad, minimo, moneda ?? "", origen, "");
    }
}
