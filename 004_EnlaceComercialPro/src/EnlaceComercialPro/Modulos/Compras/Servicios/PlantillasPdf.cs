/*
 * Where the purchase-order document finds its HTML template (caller: OrdenCompraPdfService). No
 * per-order template setting is in the source, so the template is the file the program's other
 * document templates use the same way (FinanzasController: Plantillas/FacturaCfdi.html):
 * Plantillas/OrdenCompra.html under the application directory, then under the working directory.
 * None found: null, and the caller keeps its basic page. Written from its caller.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios
{
    internal static class PlantillasPdf
    {
        internal const string ArchivoOrdenCompra = "OrdenCompra.html";

        public static Task<string?> ResolverRutaOrdenCompraAsync(SqlConnection db, long ocId)
        {
            foreach (var baseDir in new[] { AppContext.BaseDirectory, Directory.GetCurrentDirectory() })
            {
                string ruta = Path.Combine(baseDir, "Plantillas", ArchivoOrdenCompra);
                if (File.Exists(ruta)) return Task.FromResult<string?>(ruta);
            }
            return Task.FromResult<string?>(null);
        }
    }
}
