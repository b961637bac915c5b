/*
 * Compile-only stand-in for the statement table Sql that the order data classes read
 * (PedidosDatos, PedidoClienteDatos, PedidosBandejaDatos, PedidosCatalogoDatos, PedidosCrearSdkDatos,
 * PedidosEntregaDatos, PedidosEstatusDatos). Its contents are not in the source: every member
 * answers "", so those statements do not run here.
 */
namespace EnlaceComercialPro.Utilidades;

internal static partial class Sql
{
    /// <summary>
    /// Sql is partial. These members and those of Sql.PedidosApoyos.cs make one internal class in
    /// EnlaceComercialPro.Utilidades, not the folder's namespace, so callers such as VentasSql
    /// import that namespace. A name declared in both files would not compile. Each member is a
    /// getter-only property with an expression body: it has no backing field, every read yields the
    /// literal again, and no code can set a statement at run time.
    /// </summary>
    internal static string AuditoriaBajaBritevex => "";
    internal static string CandidatosPorProducto => "";
    internal static string ClientePlantas => "";
    internal static string ClienteVivo => "";
    internal static string DocCantidadPorProducto => "";
    internal static string DocsSinPedidoPosteriores => "";
    internal static string LiberarFacturasCanceladas => "";
    internal static string LlavePedidoCancelar => "";
    internal static string LlavePedidoDetalle => "";
    internal static string LlavePedidoDobleClic => "";
    internal static string LlavePedidoEnviar => "";
    internal static string LlavePedidoLiberar => "";
    internal static string OtroPedidoConDocumento => "";
    internal static string PedidoClearIntento => "";
    internal static string PedidoCrearGuardarAdopcion => "";
    internal static string PedidoCrearIntentoLeer => "";
    internal static string PedidoGetDoc => "";
    internal static string PedidoGuardarOrdenCompra => "";
    internal static string PedidoIgualReciente => "";
    internal static string PedidoInsertar => "";
    internal static string PedidoIntentoListo => "";
    internal static string PedidoLeer => "";
    internal static string PedidoLigarDocumento => "";
    internal static string PedidoLigarDocumentoCierre => "";
    internal static string PedidoLigarDocumentoConCierreIntento => "";
    internal static string PedidoModuloTipo => "";
    internal static string PedidoRecalcularImporte => "";
    internal static string PedidoSetCrearIntento => "";
    internal static string PedidoSetDocFill => "";
    internal static string PedidosBandeja => "";
    internal static string PedidosCancelarPorDocumentoPerdido => "";
    internal static string PedidosCatalogoClientesLista => "";
    internal static string PedidosCatalogoNombreCliente => "";
    internal static string PedidosCatalogoPlantasCliente => "";
    internal static string PedidosCuentaAntesDe => "";
    internal static string PedidosDocLorlerel => "";
    internal static string PedidosDuenoDeDocumento => "";
    internal static string PedidosEntregaClienteDelPedido => "";
    internal static string PedidosEntregaDesligarReasignados => "";
    internal static string PedidosEntregaDetalleEstado => "";
    internal static string PedidosEntregaDetalleGuardar => "";
    internal static string PedidosEntregaDocPedido => "";
    internal static string PedidosEntregaDocYCliente => "";
    internal static string PedidosEntregaDuenoDelPedido => "";
    internal static string PedidosEntregaEstatus => "";
    internal static string PedidosEntregaLigadoAOtro => "";
    /// <summary>
    /// PedidosEsRenglonlPendienteDeReintegro sorts before PedidosEstadoParaCambio because
    /// upper-case R precedes lower-case t in ordinal order.
    /// </summary>
    internal static string PedidosEsRenglonlPendienteDeReintegro => "";
    internal static string PedidosEstadoParaCambio => "";
    internal static string PedidosFacturaDelPedido => "";
    internal static string PedidosGuardarDocPedido => "";
    internal static string PedidosMarcarEntrega => "";
    /// <summary>
    /// The fifteen members sharing the PedidosMasProcesamiento prefix follow the same ordinal
    /// order: Cancelado precedes the six Columna entries because a sorts before o.
    /// </summary>
    internal static string PedidosMasProcesamientoActualizar => "";
    internal static string PedidosMasProcesamientoCancelado => "";
    internal static string PedidosMasProcesamientoColumnaCancelado => "";
    internal static string PedidosMasProcesamientoColumnaCompletado => "";
    internal static string PedidosMasProcesamientoColumnaFin => "";
    internal static string PedidosMasProcesamientoColumnaInicio => "";
    internal static string PedidosMasProcesamientoColumnaProcesando => "";
    internal static string PedidosMasProcesamientoColumnaSurtido => "";
    internal static string PedidosMasProcesamientoCondicion => "";
    internal static string PedidosMasProcesamientoFolio => "";
    internal static string PedidosMasProcesamientoHistorial => "";
    internal static string PedidosMasProcesamientoTimelineHistorial => "";
    internal static string PedidosMasProcesamientoTimelineHistorialCierre => "";
    internal static string PedidosMasProcesamientoTimelinePedido => "";
    internal static string PedidosMasProcesamientoTimelineSinUsuario => "";
    internal static string PedidosMisPedidos => "";
    internal static string PedidosMisPedidosLatido => "";
    internal static string PedidosMisPedidosLatidoCierre => "";
    internal static string PedidosMisPedidosLimit => "";
    internal static string PedidosMisPedidosScopeUsuario => "";
    internal static string ProductoAlaVenta => "";
    internal static string SdkModulosPermitidos => "";
    internal static string SdkTiposPedidoDelModulo => "";
    /// <summary>
    /// Members run in ordinal name order, with upper case before lower case, so PedidoSetDocFill
    /// precedes PedidosBandeja. A new member keeps its place by that rule.
    /// </summary>
    internal static string TipoDocumentoModulo => "";
}
