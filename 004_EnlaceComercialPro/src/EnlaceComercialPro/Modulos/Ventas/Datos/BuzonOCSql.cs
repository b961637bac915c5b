/*
 * Compile-only stand-ins for the statement tables of the PO inbox data classes (SqlEBO, SqlEBOEnvio,
 * SqlEBOFactura, SqlEBOHomol, SqlEBOImpuestos, read by the BuzonOC*Datos classes). Their contents
 * are not in the source: every member answers "", so those statements do not run here.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Datos;

internal static class SqlEBO
{
    internal static string AuditoriaEliminar => "";
    internal static string BorrarBitacora => "";
    internal static string BorrarEntrada => "";
    internal static string BuscarPagina => "";
    internal static string BuscarTotal => "";
    internal static string Cabecera => "";
    internal static string Candado => "";
    internal static string Cierre => "";
    internal static string ClienteNoPropioPorRfc => "";
    internal static string ClientePorRfc => "";
    internal static string Duplicado => "";
    internal static string EntradaParaEliminar => "";
    internal static string EntradaParaVincular => "";
    internal static string EntradaPorHash => "";
    internal static string InsertarEntrada(bool conCorreo) => "";
    internal static string InsertarRenglon => "";
    internal static string LimpiarDuplicados => "";
    internal static string Lineas => "";
    internal static string ListarEntradas => "";
    internal static string Pdf => "";
    internal static string Rechazar => "";
    internal static string RfcPropio => "";
    internal static string VincularCliente => "";
}

internal static class SqlEBOEnvio
{
    internal static string OcLigadaAFactura => "";
}

internal static class SqlEBOFactura
{
    internal static string AnotarIntento => "";
    internal static string AsignarProducto => "";
    internal static string CandadoSku => "";
    internal static string Entrada => "";
    internal static string Estado => "";
    internal static string FacturaMismaOc => "";
    internal static string InsertarFacturaRenglon => "";
    internal static string Intento => "";
    internal static string LimpiarIntento => "";
    internal static string MarcarFacturada(bool extras) => "";
    internal static string Pactados => "";
    internal static string Productos => "";
    internal static string Renglones => "";
    internal static string TotalConRetencion => "";
}

internal static class SqlEBOHomol
{
    internal static string ActualizarSku => "";
    internal static string CandadoSkuCliente => "";
    internal static string ClienteVivo => "";
    internal static string CustomerId => "";
    internal static string HomologRespaldo => "";
    internal static string InsertarSku => "";
    internal static string ProductoVivo => "";
    internal static string ProductosALaVenta => "";
    internal static string SkuPorCodigo => "";
    internal static string Skus => "";
    internal static string SkusSinCodigo => "";
}

internal static class SqlEBOImpuestos
{
    internal static string Retenciones => "";
    internal static string Tipos => "";
    internal static string UltimaTimbrada => "";
}
