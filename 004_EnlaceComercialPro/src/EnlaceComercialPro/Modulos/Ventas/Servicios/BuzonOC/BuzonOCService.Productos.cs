/*
 * Links order lines that have no product to catalog products, in three passes. The first pass uses
 * the customer's SKUs, by code and then by description. The second uses products already saved for
 * the same description in this offer. The last is an approximate catalog search. Every pass
 * filters on a missing ProductID, so lines that are already resolved, or were matched by an
 * earlier pass, are never overwritten.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services.Extracto;
using EnlaceComercialPro.Services.Productos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

// ============================================================
// BuzonOCService - parcial: Productos.
//
// Match de lineas contra el catalogo (Producto): operador y
// SKU del cliente. Las lineas con producto ya resuelto se
// respetan tal cual.
// ============================================================
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        private static async Task<List<SkuCliente>> SkusClienteAsync(
            SqlConnection c, long customerId, SqlTransaction? tx = null)
        {
            return (await RepoBuzonOC.SkusClienteAsync(c, customerId, tx)).ToList();
        }

        // Primero el SKU del cliente; luego, para las lineas que
        // queden, aproximacion sobre el catalogo con una sola
        // busqueda por descripcion distinta.
        private async Task AsignarSugerenciasAsync(
            SqlConnection c, int beid, List<BuzonLineaDetalle> lineas, decimal? ivaPct)
        {
            await AsignarSkusClienteAsync(c, beid, lineas);

            // Results are keyed by the normalized description, ignoring case, so repeated
            // descriptions trigger one search. For example, three lines that normalize to the same
            // text cost one catalog query. Null results are cached as well, so a description with
            // no match or a failed search is not retried.
            var cache = new Dictionary<string, ProductoSugerido?>(StringComparer.OrdinalIgnoreCase);
            foreach (var l in lineas.Where(l => !l.ProductID.HasValue))
            {
                string norm = EnviosExtracto.Normalizar(l.Descripcion);
                // A description that normalizes to empty is neither searched nor cached.
                if (norm.Length == 0) continue;
                if (!cache.TryGetValue(norm, out var sug))
                {
                    try
                    {
                        var buscar = await ProductoService.BuscarConAliasOperadorAsync(c, norm, null, true);
                        sug = MapearCandidatoSugerido(norm, null, buscar, ivaPct, Normalizar);
                    }
                    catch (Exception ex)
                    {
                        // A failing search is logged and treated as no match, so that line stays
                        // unresolved and the remaining lines are still processed.
                        _logger.LogError(ex, "BuzonOC: sugeridor de producto con el catalogo (Producto)");
                        sug = null;
                    }
                    cache[norm] = sug;
                }
                if (sug == null) continue;
                l.ProductID = (int)sug.ProductID;
                l.ProductoClave = sug.Clave;
                l.ProductoNombre = sug.Nombre;
                l.Sugerido = true;
                // Only this pass marks a line as approximate and sets a confidence value; SKU
                // matches leave both untouched.
                l.Aproximado = true;
                l.Confianza = sug.Confianza;
                l.SugeridoPor = "Catálogo (descripción aproximada)";
            }
        }

        // SKU del cliente de la oferta, por codigo o por
        // descripcion; despues, los productos ya guardados para
        // la misma descripcion en esta oferta.
        private async Task AsignarSkusClienteAsync(
            SqlConnection c, int beid, List<BuzonLineaDetalle> lineas)
        {
            // This is a snapshot of the unresolved lines taken before the SKU pass.
            var pendientes = lineas.Where(l => !l.ProductID.HasValue).ToList();
            if (pendientes.Count == 0) return;

            // Without a customer for the offer, the SKU pass is skipped, but the saved-mapping
            // lookup below still runs.
            long? custId = await CustomerIdDeOfertaAsync(c, beid, null);
            if (custId != null)
            {
                var skus = await SkusClienteAsync(c, custId.Value, null);
                foreach (var l in pendientes)
                {
                    var cod = (l.CodigoCliente ?? "").Trim();
                    // Codes are compared trimmed and case-insensitively, and the first SKU in list
                    // order wins.
                    var m = cod.Length > 0
                        ? skus.FirstOrDefault(x => (x.CustomerKey ?? "").Trim()
                            .Equals(cod, StringComparison.OrdinalIgnoreCase))
                        : null;
                    string via = "SKU del cliente (código)";
                    if (m == null)
                    {
                        // The fallback matches when the SKU's normalized description contains the
                        // line's normalized description, so a short description can match a longer
                        // SKU text. The first SKU in list order wins.
                        var patron = EnviosExtracto.Normalizar(l.Descripcion);
                        m = patron.Length > 0
                            ? skus.FirstOrDefault(x => EnviosExtracto.Normalizar(x.Description)
                                .Contains(patron))
                            : null;
                        via = "SKU del cliente (descripción)";
                    }
                    if (m == null) continue;
                    l.ProductID = (int)m.ProductID;
                    l.ProductoClave = m.ProductKey;
                    l.ProductoNombre = m.ProductName;
                    l.Sugerido = true;
                    l.SugeridoPor = via;
                }
            }

            // The unresolved lines are recomputed here so that lines just matched by SKU are left
            // out. Only distinct, non-empty descriptions are sent to the repository.
            var desc = lineas.Where(l => !l.ProductID.HasValue)
                .Select(l => EnviosExtracto.Normalizar(l.Descripcion))
                .Where(p => p.Length > 0).Distinct().ToArray();
            if (desc.Length == 0) return;
            // Each returned tuple holds the description as the key, followed by the product ID,
            // key and name, which are applied in that order below.
            var guardados = (await RepoBuzonOC.SkusClientePorOfertaAsync(c, beid, desc))
                .ToDictionary(x => x.Item1, StringComparer.OrdinalIgnoreCase);
            foreach (var l in lineas.Where(l => !l.ProductID.HasValue))
            {
                var p = EnviosExtracto.Normalizar(l.Descripcion);
                if (!guardados.TryGetValue(p, out var g)) continue;
                l.ProductID = g.Item2;
                l.ProductoClave = g.Item3;
                l.ProductoNombre = g.Item4;
                l.Sugerido = true;
                l.SugeridoPor = "SKU del cliente (guardado en la OC)";
            }
        }
    }
}
