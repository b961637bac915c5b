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

/*
 * Compile-only stand-in for the statements of the mail-entry steps of BuzonOCService's .BusquedaYEliminacion and .AprobarRechazar
 * pieces (delete mark, CFDI values from the mail, linked order, approved entries handed to the ERP).
 * Their contents are not in the source: every member answers "", so those steps do not run here.
 */
internal static class SqlEBOCorreo
{
    internal static string TablaCorreo => "";
    internal static string AsegurarEliminacion => "";
    internal static string MarcarEliminado => "";
    internal static string CfdiBase => "";
    internal static string CfdiExtras => "";
    internal static string IdPedido => "";
    internal static string AprobadosProcesados => "";
}

/*
 * Compile-only stand-in for the statements of BuzonOCService's tax and ERP-entry steps (the tax
 * applied to an entry; whether the ERP entry function exists and the customer code fields it
 * gives). Their contents are not in the source: every member answers "", so those steps do not run here.
 */
internal static class SqlEBOErp
{
    internal static string ImpuestoOc => "";
    internal static string ExisteFuncionIngreso => "";
    internal static string CamposIngreso => "";
}

/*
 * Compile-only stand-in for the statement that marks a historical PO as read when its full detail
 * is opened (BuzonOCService.DetalleCompleto). Its contents are not in the source: it answers "".
 */
internal static class SqlEBOVisor
{
    internal static string MarcarLeido => "";
}

/*
 * Compile-only stand-in for the statements of BuzonOCService.CrearPedidoDesdeOc (creating a sales order from a
 * received XML PO: reading the XML header, inserting the order). Their contents are not in the
 * source: every member answers "", so that step does not run here.
 */
internal static class SqlEBOPedido
{
    internal static string XmlHeader => "";
    internal static string CrearPedido => "";
}

/*
 * Compile-only stand-in for the statements of the bridge invoicing flow (BuzonOCService.FacturarEntrada) that
 * BuzonOCFacturaDatos does not hold (the entry as the flow reads it, its refresh, the mail's id and
 * total, the invoice already issued for that mail, the total update and the undo of the mark).
 * Their contents are not in the source: every member answers "".
 */
internal static class SqlEBOFacturar
{
    internal static string Particular => "";
    internal static string ActualizarEntrante => "";
    internal static string CorreoPorRegistro => "";
    internal static string IngerirId => "";
    internal static string FacturaPorCorreo => "";
    internal static string ActualizarTotal => "";
    internal static string RevertirMarca => "";
}
