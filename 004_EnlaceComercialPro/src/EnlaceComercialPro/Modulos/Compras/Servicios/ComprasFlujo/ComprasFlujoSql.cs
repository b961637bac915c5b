/*
 * Compile-only stand-in for the statements of the purchase flow that ComprasFlujoController's
 * helpers run (ComprasFlujoSql). Its contents are not in the source: every member answers "", so
 * those queries do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class ComprasFlujoSql
{
    internal static string PrecioObservadoProducto => "";
    internal static string PrecioMatrizOrigen => "";
    internal static string ClavesProveedorPorOrigen => "";
    internal static string RegistrarCfdiLedger => "";
    internal static string CrearDocumentoCfd => "";
    internal static string OcDeDocumento => "";
    internal static string SolicitudesListar => "";
    internal static string SolicitudComprobanteSat => "";
    internal static string SolicitudCotizador => "";
    internal static string AvisosRecientes => "";
    internal static string UltimasCompras => "";
    internal static string OcMarcarEnviada => "";
    internal static string OcProveedorReferencia => "";
    internal static string BuscarFlujo => "";
}
