/*
 * Compile-only stand-in for the purchase statements of ComprasCadenaDatos and ComprasCatalogosDatos (SqlSql). Its contents are not in the source: every member
 * answers "", so the statements built from it do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras;

internal static class SqlSql
{
    internal static string CatalogoProductosServicios2022 => "";
    internal static string ComprasAjustarImportes => "";
    internal static string ComprasBaseRecibida => "";
    internal static string ComprasBorrarCfdiSinDocumento => "";
    internal static string ComprasBorrarConceptosDelDocumentoFantasma => "";
    internal static string ComprasDocumentoVivoDelCfdi => "";
    internal static string ComprasFiltroQ => "";
    internal static string ComprasFiltroQ2 => "";
    internal static string ComprasIgualarTotal => "";
    internal static string ComprasLigarCfdiAFactura => "";
    internal static string ComprasLineasSetIdCfdiNull => "";
    internal static string ComprasLineasSetRefId => "";
    internal static string ComprasModuloVivo => "";
    internal static string ComprasOcEnPesos => "";
    internal static string ComprasProductoCandidato => "";
    internal static string ComprasProductoPorHomologacion => "";
    internal static string ComprasProductoYGastoDeLaFactura => "";
    internal static string ComprasProveedorDeDocumento => "";
    internal static string ComprasProveedores => "";
    internal static string ComprasProveedoresFiltroQ => "";
    internal static string ComprasProveedoresOrden => "";
    internal static string ComprasRecordarTipoDoc => "";
    internal static string ComprasTotalYPagado => "";
    internal static string SeparadorSets => "";
}
