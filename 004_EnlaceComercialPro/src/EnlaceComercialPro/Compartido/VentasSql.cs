/*
 * Compile-only stand-in for the statement table VentasSql, with the members the Compras data
 * classes read (ComprasXmlArchivo, ComprasXmlPagoNota, ComprasPortal). Its contents are not in the
 * source: every member answers "", so those statements do not run here. Ventas' PedidosController.ActualizarEstatus.cs
 * calls methods of the same class; they are not written here (partial, for that module).
 */
namespace EnlaceComercialPro.Modulos;

internal static partial class VentasSql
{
    internal static class ComprasPortal
    {
        internal static string ActualizarCuentaConPassword => "";
        internal static string ActualizarCuentaSinPassword => "";
        internal static string CambiarActivoCuenta => "";
        internal static string CrearCuenta => "";
        internal static string CuentaDeEmpresa => "";
        internal static string ExigirCambioPassword => "";
        internal static string IdCuentaDeEmpresa => "";
        internal static string IdPorUsuario => "";
        internal static string MapearEmpresa => "";
        internal static string ProveedorPorRfc => "";
        internal static string UsuarioOcupado => "";
    }

    internal static class ComprasXmlArchivo
    {
        internal static string ArchivoDatos => "";
        internal static string FacturaRelacionada => "";
        internal static string FacturasDelPago => "";
        internal static string GuardarXml => "";
        internal static string LigadoAOtro => "";
        internal static string LigadoAOtroEnCampo => "";
        internal static string LigarCfdi => "";
        internal static string NombreArchivo => "";
        internal static string Nota => "";
        internal static string ProveedorDelPago => "";
        internal static string RfcEmpresa => "";
        internal static string RutaCfdiLorlerel => "";
        internal static string RutaXmlFisica => "";
        internal static string XmlGuardado => "";
    }

    internal static class ComprasXmlPagoNota
    {
        internal static string UuidLigadoAOtro => "";
        internal static string UuidsDeFacturas => "";
    }
}
