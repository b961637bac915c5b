/*
 * Picks the tax type for an offer from the options that fit the order's VAT rate. A positive user
 * choice is checked against those options, and a zero or negative choice gives zero tax. Otherwise
 * the repository suggests one of those options. The balance helper first asks whether an order
 * with stock is open, then passes that flag into the balance lookup.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services.Extracto;
using Microsoft.Data.SqlClient;

// ============================================================
// BuzonOCService - parcial: Impuestos.
//
// Si el usuario eligio un impuesto, se valida contra las
// opciones de la OC; si no, se usa el sugerido para la oferta.
// ============================================================
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        public static async Task<(int TaxTypeID, string Nombre, string Fuente)> SugerirImpuestoAsync(
            SqlConnection c, int beid, int? elegido = null, decimal? ivaOc = null)
        {
            var cat = await RepoBuzonOC.ListarOpcionesImpuestoAsync(c, ivaOc);
            // Only a positive ID counts as a choice. If the ID is not among the options, the
            // result is zero with an empty name, and the message goes in the third slot instead of
            // the name.
            if (elegido.HasValue && elegido.Value > 0)
            {
                var ele = cat.FirstOrDefault(o => o.TaxTypeID == elegido.Value);
                return ele == null
                    ? (0, "", "La opción no es de esta oferta.")
                    : (ele.TaxTypeID, ele.Nombre, null);
            }
            // A choice of zero or less means the user picked no tax, so no suggestion is sought.
            if (elegido.HasValue) return (0, "El impuesto de esta OC (cero).", null);

            var (sug, tipo) = await RepoBuzonOC.SugerirImpuestoAsync(c, beid, cat);
            if (sug.HasValue)
                return (sug.Value, cat.First(o => o.TaxTypeID == sug.Value).Nombre + " — " + tipo,
                    null);
            return (0, "El impuesto de esta OC (cero).", null);
        }

        private static async Task<List<BuzonSaldoLinea>> SaldoCompatibleAsync(
            SqlConnection c, int idEntrante, SqlTransaction? tx = null)
        {
            // The repository reports the open-order flag, and it becomes the search argument of
            // the balance query.
            var buscar = await OCConStockAbiertaAsync(c, tx);
            return (await RepoBuzonOC.ListarSaldoCompatibleAsync(c, idEntrante, buscar, tx)).ToList();
        }

        private static async Task<bool> OCConStockAbiertaAsync(SqlConnection c, SqlTransaction? tx = null)
        {
            return await RepoBuzonOC.TieneOCConStockAsync(c, tx);
        }
    }
}
