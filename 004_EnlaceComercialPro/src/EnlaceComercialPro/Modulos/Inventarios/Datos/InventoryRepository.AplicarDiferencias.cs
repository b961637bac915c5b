/*
 * Settles a finished stock count for the warehouse mapped to one branch and closes the count. It
 * takes a session-level application lock on the warehouse, finds the newest open count and builds
 * a preview of its differences. The preview is checked against a value threshold and against
 * adjustments already recorded, and the count is flagged as being applied. Positive and negative
 * differences are then sent as separate adjustments through the caller-supplied delegate. One
 * transaction then closes the count with notes, a log entry and an audit record. The finally block
 * always undoes the flag and the lock if they were taken, whether the run succeeds or fails.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        public async Task<ResultadoAplicarInventario> AplicarDiferenciasInventarioAsync(
            AplicarInventarioParams p, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste)
        {
            if (p == null) throw new ArgumentNullException(nameof(p));
            if (enviarAjuste == null) throw new ArgumentNullException(nameof(enviarAjuste));

            // Table setup runs before this method opens its own connection, so every query below
            // can assume the inventory tables exist.
            await AsegurarTablasInventarioAsync();
            using var conn = new SqlConnection(_connIBC);
            await conn.OpenAsync();

            int? depot = await conn.QueryFirstOrDefaultAsync<int?>(
                "SELECT TOP 1 DepotID FROM dbo.INV_SucursalDepot WHERE SucursalID = @s",
                new { s = p.SucursalId });
            // A missing mapping and a non-positive DepotID are both rejected, so every later query
            // works on a real warehouse id.
            if (!depot.HasValue || depot.Value <= 0)
                throw new InventarioNegocioException("No se pudo determinar el almacén de la sucursal.", false, null, null);
            int depotId = depot.Value;
            string candado = NombreCandadoAplicacion(depotId);
            // These flags record which side effects actually happened, so the finally block undoes
            // only those.
            bool lockTomado = false, tomaMarcada = false;
            try
            {
                // Candado de aplicación por almacén (a nivel sesión): evita dos aplicaciones simultáneas.
                int n = await conn.ExecuteScalarAsync<int>(
                    @"DECLARE @r int;
                      EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0;
                      SELECT @r;",
                    new { res = candado });
                if (n < 0) throw new InventarioNegocioException("Ya se está aplicando un inventario en este almacén.", false, null, null);
                lockTomado = true;

                // When several counts are open, the one with the highest TomaId is used.
                int? tomaActiva = await conn.ExecuteScalarAsync<int?>(
                    "SELECT TOP 1 TomaId FROM dbo.INV_Toma WHERE DepotID = @DepotID AND Estatus = 'ABIERTA' ORDER BY TomaId DESC",
                    new { DepotID = depotId });
                if (!tomaActiva.HasValue || tomaActiva.Value <= 0)
                    throw new InventarioNegocioException("No hay una toma activa.", false, null, null);
                // A caller that passes an expected id gets a check that the client still sees the
                // current count. Passing 0 or less skips this check.
                if (p.DocumentIdEsperado > 0 && p.DocumentIdEsperado != tomaActiva.Value)
                    throw new InventarioNegocioException("El estado del servidor cambió. Reescanean y reintenten.", false, null, null);
                int tomaId = tomaActiva.Value;

                PreviewAjusteInventario preview = await ConstruirPreviewAjusteAsync(conn, null, tomaId, depotId);
                if (preview.Items.Count == 0)
                    throw new InventarioNegocioException("La toma no tiene partidas para aplicar.", false, null, null);
                // A caller without authorization rights is stopped as soon as the preview itself
                // is flagged as needing authorization.
                if (preview.RequiereAutorizacion && !p.PuedeAutorizarSobreUmbral)
                    throw new InventarioNegocioException(
                        $"El valor de las diferencias ({preview.ValorAbsoluto:N2}) supera el umbral permitido ({preview.Umbral:N2}). Se requiere autorización.",
                        false, "REQUIERE_AUTORIZACION", null);

                // For unauthorized callers the threshold also covers the total of earlier
                // applications of the same count. For example, with a threshold of 10,000, 6,000
                // already applied and 5,000 now, the total of 11,000 is rejected.
                if (!p.PuedeAutorizarSobreUmbral && preview.ValorAbsoluto > decimal.Zero)
                {
                    decimal yaAplicado = (await conn.ExecuteScalarAsync<decimal?>(
                        "SELECT SUM(ValorAbsoluto) FROM dbo.INV_TomaAplicacion WHERE DepotID = @d AND TomaId = @t",
                        new { d = depotId, t = tomaId })).GetValueOrDefault();
                    if (yaAplicado + preview.ValorAbsoluto > preview.Umbral)
                        throw new InventarioNegocioException(
                            $"Lo ya aplicado ({yaAplicado:N2}) más las diferencias actuales ({preview.ValorAbsoluto:N2}) supera el umbral permitido ({preview.Umbral:N2}). Se requiere autorización.",
                            false, "REQUIERE_AUTORIZACION", null);
                }

                // Items with a zero difference fall in neither list and are counted as unchanged.
                // For example, 10 items with 3 positive and 2 negative give SinCambio 5.
                List<PreviewAjusteItem> entradas = preview.Items.Where(i => i.Diferencia > decimal.Zero).ToList();
                List<PreviewAjusteItem> salidas = preview.Items.Where(i => i.Diferencia < decimal.Zero).ToList();
                // Both documents of one run share this 14-digit local timestamp in their
                // references.
                string sello = DateTime.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);

                var resultado = new ResultadoAplicarInventario
                {
                    TomaId = tomaId,
                    SinCambio = preview.Items.Count - entradas.Count - salidas.Count,
                    ValorEntradas = preview.ValorEntradas,
                    ValorSalidas = preview.ValorSalidas,
                    ValorNeto = preview.ValorNeto
                };

                if (entradas.Count > 0 || salidas.Count > 0)
                {
                    // Each side is refused only if it has something to post and an adjustment with
                    // that action is already recorded for the count. A side with nothing to post
                    // never blocks the other.
                    HashSet<string> acciones = (await conn.QueryAsync<string>(
                        "SELECT Accion FROM dbo.INV_TomaAplicacion WHERE TomaId = @t",
                        new { t = tomaId })).ToHashSet();
                    if ((entradas.Count > 0 && acciones.Contains("ENTRADA")) || (salidas.Count > 0 && acciones.Contains("SALIDA")))
                        throw new InventarioNegocioException("Las diferencias de esta toma ya fueron aplicadas.", false, null, null);
                }

                if (entradas.Count > 0 || salidas.Count > 0)
                {
                    // The flag expires 15 minutes after the database server's current time and
                    // records who set it. It is set only when there is something to send.
                    await conn.ExecuteAsync(
                        @"UPDATE dbo.INV_Toma
                          SET EnAplicacion = 1, EnAplicacionHasta = DATEADD(MINUTE, @min, GETDATE()), EnAplicacionUsuario = @usuario
                          WHERE DepotID = @depotId AND TomaId = @tomaId",
                        new { depotId, tomaId, min = 15, usuario = Recortar(p.Usuario, 100) });
                    // Set right after the update, so any later failure still clears the flag in
                    // the finally block.
                    tomaMarcada = true;

                    AjusteBridgeResult? entrada = null;
                    if (entradas.Count > 0)
                    {
                        // The surplus adjustment is sent first. Its result is passed to the
                        // shortage call as the last argument.
                        entrada = await EnviarAjusteAsync(conn, enviarAjuste, p, depotId, tomaId, "ENTRADA",
                            string.Concat("INV-ENT-", sello), entradas, preview.ValorEntradas, null);
                        resultado.EntradaDocId = entrada.DocumentId;
                        resultado.EntradaFolio = entrada.Folio ?? "";
                        resultado.CostoTotalEntrada = entrada.CostoTotal;
                    }
                    if (salidas.Count > 0)
                    {
                        AjusteBridgeResult salida = await EnviarAjusteAsync(conn, enviarAjuste, p, depotId, tomaId, "SALIDA",
                            string.Concat("INV-SAL-", sello), salidas, preview.ValorSalidas, entrada);
                        resultado.SalidaDocId = salida.DocumentId;
                        resultado.SalidaFolio = salida.Folio ?? "";
                        resultado.CostoTotalSalida = salida.CostoTotal;
                    }
                }

                // The external adjustments have already been sent by this point. The transaction
                // covers only the local closing writes.
                using var sqlTransaction = conn.BeginTransaction();
                try
                {
                    // UPDLOCK with HOLDLOCK keeps the row locked until commit. A count that was
                    // closed during the external calls makes the whole closing step fail.
                    int? vigente = await conn.ExecuteScalarAsync<int?>(
                        "SELECT TomaId FROM dbo.INV_Toma WITH (UPDLOCK, HOLDLOCK) WHERE TomaId = @t AND DepotID = @DepotID AND Estatus = 'ABIERTA'",
                        new { t = tomaId, DepotID = depotId }, transaction: sqlTransaction);
                    if (!vigente.HasValue)
                        throw new InventarioNegocioException("La toma ya no está activa.", false, null, null);

                    // Recorded applications are grouped per action. For each action this gives the
                    // highest document id, all folios joined with commas, and the number of rows.
                    List<AplicacionTomaRow> aplicaciones = (await conn.QueryAsync<AplicacionTomaRow>(
                        @"SELECT Accion, MAX(DocumentId) AS DocumentId, STRING_AGG(Folio, ', ') AS Folios, COUNT(*) AS Partidas
                          FROM dbo.INV_TomaAplicacion WHERE TomaId = @t GROUP BY Accion",
                        new { t = tomaId }, transaction: sqlTransaction)).ToList();
                    AplicacionTomaRow? apEntrada = aplicaciones.FirstOrDefault(x => string.Equals(x.Accion, "ENTRADA", StringComparison.CurrentCultureIgnoreCase));
                    AplicacionTomaRow? apSalida = aplicaciones.FirstOrDefault(x => string.Equals(x.Accion, "SALIDA", StringComparison.CurrentCultureIgnoreCase));
                    // If this run sent no surplus adjustment, the result reports the one already
                    // recorded for the count.
                    if (resultado.EntradaDocId == 0L && apEntrada != null)
                    {
                        resultado.EntradaDocId = apEntrada.DocumentId.GetValueOrDefault();
                        resultado.EntradaFolio = apEntrada.Folios ?? "";
                    }
                    if (resultado.SalidaDocId == 0L && apSalida != null)
                    {
                        resultado.SalidaDocId = apSalida.DocumentId.GetValueOrDefault();
                        resultado.SalidaFolio = apSalida.Folios ?? "";
                    }
                    // The line count comes from this run when it had lines on that side. Otherwise
                    // it is the number of recorded rows for that action.
                    resultado.TotalEntradas = entradas.Count <= 0 ? (apEntrada?.Partidas).GetValueOrDefault() : entradas.Count;
                    resultado.TotalSalidas = salidas.Count <= 0 ? (apSalida?.Partidas).GetValueOrDefault() : salidas.Count;

                    // The notes record when and by whom the count was applied, each document that
                    // exists, and the reason. The reason and the full text are passed through
                    // Recortar with limits of 300 and 2000.
                    string observaciones = $"[Aplicado {DateTime.Now:yyyy-MM-dd HH:mm} por {Recortar(p.Usuario, 50)}]";
                    if (resultado.EntradaDocId > 0L)
                        observaciones = string.Concat(observaciones,
                            $" Entrada {resultado.EntradaFolio} (doc {resultado.EntradaDocId}, {resultado.TotalEntradas} partidas).");
                    if (resultado.SalidaDocId > 0L)
                        observaciones = string.Concat(observaciones,
                            $" Salida {resultado.SalidaFolio} (doc {resultado.SalidaDocId}, {resultado.TotalSalidas} partidas).");
                    observaciones = string.Concat(observaciones, " Motivo: ", Recortar(p.Motivo, 300));
                    observaciones = Recortar(observaciones, 2000);

                    await conn.ExecuteAsync(
                        "UPDATE dbo.INV_Toma SET Estatus = 'APLICADA', FechaAplicacion = GETDATE(), Observaciones = @c WHERE TomaId = @t",
                        new { c = observaciones, t = tomaId }, transaction: sqlTransaction);
                    // The count lines receive the same notes as the count header.
                    await conn.ExecuteAsync(
                        "UPDATE dbo.INV_TomaConteo SET Observaciones = @c WHERE TomaId = @t",
                        new { c = observaciones, t = tomaId }, transaction: sqlTransaction);

                    // Empty folios are skipped, so a run with only one side gives a single folio
                    // with no stray comma.
                    string folios = string.Join(", ",
                        new[] { resultado.EntradaFolio, resultado.SalidaFolio }.Where(f => !string.IsNullOrEmpty(f)));
                    // The log entry stores the net value and item count, plus a summary that marks
                    // when costs were estimated.
                    await RegistrarBitacoraAsync(conn, sqlTransaction, "APLICAR_DIFERENCIAS", p.Usuario, depotId, tomaId,
                        tomaId, folios, preview.ValorNeto, preview.Items.Count, p.Motivo,
                        $"Entradas: {resultado.TotalEntradas} (doc {resultado.EntradaDocId}, {preview.ValorEntradas:N2}); " +
                        $"Salidas: {resultado.TotalSalidas} (doc {resultado.SalidaDocId}, {preview.ValorSalidas:N2}); " +
                        $"Sin cambio: {resultado.SinCambio}; Valor absoluto: {preview.ValorAbsoluto:N2}; Umbral: {preview.Umbral:N2}" +
                        $"{(preview.CostoEstimado ? " (costo estimado)" : "")}.");

                    await RegistrarAuditoriaAsync(conn, sqlTransaction, p.Usuario, "Inventarios.AplicarDiferencias",
                        $"Toma {tomaId}: entradas {resultado.TotalEntradas} doc {resultado.EntradaDocId} {resultado.EntradaFolio}; " +
                        $"salidas {resultado.TotalSalidas} doc {resultado.SalidaDocId} {resultado.SalidaFolio}; " +
                        $"neto {preview.ValorNeto:N2}; motivo {Recortar(p.Motivo, 300)}");

                    sqlTransaction.Commit();
                }
                catch
                {
                    // Errors raised by the rollback are ignored, so the original exception reaches
                    // the caller.
                    try { sqlTransaction.Rollback(); } catch { }
                    throw;
                }
                return resultado;
            }
            finally
            {
                // The clearing update filters only by DepotID, so it resets the flag on every
                // count of the warehouse. Its errors are ignored so that the lock release still
                // runs.
                if (tomaMarcada)
                {
                    try
                    {
                        await conn.ExecuteAsync(
                            "UPDATE dbo.INV_Toma SET EnAplicacion = 0, EnAplicacionHasta = NULL, EnAplicacionUsuario = NULL WHERE DepotID = @depotId",
                            new { depotId });
                    }
                    catch { }
                }
                // The release uses the same resource name and the Session owner used when the lock
                // was taken. It runs only when sp_getapplock granted the lock.
                if (lockTomado)
                {
                    try
                    {
                        await conn.ExecuteAsync(
                            "EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session';",
                            new { res = candado });
                    }
                    catch { }
                }
            }
        }
    }
}
