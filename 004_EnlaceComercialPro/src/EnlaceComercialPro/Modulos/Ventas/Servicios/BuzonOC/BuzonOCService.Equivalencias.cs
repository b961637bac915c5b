/*
 * Records which product a customer's line means, inside the caller's transaction. Lines are
 * matched by the normalized customer code or, when there is no code, by the description pattern.
 * An existing equivalence is updated and a new one is created otherwise.
 */
using System.Data.SqlTypes;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;
using Scriban;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private async Task UpsertEquivalenciaPorNombreAsync(
            SqlConnection c,
            SqlTransaction tx,
            long customerId,
            string? codigoCliente,
            string descripcion,
            int productId)
        {
            var sku = NormalizarSku(codigoCliente);
            var patron = TruncarPatron(descripcion);

            // With neither a code nor a pattern there is nothing to match on, so nothing is
            // written.
            if (sku is null && patron.Length == 0) return;

            // The stored pattern is capped at 200 characters, while matching below uses the full
            // pattern.
            string? patronOC = patron.Length > 200 ? patron.Substring(0, 200) : patron;

            // A code takes priority. Without one, the customer's pattern equivalences are scanned
            // and the first active match wins.
            long? equivalenceId =
                sku is not null
                    ? await LeerEquivalenciaPorSkuAsync(c, tx, customerId, sku)
                    : (await LeerEquivalenciasPatronAsync(c, tx, customerId))
                        .Where(x => EsPatronDescripcionActivo(x.Nombre, patron))
                        .Select(x => (long?)x.EquivalenceId)
                        .FirstOrDefault();

            if (equivalenceId.HasValue)
            {
                await ActualizarPatronEquivalenciaAsync(
                    c,
                    tx,
                    productId,
                    patronOC,
                    equivalenceId.Value
                );
            }
            else
            {
                await CrearEquivalenciaPatronAsync(c, tx, productId, customerId, sku, patronOC);
            }
        }
    }
}
