/*
 * Compile-only stand-in for the finance data classes' SQL table (Sql, read by ContraReciboPagosDatos,
 * EstadoCuentaDatos, EstadosBancoDatos and FacturasBritevexDatos). Its contents are not in the
 * source: every member answers "" (the statement texts, the table-prefix helpers LStripD and
 * BangParam, and the key lists), so the statements that need a text do not run here.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

internal static class Sql
{
    internal static string LStripD(string clave) => "";
    internal static string BangParam(string clave) => "";
    internal static string actualizar => "";
    internal static string acusesDelCliente => "";
    internal static string bitacoraMovtoNuevo => "";
    internal static string borrar => "";
    internal static string casaConMonto => "";
    internal static string casaConMontoOrden => "";
    internal static string clienteEdoCta => "";
    internal static string comprobante => "";
    internal static string crFacturasEmitidasLibre => "";
    internal static string crearCrFacturasEmitidas => "";
    internal static string crearCrPagoSinAplicar => "";
    internal static string detalleAcuse => "";
    internal static string facturaDelCliente => "";
    internal static string facturasDelCr => "";
    internal static string facturasPendientesEnCr => "";
    internal static string facturasSueltas => "";
    internal static string foliosEnCr => "";
    internal static string insertar => "";
    internal static string insertarMovto => "";
    internal static string liberarCandado => "";
    internal static string movimientos => "";
    internal static string pago => "";
    internal static string pagoSinCrReciente => "";
    internal static string repFolioPago => "";
    internal static string repNombreCliente => "";
    internal static string rutaPago => "";
    internal static string rutaRegistrada => "";
    internal static string tomarCandado => "";
    internal static string FacturasVivasKey => "";
    internal static string prefixContraRecibos => "";
}
