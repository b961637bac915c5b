/*
 * Compile-only stand-in for the statements of ComprasFlujoController pieces brought in with the ninth wave
 * (the helper file ComprasFlujoController.CapturaFactura.cs) and the tenth (pieces IniciarAprobacion, GenerarOrdenes, PresupuestoDisponible, ProxyBridge, CfdisPendientes) whose text is not in the source and whose tables
 * can't be seen: every member answers "", so those reads do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras;

internal static class ComprasFlujoOcFacturasSql
{
    /// <summary>Registros del flujo de un cliente (@clienteId).</summary>
    internal static string ListarPorCliente => "";
    /// <summary>Historial de compras capturadas desde XML (@q opcional).</summary>
    internal static string HistorialCompras => "";
    /// <summary>Estatus de la orden de compra @oc.</summary>
    internal static string EstatusOrdenCompra => "";
    /// <summary>Base e IVA recibidos (Base, Iva) de la orden de compra @oc.</summary>
    internal static string BaseRecibidaOrdenCompra => "";
    /// <summary>Referencia (@referencia = Serie+Folio) y UUID (@uuid) del documento @id.</summary>
    internal static string ReferenciaDocumento => "";
    /// <summary>Marca aprobado el CFDI recibido @uuid.</summary>
    internal static string MarcarCfdiAprobado => "";
    /// <summary>Estatus (@estatus: 1 factura, 2 nota de crédito) del proveedor @proveedorId.</summary>
    internal static string EstatusProveedor => "";
    /// <summary>Cuenta los timbres guardados del documento @DocumentID (pieza GenerarOrdenes).</summary>
    internal static string ExisteTimbre => "";
    /// <summary>Inserta el timbre (DocumentID, UUID, RFC, Serie, Folio, UsoCFDI, ... SelloCFD) (pieza GenerarOrdenes).</summary>
    internal static string InsertarTimbre => "";
    /// <summary>Folio, total y vigencia (folio, total, vigente) de la OC @oc (pieza ProxyBridge).</summary>
    internal static string CabeceraOc => "";
    /// <summary>Total facturado de las facturas @facs (pieza ProxyBridge).</summary>
    internal static string TotalFacturado => "";
    /// <summary>Entradas, entradas en uso y salidas de almacén del envío @submitId (pieza ProxyBridge).</summary>
    internal static string ConteosAlmacen => "";
    /// <summary>Registra la operación @tipo del envío @submitId por @usuario (pieza ProxyBridge).</summary>
    internal static string RegistrarOperacion => "";
    /// <summary>Compras del proveedor @proveedorId que pueden generar CxP (@q opcional) (pieza PresupuestoDisponible).</summary>
    internal static string ComprasOrdenFacturacion => "";
    /// <summary>Recibos del proveedor @proveedorId que pueden generar CxP (@q opcional) (pieza PresupuestoDisponible).</summary>
    internal static string RecibosOrdenFacturacion => "";
    /// <summary>UUIDs de las facturas @ids (pieza CfdisPendientes).</summary>
    internal static string UuidsDeFacturas => "";
    /// <summary>Usos del UUID @uuid en otros documentos, sin contar @docPropio ni @finOpPropio (pieza CfdisPendientes).</summary>
    internal static string UsosUuid => "";
    /// <summary>Planta de origen, folio de referencia y requisición (idPlantaOrigen, refFolio, idReq) de la OC @id (pieza IniciarAprobacion).</summary>
    internal static string CabeceraOcIniciar => "";
    /// <summary>Total de la OC @id (pieza IniciarAprobacion).</summary>
    internal static string TotalOc => "";
    /// <summary>Recetas y cantidades (IdReceta, Cantidad) de la requisición @idReq (pieza IniciarAprobacion).</summary>
    internal static string LineasExecutor => "";
    /// <summary>Pasa la OC @id al estado de @accion por @usuario con su @costoEstimado; cuenta las filas (pieza IniciarAprobacion).</summary>
    internal static string TransicionOc => "";
    /// <summary>Borra los movimientos de costo de la OC @id (pieza IniciarAprobacion).</summary>
    internal static string BorrarMovimientosOc => "";
    /// <summary>Inserta un movimiento de costo (@idReceta, @cantidad, @costo) de la OC @id (pieza IniciarAprobacion).</summary>
    internal static string InsertarMovimientoOc => "";
    /// <summary>Cuenta las columnas de enlace OC–requisiciones (pieza IniciarAprobacion).</summary>
    internal static string ColumnasOdcReqs => "";
    /// <summary>Estados de las órdenes hijas de la OC @ocId (pieza IniciarAprobacion).</summary>
    internal static string EstadosOdcReq => "";
}
