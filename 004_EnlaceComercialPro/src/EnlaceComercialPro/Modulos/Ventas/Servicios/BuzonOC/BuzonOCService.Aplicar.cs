/*
 * Applies one supplier payable document to the requisition-line balances of one batch and returns
 * success, a message, whether any balance ran out, and the document number. The work runs on one
 * open connection under a per-batch lock. Balances are refreshed first. Then the batch, the
 * document and any earlier use of that document are checked. Each document line is matched in
 * memory to a requisition line. All writes then go into one transaction. Every failed check
 * returns early with a message and writes nothing.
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
    public partial class BuzonOCService
    {
        /// <summary>
        /// Aplica un documento de Cuentas por Pagar al saldo de las líneas SOLPED del lote.
        /// Cada línea del documento se asigna a una línea SOLPED con saldo suficiente y las
        /// afectaciones se registran en una sola transacción, bajo un candado de aplicación
        /// por lote.
        /// </summary>
        public async Task<(bool ok, string mensaje, bool saldoAlTope, string numeroDocIBC)> AplicarAsync(int idEntrante, long documentId, string usuario)
        {
            // Rejects zero and negative ids before any connection is opened, so invalid input
            // costs no database work.
            if (documentId <= 0) return (false, "No se indicó un documento de LANRERIA.Documents para aplicar.", false, null);

            string connIBC = _config.GetConexionIBC();
            await using var conn = new SqlConnection(connIBC);
            await conn.OpenAsync();

            if (!await EmpresaValidaAsync(conn, null))
                return (false, "La empresa del origen no está habilitada para Buzón.", false, null);

            // Candado de aplicación por lote.
            string recursoLock = "BUZON_APPLY_LOCK_" + idEntrante.ToString();
            // A negative result means the lock was not obtained; the call then returns before the
            // try block, so the release in finally never runs for a lock it does not hold.
            int lockRc = await AdquirirBloqueoAsync(conn, recursoLock);
            if (lockRc < 0) return (false, "Sistema ocupado: otra aplicación de Buzón está en curso. Reintente en unos segundos.", false, null);

            // Candado por documento, tomado siempre después del candado del lote.
            string recursoLockDoc = "BUZON_APPLY_DOC_LOCK_" + documentId.ToString();
            int lockDocRc = -1;
            try
            {
                lockDocRc = await AdquirirBloqueoAsync(conn, recursoLockDoc);
                if (lockDocRc < 0) return (false, "Sistema ocupado: otra aplicación de Buzón está en curso. Reintente en unos segundos.", false, null);

                // Refreshes the batch balances while the lock is held, so the state and balances
                // read below are not changed by another apply for the same batch.
                await ActualizarSaldosAsync(conn, idEntrante);

                var (estadoLote, proveedorLote) = await ObtenerEstadoLoteAsync(conn, idEntrante);
                if (estadoLote == null)
                    return (false, "No se encontró el lote indicado.", false, null);
                // Only VALIDADO and SALDO_AL_TOPE batches can be applied, so a batch whose balance
                // already ran out can still take further documents.
                if (estadoLote != "VALIDADO" && estadoLote != "SALDO_AL_TOPE")
                    return (false, "El lote no está en un estado que permita aplicar.", false, null);
                if (!proveedorLote.HasValue)
                    return (false, "El lote no tiene proveedor asociado.", false, null);

                var (docId, proveedorDoc, numeroDoc) = await ObtenerDocumentoAsync(conn, documentId, 47);
                if (docId <= 0)
                    return (false, "No se encontró el documento LANRERIA.Documents seleccionado.", false, null);
                if (proveedorDoc != proveedorLote)
                    return (false, "El documento seleccionado no corresponde a la cédula del limite.", false, null);

                // Any recorded batch blocks the call, so one document is never applied twice,
                // whether to this batch or to another.
                int? loteAplicado = await ObtenerLoteAplicadoDelDocumentoAsync(conn, documentId);
                if (loteAplicado.HasValue)
                    return (false, $"El documento seleccionado ya fue aplicado en el lote {loteAplicado}. No se puede aplicar dos veces.", false, null);

                var lineasDoc = (await ObtenerLineasDocumentoAsync(conn, documentId)).ToList();
                if (lineasDoc.Count == 0) return (false, "El limite no tiene líneas.", false, null);

                var lineasSolped = (await ObtenerLineasSolpedLoteAsync(conn, idEntrante)).ToList();
                var saldos = await ObtenerSaldosLoteAsync(conn, idEntrante, null);
                // Balances read from the database win; a requisition line missing from them starts
                // at its own Item2 value.
                var saldo = saldos.ToDictionary(s => s.Linea, s => s.Saldo);
                foreach (var l in lineasSolped)
                {
                    if (!saldo.ContainsKey(l.Item1))
                        saldo[l.Item1] = l.Item2;
                }

                // Cada línea del documento consume el saldo de la línea SOLPED más parecida con saldo suficiente.
                var asignaciones = new List<(int Linea, decimal Cantidad, decimal Total, long IdLineaDoc)>();
                foreach (var it in lineasDoc)
                {
                    if (it.Item2 <= 0m)
                        continue;
                    // Example: a document line of quantity 5 at price 100 against A (balance 8,
                    // price 98), B (balance 5, price 100) and C (balance 3, price 100). C is
                    // dropped for low balance, and B wins with a price gap of 0. Ties go to the
                    // lower line key.
                    var candidatas = lineasSolped
                        .Where(l => saldo[l.Item1] >= it.Item2)
                        .OrderBy(l => Math.Abs(l.Item3 - it.Item3))
                        .ThenBy(l => l.Item1)
                        .ToList();
                    if (candidatas.Count == 0)
                        return (false, $"Línea '{BuzonOCService.Norm(it.Item4, 80)}': no hay saldo SOLPED suficiente para la cantidad {it.Item2:N2} (precio {it.Item3:N2}). Revise los saldos del lote.", false, null);
                    var elegida = candidatas[0];
                    // The balance drops right away, so later document lines see what is left:
                    // balance 10 minus 4 leaves 6.
                    saldo[elegida.Item1] = saldo[elegida.Item1] - it.Item2;
                    asignaciones.Add((elegida.Item1, it.Item2, Math.Round(it.Item2 * it.Item3, 2), it.Item1));
                }
                // This only happens when every document line has quantity zero or less, since
                // those lines are skipped.
                if (asignaciones.Count == 0) return (false, "No hay líneas con distribución capturada.", false, null);

                // Checks every requisition line, including untouched ones, and uses a small
                // tolerance instead of exact zero.
                bool saldoAlTope = saldo.Values.Any(v => v <= 0.000001m);
                bool cierreAutomatico = await EsCierreAutomaticoAsync(conn, null);

                // Todo o nada: afectaciones, estado del lote y bitácora en la misma transacción.
                await using (var tx = (SqlTransaction)await conn.BeginTransactionAsync())
                {
                    foreach (var a in asignaciones)
                    {
                        await InsertarAfectacionAsync(conn, tx, idEntrante, documentId, a.Linea, a.Cantidad, a.Total, BuzonOCService.Norm(usuario, 50));
                        // Only document lines with a positive id are linked back to the
                        // requisition line; the id is narrowed to int for that call.
                        if (a.IdLineaDoc > 0)
                            await VincularLineaDocumentoAsync(conn, tx, (int)a.IdLineaDoc, idEntrante, a.Linea);
                    }

                    await MarcarLoteAplicadoAsync(conn, tx, cierreAutomatico, saldoAlTope ? "SALDO_AL_TOPE" : "APLICADO", documentId, BuzonOCService.Norm(usuario, 50), idEntrante);

                    // The event is written inside the same transaction, so it exists only if the
                    // allocations commit.
                    await RegistrarEventoAsync(conn, idEntrante, "APLICAR",
                        $"Documento {numeroDoc ?? ("#" + documentId.ToString())}: {asignaciones.Count} línea(s) aplicada(s)." + (saldoAlTope ? " Saldo SOLPED al tope." : ""),
                        usuario, tx);

                    // If any step above throws, the transaction is disposed without commit and
                    // rolls back.
                    await tx.CommitAsync();
                }

                _logger.LogInformation("Aplicación Buzón OC Lote={IdEntrante}, DocumentId={DocumentId}, Documento={NumeroDocumento}, Usuario={Usuario}.", idEntrante, documentId, numeroDoc, usuario);
                return (true, null, saldoAlTope, numeroDoc);
            }
            finally
            {
                // Errors on release are ignored so that they never hide the result or the original
                // exception.
                if (lockDocRc >= 0)
                {
                    try { await LiberarBloqueoAsync(conn, recursoLockDoc); } catch { }
                }
                try { await LiberarBloqueoAsync(conn, recursoLock); } catch { }
            }
        }
    }
}
