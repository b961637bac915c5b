/*
 * Loads one incoming purchase order by id on a single open SQL connection shared by every helper,
 * and returns null only when the header lookup finds nothing. Steps run in a fixed order: mark it
 * read, load the header, then its lines, then cost, invoice-data and tax enrichment, the activity
 * log, any commercial closure, and finally linked invoices and per-line balances. Every step
 * except the header, lines and activity log is wrapped so that a failure only logs a warning, and
 * a partly filled detail is still returned.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        public async Task<BuzonEntradaDetalle?> ObtenerEntradaDetalleCompletaAsync(int idEntrante)
        {
            // One connection is opened here and passed to every helper, so all of them run against
            // the same open session.
            await using var conexion = new SqlConnection(_conexionBdVisor.GetConexionIBC());

            await conexion.OpenAsync();

            // A failure to mark the order as read is logged and swallowed, so reading the detail
            // never depends on that write succeeding.
            try
            {
                await MarcarOcLeidoHistoricoAsync(conexion, idEntrante);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo marcar como leída la OC histórica {EntranteId}.", idEntrante);
            }

            var detalle = await ObtenerEntradaDetalleAsync(conexion, idEntrante);
            if (detalle is null)
            {
                return null;
            }

            var lineas = await ObtenerLineasOcAsync(conexion, idEntrante);
            detalle.Lineas = lineas.ToList();
            // Renglones is derived from the loaded lines, so it always equals Lineas.Count; for
            // example, three lines give 3.
            detalle.Renglones = detalle.Lineas.Count;

            // State names are compared case-insensitively, so "convertido" and "AUTOCONVERTIDO"
            // also take this path.
            if (string.Equals(detalle.Estado, "Convertido", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(detalle.Estado, "AutoConvertido", StringComparison.OrdinalIgnoreCase))
            {
                if (detalle.BusinessEntityID.HasValue)
                {
                    await RellenarCostosUnitariosDesdeProductoAsync(conexion, detalle.BusinessEntityID.Value, detalle.Lineas, detalle.IvaPorcentaje);
                }
            }

            // If anything in this block throws, later assignments are skipped, for example
            // Impuestos or ImpuestoSugeridoId, and the detail keeps whatever was set before the
            // failure.
            if (detalle.BusinessEntityID.HasValue)
            {
                try
                {
                    if (string.Equals(detalle.Estado, "Convertido", StringComparison.OrdinalIgnoreCase) ||
                        string.Equals(detalle.Estado, "AutoConvertido", StringComparison.OrdinalIgnoreCase))
                    {
                        detalle.Cfdi = await CargarCfdiImportadoAsync(
                            conexion,
                            detalle.BusinessEntityID.Value);

                        detalle.Impuestos = await CargarImpuestosSeleccionadosAsync(
                            conexion,
                            detalle.IvaPorcentaje);

                        (detalle.ImpuestoSugeridoId, detalle.ImpuestoOrigen) =
                            await CargarImpuestoAplicadoOrigenAsync(
                                conexion,
                                detalle.BusinessEntityID.Value,
                                detalle.Impuestos);
                    }

                    // This runs for every state, not only converted ones, whenever a
                    // BusinessEntityID exists, and it passes IdFacturaGenerada along with the
                    // lines.
                    await ActualizarCostosUnitariosDesdeOcGuardadaAsync(
                        conexion,
                        detalle.BusinessEntityID.Value,
                        detalle.Lineas,
                        detalle.IdFacturaGenerada);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(
                        ex,
                        "No se pudieron sincronizar los costos unitarios de la OC {EntranteId}.",
                        idEntrante);
                }
            }

            // This call is not wrapped, so an exception here propagates to the caller instead of
            // being logged.
            detalle.Bitacora = await CargarBitacoraAsync(conexion, idEntrante);

            try
            {
                // The closure fields are read only after the existence check passes; otherwise
                // they keep their defaults.
                if (await TablaBuzonCierresOcExisteAsync(conexion))
                {
                    (detalle.SaldoCerrado, detalle.CierreMotivo, detalle.CierrePor, detalle.CierreEn) =
                        await CargarCierreOcAsync(conexion, idEntrante);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo cargar el cierre comercial de OC {EntranteId}.", idEntrante);
            }

            try
            {
                detalle.Facturas = await ObtenerFacturasPorOrdenesAsync(conexion, new[] { idEntrante });
                detalle.Seguimiento = BuzonOCMappers.ConstruirSeguimiento(detalle.Facturas);

                var saldosLinea = await ObtenerSaldosPorLineasOcAsync(conexion, idEntrante);
                // ToDictionary throws on a repeated Linea value, and the catch below handles it,
                // leaving every line's balance fields unset.
                var saldosPorLinea = saldosLinea.ToDictionary(s => s.Linea);
                foreach (var linea in detalle.Lineas)
                {
                    if (saldosPorLinea.TryGetValue(linea.Linea, out var saldo))
                    {
                        linea.CantidadFacturada = saldo.Facturada;
                        linea.Saldo = saldo.Saldo;
                    }
                    else
                    {
                        // A line with no balance row counts as wholly unbilled; for example,
                        // Cantidad 10 gives Saldo 10, and CantidadFacturada is not touched.
                        linea.Saldo = linea.Cantidad;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo cargar el seguimiento de facturas de OC {EntranteId}.", idEntrante);
            }

            return detalle;
        }
    }
}
