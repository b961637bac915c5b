/*
 * Compile-only stand-in for the statements of the plug-in's catalogue reads (classes, departments,
 * child warehouses and the warehouses that use a product), read by ProductosSDKController.CatalogosMatriz.cs, and of
 * a product's document list and the bulk characteristic write (ProductosSDKController.Documentos.cs), and of
 * a product's price history (ProductosSDKService, for ProductosSDKController.ListaExistencias.cs), and the price
 * lists, a product with its variants and its family (SdkProductosRepository, for ProductosSDKController.PreciosMasivo.cs).
 * Their text and table names are not in the source: every member answers "", so these reads do
 * not run here.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

internal static class ProductosSdkSql
{
    internal static string DatosSdk(int conjunto) => "";
    internal static string AlmacenesHijos => "";
    internal static string DepositosAlcance => "";
    internal static string DocumentosProducto => "";
    internal static string DocumentosProductoConteos => "";
    internal static string ContarCaract(string where) => "";
    internal static string ConExistenciaCaract(string where) => "";
    internal static string CambiosCaract(string where, string[] campos, bool ajustarCosteo) => "";
    internal static string HistorialPrecios => "";
    internal static string ListasPrecios(int conjunto) => "";
    internal static string ProductoPadre => "";
    internal static string ProductoVariantes => "";
    internal static string Familia(int conjunto) => "";
    internal static string FamiliaDisponibles => "";
}
