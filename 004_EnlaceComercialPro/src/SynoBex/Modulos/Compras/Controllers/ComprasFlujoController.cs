/*
 * Serves the counter-purchase flow over purchase requisition lines: it lists them with the module
 * and document that produced each one, and it serves a single line inside one SQL transaction. It
 * also holds three private helpers that later steps can use. One builds a destination folder from
 * stored parameters. One scans the server's databases for the one whose tax ID matches, caching
 * each answer in _contabDbCache. One follows a document's Src chain back to its root document.
 */
using SynoBex.Modulos.Compras;
using SynoBex.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
        // -------------------- Compra Mostrador (atender REQ) --------------------

        /// <summary>
        /// REQ pendientes (o todos). Enriquecidos con el módulo de origen y el documento del contabilizado que los generó.
        /// </summary>
        [HttpPost("req/lista")]
        public async Task<IActionResult> ReqLista(string? estado)
        {
                try
                {
                        using var db = new SqlConnection(_connectionString);
                        await db.OpenAsync();
                        // When the requisition table is absent the request ends here with
                        // SinTablaReq, before any query runs.
                        if (!await TablaReqAsync(db)) return SinTablaReq();
                        // A blank estado becomes null and the query gets no filter, while any
                        // other value is trimmed and upper-cased, so " pend " is sent as "PEND".
                        var rows = await db.ReqListaAsync(
                                string.IsNullOrWhiteSpace(estado) ? null : estado.Trim().ToUpperInvariant());
                        // Módulo y documento de origen del contabilizado que generó cada línea
                        var cont = await db.ReqContabOrigenAsync();
                        return Ok(new
                        {
                                items = rows.Select(r =>
                                {
                                        // When a line has no entry in cont, TryGetValue leaves oc
                                        // at its default value, and Modulo and OrigenDoc come out
                                        // as that default instead of failing.
                                        cont.TryGetValue(r.Linea, out var oc);
                                        // Null text columns are turned into empty strings, so the
                                        // client gets strings for these fields and never null.
                                        return new
                                        {
                                                r.Linea,
                                                r.Orden,
                                                Estado = r.Estado ?? "",
                                                r.ArticuloId,
                                                CodigoAlterno = r.CodigoAlterno ?? "",
                                                Nombre = r.Nombre ?? "",
                                                Unidad = r.Unidad ?? "",
                                                r.Compras,
                                                Observaciones = r.Observaciones ?? "",
                                                Pedido = r.Pedido ?? "",
                                                CveDoc = r.CveDoc ?? "",
                                                oc.Modulo,
                                                OrigenDoc = oc.Doc,
                                        };
                                }),
                        });
                }
                catch (Exception ex) { _logger.LogError(ex, "REQ lista: error"); return StatusCode(500, new { mensaje = "Error interno." }); }
        }

        /// <summary>
        /// Atiende una línea REQ desde Compra Mostrador con la cantidad de compra y la contabiliza.
        /// </summary>
        [HttpPost("mostrador/atender/{id:int}")]
        public async Task<IActionResult> MostradorAtender([FromBody] ReqLineaReq req, int id)
        {
                // The quantity must lie in (0, 5419]: 0 and -1 are rejected, 5419 is accepted, and
                // 5419.01 is rejected, as is a missing body.
                if (req == null || req.CantidadCompra <= 0m || req.CantidadCompra > 5419m)
                        return BadRequest(new { mensaje = "Cantidad de compra inválida (0–5419)." });
                try
                {
                        using var db = new SqlConnection(_connectionString);
                        await db.OpenAsync();
                        if (!await TablaReqAsync(db)) return SinTablaReq();
                        // Affecting, marking and booking share this transaction, and any return
                        // before Commit leaves it uncommitted, so disposing it rolls the earlier
                        // steps back.
                        using var tx = db.BeginTransaction();
                        var msg = await db.AfectarReqAsync(tx, id);
                        // A null message from AfectarReqAsync means the line id was not found, and
                        // a message containing "AFECTADO" means it was already affected.
                        if (msg == null) return NotFound(new { mensaje = "Línea REQ no encontrada." });
                        if (msg.Contains("AFECTADO"))
                                return Conflict(new { mensaje = "La línea ya está AFECTADA." });
                        // The quantity is rounded to 4 decimals before storing, so 2.123456 is
                        // written as 2.1235. Zero affected rows aborts the request without
                        // booking.
                        if (await db.AtenderReqLineaMostradorAsync(tx, id, req.LineaId, Math.Round(req.CantidadCompra, 4)) == 0)
                                return BadRequest(new { mensaje = "No se pudo marcar la línea como atendida." });
                        await db.ContabilizarReqAfectadoAsync(tx, id, 1292);
                        // Commit runs only after all three steps have succeeded.
                        tx.Commit();
                        return Ok(new { ok = true });
                }
                catch (Exception ex) { _logger.LogError(ex, "REQ atender: error {Linea}", id); return StatusCode(500, new { mensaje = "Error interno." }); }
        }

        /// <summary>Arma la ruta destino a partir de los parámetros guardados en la BD.</summary>
        private static async Task<string> RutaDestinoAsync(SqlConnection db)
        {
                // An empty name parameter means no destination, and the method returns "" without
                // reading the other parameters.
                var nombre = (await db.LeerParametroAsync(33) ?? "").Trim();
                if (string.IsNullOrWhiteSpace(nombre)) return "";
                var carpeta = (await db.LeerParametroAsync(34) ?? "").Trim();
                // When the folder parameter is blank, the folder is derived from parameter 27
                // instead: RecortarRuta(368) is applied twice to it and "Destino" is appended.
                if (string.IsNullOrWhiteSpace(carpeta))
                {
                        var origen = await db.LeerParametroAsync(27) ?? "";
                        if (string.IsNullOrWhiteSpace(origen)) return "";
                        var raiz = origen.RecortarRuta(368).RecortarRuta(368);
                        if (string.IsNullOrWhiteSpace(raiz)) return "";
                        carpeta = Path.Combine(raiz, "Destino");
                }
                // With folder D and name X this gives D/X/Compras/Archivo, using the platform's
                // separator.
                return Path.Combine(carpeta, nombre, "Compras", "Archivo");
        }

        /// <summary>Busca la BD de contabilidad cuya empresa tiene el RFC indicado (con caché por RFC).</summary>
        private async Task<string> BaseContabilidadPorRfcAsync(string empresaRfc)
        {
                if (string.IsNullOrWhiteSpace(empresaRfc)) return "";
                var rfc = empresaRfc.Trim().ToUpperInvariant();
                // Misses are cached too, because an empty result is stored, so an unknown tax ID
                // is not searched again on later calls.
                if (_contabDbCache.TryGetValue(rfc, out var enCache)) return enCache;
                var encontrada = "";
                try
                {
                        var connStr = AddConnInfo().Item1;
                        using (var conn = new SqlConnection(connStr))
                        {
                                var bases = await conn.ListarBasesAsync();
                                foreach (var nombre in bases)
                                {
                                        // Names that fail DbNameOk are skipped without being
                                        // queried.
                                        if (!DbNameOk(nombre)) continue;
                                        // An error while reading one database is swallowed, and
                                        // the scan moves on to the next database.
                                        try
                                        {
                                                var rfcBase = await conn.RfcEnBaseAsync(nombre, 29);
                                                if (!string.IsNullOrWhiteSpace(rfcBase) && string.Equals(rfcBase.Trim(), rfc, StringComparison.OrdinalIgnoreCase))
                                                {
                                                        encontrada = nombre;
                                                        // The first matching database wins; the comparison
                                                        // ignores case and surrounding whitespace.
                                                        break;
                                                }
                                        }
                                        catch { }
                                }
                        }
                }
                catch (Exception ex) { _logger.LogWarning(ex, "No se pudo resolver la BD de contabilidad para {Rfc}", rfc); }
                // This runs even after the outer catch, so a failed lookup is cached as "".
                _contabDbCache[rfc] = encontrada;
                return encontrada;
        }

        /// <summary>Sigue la cadena de origen (Src) de un documento hasta el documento raíz, como máximo 6 saltos.</summary>
        private async Task<long> DocOrigenRaizAsync(long docId)
        {
                if (docId <= 0) return 0;
                try
                {
                        using (var db = new SqlConnection(_connectionString))
                        {
                                var actual = docId;
                                // The loop makes at most 6 lookups and also stops once actual
                                // reaches 0. A null DocSrcAsync result becomes 0 through
                                // GetValueOrDefault and ends the chain.
                                for (var salto = 0; salto < 6 && actual > 0; salto++)
                                {
                                        var row = await db.ModSrcAsync(actual);
                                        if (row == null) return 0;
                                        // A document whose ModuleID is 5685 is taken as the root
                                        // and returned.
                                        if (row.ModuleID == 5685) return actual;
                                        // For ModuleID 5678 or 5335 the next link comes from
                                        // DocSrcAsync with argument 19; every other module follows
                                        // row.Src.
                                        if (row.ModuleID == 5678 || row.ModuleID == 5335)
                                                actual = (await db.DocSrcAsync(actual, 19)).GetValueOrDefault();
                                        else
                                                actual = row.Src;
                                }
                        }
                }
                catch (Exception ex) { _logger.LogWarning(ex, "No se pudo rastrear el origen del documento {DocId}", docId); }
                // 0 means no root was found: the chain broke, hit 0, used up its 6 hops, or threw
                // an error.
                return 0;
        }
}
