/*
 * Compile-only stand-in for the statements of the purchase flow that ComprasFlujoController's
 * helpers run (ComprasFlujoSql). Its contents are not in the source: every member answers "", so
 * those queries do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Named SQL statement texts that the purchase-flow helpers hand to Dapper; each caller builds its
/// own anonymous parameter object, so a statement's parameter names have to match what that caller
/// sends, as noted on the members below.
/// </summary>
internal static class ComprasFlujoSql
{
    internal static string PrecioObservadoProducto => "";
    internal static string PrecioMatrizOrigen => "";
    internal static string ClavesProveedorPorOrigen => "";
    internal static string RegistrarCfdiLedger => "";
    internal static string CrearDocumentoCfd => "";
    internal static string OcDeDocumento => "";
    internal static string FlujoDeOc => "";
    internal static string CantidadPlantaFlujo => "";
    internal static string CantidadPlantaFlujoGuardar => "";
    internal static string SolicitudesListar => "";
    internal static string SolicitudComprobanteSat => "";
    internal static string SolicitudCotizador => "";
    internal static string AvisosRecientes => "";
    internal static string UltimasCompras => "";
    internal static string OcMarcarEnviada => "";
    internal static string OcProveedorReferencia => "";
    internal static string BuscarFlujo => "";
    internal static string AutorizacionEsquema => "";
    internal static string AutorizacionLock => "";
    internal static string SaldoReal(string alias) => "";
    internal static string OcSolicitud(string saldo) => "";
    internal static string OcEstatusAutorizacion => "";
    internal static string OcParametrosCompra => "";
    internal static string OcReprogramarSolicitud => "";
    internal static string OcRegistrarSolicitud => "";
    internal static string CompraAutorizacion(string saldo) => "";
    internal static string CompraUsuarioCaptura => "";
    internal static string AutorizacionPagoLeer => "";
    internal static string UmbralDobleAutorizacion => "";
    internal static string AutorizacionPrimera => "";
    internal static string PagoVigente => "";
    internal static string PagoCrear => "";
    internal static string PagoActualizar => "";
    internal static string PagoLigarRequisiciones => "";
    internal static string RequisicionesMarcarPagadas => "";
    internal static string AutorizacionPagoGuardar => "";
    internal static string DocumentoExiste => "";
    internal static string DocumentoTerminoPago => "";
    internal static string DocumentoUuid => "";
    internal static string CfdProveedorUuid => "";
    internal static string DocumentoVincularUuid => "";
    internal static string DocumentoImportesCfdi => "";
    internal static string DocumentoCuadrarTotal => "";
    internal static string OcDeOperacionFlujo => "";
    internal static string OcDeOperacionTexto => "";
    internal static string FlujoPropagarCfdi => "";
    internal static string RequerimientoFlujoEliminar => "";
    internal static string RequerimientoFlujoGuardar => "";
    internal static string ProveedorEmpresa => "";
    internal static string LetrasProgramacion => "";
    internal static string HistorialCostoRegistrar => "";
    internal static string ProveedorExiste => "";
    internal static string SucursalActualizar => "";
    internal static string SucursalInsertar => "";
    internal static string AddBdFlujo => "";
    internal static string AddCfdiEncabezado => "";
    internal static string AddCfdiConceptos => "";
    internal static string AddCfdiTraslados => "";
    internal static string AddCfdiRetenciones => "";
    internal static string AddCfdiXml => "";
    internal static string TrazabilidadOc(string saldo) => "";
    internal static string RecepcionExiste => "";
    internal static string RecepcionItems => "";
    internal static string RetornoModeloProveedor => "";
    internal static string RetornoAplicarEstrategia => "";
    internal static string RetornoActualizar => "";
    /// <summary>
    /// Takes no parameters; the first row maps to RfcEntidadFila and no row gives null.
    /// </summary>
    internal static string RfcEntidad => "";
    internal static string ProveedorExportacion => "";
    /// <summary>
    /// Read as a nullable int; ExisteEsquemaAsync counts the schema as present only for a value
    /// above zero, so NULL and 0 both mean absent.
    /// </summary>
    internal static string SaldosEsquema => "";
    internal static string SaldosPagina(string? dbContab, string saldo) => "";
    internal static string DocumentosProveedor(string folio, string saldo) => "";
    internal static string Folio(string alias, string columna) => "";
    internal static string ProveedorSeleccionPrecio => "";
    internal static string RfcProveedor => "";
    internal static string PedidoPorUuid => "";
    internal static string PedidoGuardarXml => "";
    internal static string CfdiFlujoInsertar => "";
    internal static string PedidoVincularFinOp => "";
    internal static string DocumentoLorlerel => "";
    internal static string PedidoVincularDocumento => "";
    internal static string ProveedorDevuelto => "";
    internal static string AnalisisOcValor => "";
    internal static string OcAutorizacionPendiente => "";
    internal static string OcNivelesPendientes => "";
    internal static string OcAprobacionLeer => "";
    internal static string OcVincularRequisicion => "";
    internal static string OcVincularRequisiciones => "";
    internal static string OcConfirmar => "";
}
