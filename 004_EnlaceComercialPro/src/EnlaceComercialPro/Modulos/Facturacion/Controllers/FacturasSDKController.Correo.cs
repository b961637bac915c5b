/*
 * What the e-mail action of the EnviarEmailFactura piece calls and no piece defines, written from those calls and joined to
 * FacturasEmailDatos (the invoice, the CFDI folders and the send audit row), whose statements are
 * not in the source.
 */
using System.Data;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Facturacion.Datos;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        private static Task<dynamic?> ObtenerDocumentoAsync(IDbConnection conn, long docId) => FacturasEmailDatos.FacturaAsync(conn, docId);

        private static Task<IEnumerable<string>> ObtenerCarpetasPdfAsync(IDbConnection conn) => FacturasEmailDatos.CarpetasCfdiAsync(conn);
    }

    internal static class EmailLogHelper
    {
        public static Task RegistrarLogAsync(IDbConnection conn, long docId, string destinatario, string usuario, string origen, bool conOrdenCompra) =>
            FacturasEmailDatos.RegistrarEnvioAsync(conn, docId, destinatario, usuario, origen, conOrdenCompra);
    }

    internal static class UsuarioClaimsExtensions
    {
        /// <summary>Id del usuario (claim UsuarioId); null si no lo trae o no es número.</summary>
        public static long? GetUsuarioId(this ClaimsPrincipal user) =>
            long.TryParse(user?.FindFirst("UsuarioId")?.Value, out var id) ? id : null;
    }
}
