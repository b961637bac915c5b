/*
 * Compile-only stand-ins for the statement holders of the invoice data classes (FacturasConsultasDatos,
 * FacturasClonarDatos, FacturasCobranzaDatos, FacturasEliminarBorradorDatos, FacturasEmailDatos). Their
 * contents are not in the source: every member answers "", so these reads and writes do not run here.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Each holder is internal and static, so it has no instances and is visible only inside this
/// assembly. Its members are get-only expression-bodied properties, evaluated afresh on every read
/// and never assignable by callers.
/// </summary>
internal static class ContarFacturasAjenasSql
{
    internal static string Conteo => "";
}

/// <summary>
/// This holder carries the largest set of statements. Its member names fall into families by prefix
/// (A, FiltroListado, Plantilla, Reemplazo, Subconsulta), so a new variant belongs beside its
/// family.
/// </summary>
internal static class FacturasConsultasSql
{
    /// <summary>
    /// Because these members are properties rather than const fields, none of them can appear where
    /// C# requires a constant expression, such as an attribute argument or a case label.
    /// </summary>
    internal static string AFolio => "";
    internal static string AFormaPago => "";
    internal static string ARegimenFiscalReceptor => "";
    internal static string ASerie => "";
    internal static string EsFacturaGlobal => "";
    internal static string FechaTimbradoSAT => "";
    /// <summary>
    /// The five FiltroListado variants are separate properties distinguished only by name, so which
    /// one applies is decided by the code that reads them.
    /// </summary>
    internal static string FiltroListadoBusqueda => "";
    internal static string FiltroListadoFinSolo => "";
    internal static string FiltroListadoIniFinConTotalPagado => "";
    internal static string FiltroListadoIniSolo => "";
    internal static string FiltroListadoSinFechas => "";
    internal static string FolioCFD => "";
    internal static string FormaPago => "";
    internal static string IDCFDiSAT => "";
    internal static string IdCliente => "";
    internal static string IdMoneda => "";
    internal static string LugarExpedicion => "";
    internal static string MetodoPago => "";
    internal static string NumCerSAT => "";
    /// <summary>
    /// PlantillaConteo and PlantillaListado stand apart from the Reemplazo and Subconsulta members.
    /// Any pairing between them lives in the calling code, not in this holder.
    /// </summary>
    internal static string PlantillaConteo => "";
    internal static string PlantillaListado => "";
    internal static string ProveedorTimbraFinkok => "";
    internal static string ReemplazoClausulasBusquedaCliente => "";
    internal static string ReemplazoFiltroCamposYSelectCliente => "";
    internal static string ReemplazoSubconsultaListado => "";
    internal static string RegimenFiscalReceptor => "";
    internal static string SelfBilled => "";
    internal static string SerieCFD => "";
    /// <summary>
    /// The two Subconsulta variants are independent properties, and a caller selects one by name.
    /// </summary>
    internal static string SubconsultaListadoConCancelacionAsincrona => "";
    internal static string SubconsultaListadoTrasCancelacionSincrona => "";
    internal static string UUID => "";
    internal static string UsoCfdi => "";
}

/// <summary>
/// From here on, most holders carry a single property named after the variant it serves, such as
/// PorDocumento, PorId or Clonar, and callers read it by its qualified name.
/// </summary>
internal static class ObtenerAcuseCancelacionFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerBancosCobranzaSql
{
    internal static string Todos => "";
}

internal static class ObtenerCabeceraSql
{
    internal static string Clonar => "";
}

internal static class ObtenerCarpetasCfdiFsFacturasSql
{
    internal static string Activas => "";
}

internal static class ObtenerCfdDetalleFacturaSql
{
    internal static string ConColumnas => "";
}

/// <summary>
/// ConColumnas here and ConFiltroColumnas below belong to different holders, so a change to one
/// does not reach the other.
/// </summary>
internal static class ObtenerCfdParaClonarSql
{
    internal static string ConColumnas => "";
}

internal static class ObtenerCfdSatDetalleSql
{
    internal static string ConFiltroColumnas => "";
}

internal static class ObtenerClaveMonedaLegadoSql
{
    internal static string Clonar => "";
}

internal static class ObtenerClaveMonedaPorIdSql
{
    internal static string PorId => "";
}

internal static class ObtenerColumnasGridSql
{
    internal static string Facturas => "";
}

internal static class ObtenerDatosEmisorsListSql
{
    internal static string Emisor => "";
}

internal static class ObtenerDefaultsClienteSql
{
    internal static string Clonar => "";
}

internal static class ObtenerDestinatarioFacturaEmailSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerDocumentoFacturaDetalleSql
{
    internal static string PorId => "";
}

internal static class ObtenerDuenoFacturaCobranzaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerFacturaParaEmailSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerFacturasContraReciboSql
{
    internal static string PorContraReciboYFiltroCliente => "";
}

internal static class ObtenerFacturasPorFoliosCobranzaSql
{
    internal static string ConFiltroCliente => "";
}

internal static class ObtenerFolioFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerFormatoEncabezadoFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerFormatoPartidasFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerImpuestosFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerPagosFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerPartidasFacturaSql
{
    internal static string PorDocumento => "";
}

internal static class ObtenerSaldosFacturasSql
{
    internal static string PorIds => "";
}

internal static class PartidasClonarSql
{
    /// <summary>
    /// Unlike its neighbours, PartidasClonarSql carries two properties, ConItemCFDiSAT and
    /// SimplePorDocumento, which callers choose between by name.
    /// </summary>
    internal static string ConItemCFDiSAT => "";
    internal static string SimplePorDocumento => "";
}

/// <summary>
/// This is the only holder whose member is named as an insert, and its text is read through the
/// get-only property like the others.
/// </summary>
internal static class RegistrarEnvioFacturaEmailSql
{
    internal static string InsertAuditoria => "";
}
