/*
 * Holds the inventory repository's lookup helpers and the step that turns stock-count differences
 * into an adjustment document. Each lookup opens its own connection from _connIBC and runs one SQL
 * constant through Dapper. A missing row becomes a neutral value: depot 0, trigger (false, false)
 * or cost 0. EjecutarAjusteConBitacoraAsync builds a request from the preview items and hands it
 * to a send delegate supplied by the caller. It then logs the success or failure on the caller's
 * connection and turns any failure into an InventarioNegocioException.
 */
using Dapper;
using SynoBex.Modulos.Inventarios.Datos;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        // ── Utilerías ──

        private async Task<int> ObtenerDepotIdPorSucursalAsync(int sucursalId)
        {
            using var connIBC = new SqlConnection(_connIBC);
            // A branch with no matching depot yields null, which becomes 0, so callers get 0
            // rather than an exception.
            return await connIBC.QueryFirstOrDefaultAsync<int?>(SQL_DEPOT_POR_SUCURSAL, new { sucursalId }) ?? 0;
        }

        /// <summary>
        /// Indica si el trigger de TomasCabecera está instalado en IBS y si está habilitado.
        /// </summary>
        public async Task<bool> IsTriggerEnabledAsync()
            => (await IsTriggerInstalledAndEnabledDetailAsync()).Enabled;

        /// <summary>
        /// Versión detallada: devuelve si está instalado y si está habilitado por separado.
        /// Así el panel puede diferenciar "no instalado" vs "instalado pero DISABLED".
        /// </summary>
        public async Task<(bool Installed, bool Enabled)> IsTriggerInstalledAndEnabledDetailAsync()
        {
            using var connIBC = new SqlConnection(_connIBC);
            var row = await connIBC.QueryFirstOrDefaultAsync<TriggerEstadoRow?>(SQL_TRIGGER_STATE);
            if (row == null) return (false, false);
            // Installed and Enabled arrive as integer flags, and only the value 1 counts as true.
            // When no row comes back at all, the result is (false, false).
            return (row.Installed == 1, row.Enabled == 1);
        }

        /// <summary>
        /// Returns the scalar only when it is non-blank text that parses as a non-negative number
        /// under the invariant culture. For example, " 12.50 " becomes 12.50m, while "-3" or "abc"
        /// fall through to 0m. A query that throws also ends at 0m.
        /// </summary>
        private static async Task<decimal> ObtenerCostoPromedioAsync(SqlConnection db, IDbTransaction? tran)
        {
            try
            {
                var value = await db.ExecuteScalarAsync<string?>(
                    SQL_COSTO_PROMEDIO,
                    new { c = "" },
                    tran);

                if (!string.IsNullOrWhiteSpace(value) &&
                    decimal.TryParse(value.Trim(),
                        System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture,
                        out var costo) &&
                    costo >= 0)
                {
                    return costo;
                }
            }
            catch { }

            return 0m;
        }

        private async Task<AjusteBridgeResult> EjecutarAjusteConBitacoraAsync(
            SqlConnection lockDb,
            string tipo,
            string titulo,
            AplicarInventarioParams p,
            int depotId,
            int tomaId,
            List<PreviewAjusteItem> items,
            decimal valor,
            Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviar,
            AjusteBridgeResult? previoOk = null)
        {
            AjusteBridgeResult respuesta;
            // Each difference is rounded to four decimals, so 2.123456 becomes 2.1235. A missing
            // Motivo becomes empty text and a missing Usuario becomes "Sistema".
            var request = new AjusteBridgeRequest
            {
                DepotId = depotId,
                Tipo = tipo,
                Titulo = titulo,
                Motivo = p.Motivo ?? "",
                Usuario = p.Usuario ?? "Sistema",
                ReferenciaTomaId = tomaId,
                Items = items.Select(i => new AjusteBridgeItem
                {
                    ProductId = i.ProductId,
                    Cantidad = Math.Round(i.Diferencia, 4)
                }).ToList()
            };

            try
            {
                // A null reply from the delegate is treated as a failure with its own message, so
                // respuesta is always set for the code below.
                respuesta = await enviar(request) ?? new AjusteBridgeResult
                {
                    Success = false,
                    Mensaje = "El HelperEscritura no devolvió respuesta."
                };
            }
            catch (Exception ex) when (ex is not InventarioNegocioException)
            {
                // Business exceptions pass through the filter unchanged. Every other exception
                // becomes a failed result, so it still gets a FAIL log entry.
                respuesta = new AjusteBridgeResult
                {
                    Success = false,
                    Mensaje = "No se pudo comunicar con HelperEscritura (18101)."
                };
            }

            // Any tipo other than ENTRADA, compared case-insensitively, is logged under the
            // SALIDA_HE prefix.
            var tipoDoc = tipo.Equals("ENTRADA", StringComparison.OrdinalIgnoreCase) ? "ENTRADA_HE" : "SALIDA_HE";
            // Success alone is not enough: a DocumentId of 0 or less is handled as a failure.
            if (respuesta.Success && respuesta.DocumentId > 0)
            {
                try
                {
                    // Logs the service's CostoTotal when it is present, otherwise the caller's
                    // valor. A null transaction is passed, so the entry does not join any caller
                    // transaction.
                    await RegistrarBitacoraAjusteAsync(
                        lockDb, null, $"{tipoDoc}_OK", p.Usuario, depotId, tomaId,
                        respuesta.DocumentId, respuesta.Folio, respuesta.CostoTotal ?? valor, items.Count,
                        p.Motivo, $"Ajuste HE aplicado. Tipo={tipo};");
                }
                catch { /* No bloquear */ }

                return respuesta;
            }

            try
            {
                // The FAIL entry is written before either exception is thrown, so the attempt is
                // recorded even though the method then stops.
                await RegistrarBitacoraAjusteAsync(
                    lockDb, null, $"{tipoDoc}_FAIL", p.Usuario, depotId, tomaId,
                    null, null, valor, items.Count, p.Motivo,
                    respuesta.Mensaje ?? "(sin mensaje del HelperEscritura)");
            }
            catch { /* No bloquear */ }

            var motivoFallo = string.IsNullOrWhiteSpace(respuesta.Mensaje)
                ? "(sin mensaje del HelperEscritura)"
                : respuesta.Mensaje;

            // previoOk marks a compensating call made after an earlier document succeeded. The
            // message then names that earlier folio, so the user knows one document already
            // exists.
            if (previoOk != null)
            {
                throw new InventarioNegocioException(
                    $"El documento IBS previo ({previoOk.Folio}) sí se generó, pero el documento compensatorio falló ({motivoFallo}).",
                    false, "", null);
            }

            throw new InventarioNegocioException(
                $"No se generó documento IBS de {tipo}. HelperEscritura respondió: {motivoFallo}.",
                false, "", null);
        }

        private async Task RegistrarBitacoraAjusteAsync(
            SqlConnection db,
            IDbTransaction? tran,
            string accion,
            string? usuario,
            int depotId,
            int tomaId,
            long? documentoId,
            string? folio,
            decimal? costoTotal,
            int? itemsCount,
            string? motivo,
            string? detalle)
        {
            // Stores the user (defaulting to "Sistema"), the action, the current IP and the detail
            // text. The tran argument lets the entry join a caller's transaction when one is
            // given.
            await db.ExecuteAsync(SQL_BITACORA_INSERT, new
            {
                usuario = usuario ?? "Sistema",
                accion,
                ip = ObtenerIPActual(),
                detalle
            }, tran);
        }
    }
}
