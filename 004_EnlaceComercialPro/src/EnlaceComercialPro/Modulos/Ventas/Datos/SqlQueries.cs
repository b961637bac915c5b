/*
 * Compile-only stand-in for the price-list statements (SqlQueries, read by ListaPreciosDatos). Its
 * contents are not in the source: every member answers "", so those reads and the log write do not
 * run here (the built older ListaPreciosController, with its own SQL, serves the price-list routes).
 */
namespace EnlaceComercialPro.Modulos.Ventas.Datos;

internal static class SqlQueries
{
    internal static string ListaPreciosEmpresaNombre => "";
    internal static string ListaPreciosTipoListaCliente => "";
    internal static string ListaPreciosProductos => "";
    internal static string ListaPreciosInsertBitacora => "";
    internal static string ListaPreciosClientes => "";
    internal static string ListaPreciosBitacora => "";
}
