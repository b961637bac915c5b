/*
 * Compile-only stand-in for the statements the ContraRecibo and Finanzas controller pieces read
 * through their data helpers (SolicitudPagoFacturas, SetupSchemaHelpers, ConciliacionSql, the
 * controllers' own look-ups). Their text is not in the source: every member answers "", so those
 * look-ups do not run here (the database refuses an empty command and the action answers its error).
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

internal static class FinanzasControladoresSql
{
    internal static string ContraReciboDeFactura => "";
    internal static string FolioDeContraRecibo => "";
    internal static string DatosFactura => "";
    internal static string DetallesMarca => "";
    internal static string LigarDocumentoAContraRecibo => "";
    internal static string LigarFacturaPorFolioAContraRecibo => "";
    internal static string FacturasCandidatasFinal => "";
    internal static string FacturaYaUsadaEnCR => "";
    internal static string RevisoresCatalogo => "";
    internal static string ContraReciboResumen => "";
    internal static string ContraReciboResumenDetalles => "";
    internal static string ReporteRuta => "";
    internal static string ContraRecibosPorUsuario => "";
    internal static string HistorialAntiguo => "";
    internal static string LimpiarMarcasCR => "";
    internal static string DesmarcarIntereses => "";
    internal static string RegenerarXmlsContraRecibo => "";
    internal static string ClienteIdDeCR => "";
    internal static string NombreClienteFinal => "";
    internal static string SpPagoParcial => "";
    internal static string ComplementosEsperadosDeCR => "";
    internal static string ComplementosCoincidentesDeCR => "";
    internal static string PagoRegistradoDeCR => "";
    internal static string PagoDuplicado => "";
    internal static string GuardarPagoParcial => "";
    internal static string HuerfanasConciliacion => "";
    internal static string PropagarPcpsCobroContratoConciliable => "";
    internal static string ResolverDocumentoConciliacion => "";
    internal static string CfdiXmlDesdeBd => "";
    internal static string DistinctRutaDocumento => "";
    internal static string MovimientosFinanzas => "";
    internal static string EstadoCuentaFinanzas => "";
    internal static string ConciliacionFinanzas => "";
    internal static string PendientesPaquetes => "";
    internal static string PaqueteFiles => "";
    internal static string CfdiPorDocumentoOOperacion => "";
    internal static string CfdiPorFolio => "";
    internal static string UuidFacturaDocumento => "";
    internal static string ReporteContraRecibos => "";
    internal static string SelectorClientes => "";
    internal static string IdClientePorContraRecibo => "";
    internal static string PagosBritevexCR => "";
    internal static string PagosManualesCR => "";
    internal static string ResumenManualCR => "";
    internal static string FichaCfdi => "";
    internal static string DocumentoAntiFraude => "";
    internal static string ReferenciaAntiFraude => "";
    internal static string AnalisisAntiFraude => "";
    internal static string TokensReferencia => "";
    internal static string TokensAntiFraude => "";
    internal static string CabeceraContraRecibo => "";
}
