/*
 * Compile-only stand-in for the statements the ContraRecibo and Finanzas controller pieces read
 * through their data helpers (SolicitudPagoFacturas, SetupSchemaHelpers, ConciliacionSql, the
 * controllers' own look-ups, ContraReciboRepository, XmlFacturaHelper, PlantillasCfdiService). Their text is not in the source: every member answers "", so those
 * look-ups do not run here (the database refuses an empty command and the action answers its error).
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>
/// Each member is a get-only property that builds its text on every read. The data helpers pass
/// that text to Dapper as the command, so a statement's parameter names must match the anonymous
/// objects those helpers send.
/// </summary>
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
    internal static string AgrupacionRegistradaCR => "";
    internal static string OCTransaccAnteriorCR => "";
    internal static string LimpiarConceptosPasivoConsumidoCR => "";
    internal static string MarcarOCTransaccCR => "";
    internal static string ReprogramarFacturasCR => "";
    /// <summary>
    /// FacturaCRReglas.ProveedorYaLiquidadoAsync reads this with no parameters as an int?. A null
    /// result makes that method return -1 without running ProveedorLiquidado.
    /// </summary>
    internal static string DiasCaducidadLiquidacion => "";
    internal static string ProveedorLiquidado => "";
    internal static string DocumentoEmitido => "";
    internal static string EmisorDocumento => "";
    internal static string ReceptorDocumento => "";
    internal static string ClaveMoneda => "";
    internal static string CondicionesPago => "";
    internal static string ConceptosDocumento => "";
    internal static string ImpuestosConceptos => "";
    internal static string RepCabecera => "";
    internal static string RepDocumentos => "";
    internal static string DatosPagoRep => "";
    internal static string PlantillaModulo => "";
}
