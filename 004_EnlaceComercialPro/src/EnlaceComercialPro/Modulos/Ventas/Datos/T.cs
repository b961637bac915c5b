/*
 * Compile-only stand-in for the table-name holder T (read by CotizacionesSdkDatos and
 * EmpresasPropiasDatos). Those statements are written against another schema than the SQL elsewhere in
 * the source, so the names can't be known: every member answers "", and those reads do not run here.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Datos;

internal static class T
{
    internal static string Cfdi40FormaPago => "";
    internal static string Cfdi40MetodoPago => "";
    internal static string Cfdi40UsoCfdi => "";
    internal static string CfdiBaseIngreso => "";
    internal static string CfdiEsquemaTemplate => "";
    internal static string Clientes => "";
    internal static string CotizacionesDetalle => "";
    internal static string CotizacionesEncabezado => "";
    internal static string CotizacionesFacturaVinculo => "";
    internal static string EmpresasEmisoras => "";
    internal static string GruposAsignacion => "";
    internal static string GruposGlobal => "";
    internal static string Monedas => "";
    internal static string PagosCondiciones => "";
    internal static string Pedidos => "";
    internal static string PedidosVinculo => "";
    internal static string Productos => "";
    internal static string ProductosServicios => "";
    internal static string Remisiones => "";
    internal static string RemisionesVinculo => "";
    internal static string StpAlmacenPt => "";
    internal static string StpInventoryBalances => "";
    internal static string StpOrderCommitmentSet => "";
    internal static string StpProducts => "";
}
