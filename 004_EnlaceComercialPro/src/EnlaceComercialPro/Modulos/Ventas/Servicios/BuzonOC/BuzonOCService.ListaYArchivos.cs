/*
 * Builds the purchase-order mailbox view over one opened connection per call. Listing first makes
 * the mailbox tables if needed, reads the entries, then adds each open entry's latest invoice
 * follow-up in one bulk query. File requests open their own connection and pass through to
 * internal readers. For order lines, the most recent historical price and the agreed price are
 * looked up per distinct product and copied onto matching lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        public async Task<IEnumerable<BuzonEntradaResumen>> ObtenerListaAsync(string? estado)
        {
            await using var cn = _db.GetConexionZALSAZO();
            await cn.OpenAsync();

            // A failure here is only logged, and the listing still goes ahead.
            try { await CrearTablasSiNoExistenAsync(cn); } catch (Exception ex) { _logger.LogError(ex, $"{LOG_PLT}error inesperado: tablas/columnas best-effort en Buzón"); }

            var entradas = (await ObtenerListaInternoAsync(cn, estado)).ToList();

            try
            {
                // Cancelled and finalized entries are left out of the lookup. Rows are grouped per
                // entry: DocumentId is the group's highest, while Folio and Serie come from the
                // group's first row.
                var seguimientos = (await ObtenerSeguimientosBulkAsync(cn, entradas
                        .Where(x => !x.Estado.Equals("Cancelado", StringComparison.OrdinalIgnoreCase)
                                 && !x.Estado.Equals("Finalizado", StringComparison.OrdinalIgnoreCase))
                        .Select(x => x.IdEntrante)))
                    .GroupBy(f => f.IdEntrante)
                    .ToDictionary(g => g.Key, g => new BuzonSeguimientoResumen
                    {
                        DocumentId = g.Max(f => f.DocumentId),
                        Folio = g.First().FolioFactura,
                        Serie = g.First().Serie
                    });

                // Entries with no follow-up row keep whatever Seguimiento they already had.
                foreach (var e in entradas)
                    if (seguimientos.TryGetValue(e.IdEntrante, out var s))
                        e.Seguimiento = s;
            }
            catch (Exception ex)
            {
                // Any failure in the bulk step still returns the full list, only without
                // follow-ups.
                _logger.LogWarning(ex, $"{LOG_PLT}bulk seguimiento SAE falló — el buzón seguirá con NO EXISTE");
            }

            return entradas;
        }

        public async Task<(byte[] contenido, string nombreArchivo)> ObtenerArchivoAsync(int idEntrante)
        {
            await using var cn = _db.GetConexionZALSAZO();
            await cn.OpenAsync();
            // The connection is disposed when this method returns.
            return await ObtenerArchivoInternoAsync(cn, idEntrante);
        }

        public async Task<(byte[] contenido, string nombreArchivo)> ObtenerArchivoDocumentoAsync(int idEntrante, long documentId)
        {
            await using var cn = _db.GetConexionZALSAZO();
            await cn.OpenAsync();
            return await ObtenerArchivoDocumentoInternoAsync(cn, idEntrante, documentId);
        }

        /// <summary>
        /// Expects cn already open. excluirDoc only reaches the historical-price lookup.
        /// </summary>
        private static async Task AsignarPreciosPactadosAsync(List<BuzonLineaDetalle> lineas, SqlConnection cn, int companyId, long? excluirDoc)
        {
            // Solo mapeamos líneas con producto identificado.
            var productIds = lineas
                .Where(l => l.ProductID != null)
                .Select(l => (long)l.ProductID!.Value)
                .Distinct()
                .ToArray();
            // With no identified products, neither price query runs.
            if (productIds.Length == 0) return;

            // Lines with ProductID 7, 7 and 9 give ids [7, 9], so each product is queried once. A
            // ProductID repeated in the result would make ToDictionary throw.
            var ultimosPrecios = (await ObtenerUltimoPrecioHistoricoPorProductoAsync(
                cn,
                companyId,
                productIds,
                excluirDoc)).ToDictionary(p => p.ProductID);

            foreach (var l in lineas)
            {
                if (l.ProductID != null && ultimosPrecios.TryGetValue(l.ProductID.Value, out var ult))
                {
                    l.UltimoPrecio      = ult.Precio;
                    l.UltimoPrecioFolio = ult.Folio;
                    l.UltimoPrecioFecha = ult.FechaDoc;
                }
            }

            // A line whose product has no agreed price keeps its current PrecioPactado.
            var precios = (await ObtenerPreciosPactadosVigentesAsync(cn, companyId, productIds)).ToDictionary(p => p.ProductID, p => p.Precio);
            foreach (var l in lineas)
            {
                if (l.ProductID != null && precios.TryGetValue(l.ProductID.Value, out var p))
                    l.PrecioPactado = p;
            }
        }
    }
}
