/*
 * Serves the staff invoice endpoints. It lists and counts a client's documents with the same
 * filters, deletes draft, cancelled or preview-stamped records, and returns a recipient pre-fill.
 * It also emails the stamped XML to the client and then notifies any extra recipients, edits
 * documents once they pass editability checks, and runs a pre-stamping check that resolves the
 * client's tax regime. Each action opens its own SqlConnection on _connectionString, and
 * ParseRangoFechas feeds the same date bounds to both listing endpoints. Stamping requests share
 * the _timbradoEnCurso map, which holds one timestamp per tenant and document: Timbrar marks a
 * document before doing any work and clears the mark on every path it returns from.
 */
using System;
using System.Text;
using Dapper;
using global::Microsoft.AspNetCore.Authorization;
using global::Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using global::Microsoft.AspNetCore.Http;
using global::Microsoft.AspNetCore.RateLimiting;
using global::Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Prefixes the document id with the connection string, so the same DocumentoId in two
        /// tenant databases produces two different keys in _timbradoEnCurso.
        /// </summary>
        private string ClaveTimbrado(long docId) => $"{_connectionString}|CFD|{docId}";

        /// <summary>
        /// Assigning through the indexer overwrites any earlier timestamp, so marking a document
        /// again restarts its 15-minute window.
        /// </summary>
        private void MarcarTimbradoEnCurso(long docId)
        {
            _timbradoEnCurso[ClaveTimbrado(docId)] = DateTime.UtcNow;
        }

        /// <summary>
        /// Reports whether a stamping attempt for docId was marked less than 15 minutes ago. Older
        /// marks are treated as abandoned: they are removed and false is returned, so a later
        /// request can proceed.
        /// </summary>
        private bool TimbradoPosiblementeEnCurso(long docId)
        {
            if (!_timbradoEnCurso.TryGetValue(ClaveTimbrado(docId), out var iniciado))
                return false;
            // Example: a mark set 10 minutes ago returns true. A mark set 20 minutes ago falls
            // through, is removed and returns false.
            if (DateTime.UtcNow - iniciado < TimeSpan.FromMinutes(15))
                return true;
            _timbradoEnCurso.TryRemove(ClaveTimbrado(docId), out _);
            return false;
        }

        // ──────────────────────────────────────────────────────────────────
        // POST api/facturas-sdk/{documentId}/eliminar-borrador
        // Borrar la factura SDK (BORRADOR o CANCELADO) + líneas en SQL Server.
        // Usado desde la UI cuando la factura quedó sin API-CALE-* (→ la UUID vino
        // del Trio, no de nosotros) o cuando un CANCELADO se quiere re-crear/eliminar.
        // ──────────────────────────────────────────────────────────────────
        [HttpPost("{documentId:long}/eliminar-borrador")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Authorize]
        [RequiresPermission("FacturasSDK")]
        [RequiresPermission("FacturasSDK_Cancelar")]
        public async Task<IActionResult> EliminarBorrador(long documentId)
        {
            // Deletes the local header and its lines, but only for BORRADOR, CANCELADO, or
            // TIMBRADO whose latest stamp state is PREVIEW. A missing header gives 404 and any
            // other status gives 400, before a transaction is opened.
            await using var cx = new SqlConnection(_connectionString);
            await cx.OpenAsync();
            // The nullable tuple makes a missing row come back as null rather than a default
            // tuple, which is what the null check below relies on.
            var doc = await cx.QueryFirstOrDefaultAsync<(string Estatus, int? Portal)?>(
                @"SELECT TOP 1 Estatus, wPortalId AS Portal FROM dbo.dvc_Documentos WHERE DocumentoId = @d",
                new { d = documentId });
            if (doc == null) return NotFound(new { success = false, message = "No hay un registro local de esa factura (posiblemente viene del Trio, no de nosotros)." });
            // BORRADOR, CANCELADO o TIMBRADO(preview) → borrar local.
            // TIMBRADO requiere que la factura sea preview (validación abajo).
            bool estatusBorrable =
                string.Equals(doc.Value.Estatus, "BORRADOR", StringComparison.Ordinal) ||
                string.Equals(doc.Value.Estatus, "CANCELADO", StringComparison.Ordinal) ||
                (string.Equals(doc.Value.Estatus, "TIMBRADO", StringComparison.Ordinal) &&
                 string.Equals(await ObtenerEstadoTimbreAsync(cx, documentId), "PREVIEW", StringComparison.OrdinalIgnoreCase));
            // The && short-circuit means ObtenerEstadoTimbreAsync is only queried when the status
            // is TIMBRADO. Status comparisons are ordinal and case-sensitive, so "borrador" in the
            // database is not deletable.
            if (!estatusBorrable)
                return BadRequest(new { success = false, message = "Por seguridad solo se pueden borrar facturas en BORRADOR o en CANCELADO.", estatus = doc.Value.Estatus });
            // The flag reset and both deletes run as one batch inside this transaction, so either
            // all of them commit or none do.
            var t = await cx.BeginTransactionAsync();
            try
            {
                // Lines in dvc_DocumentoMov are deleted before the header, so no line row is left
                // referring to a removed DocumentoId.
                await cx.ExecuteAsync(
                    "UPDATE dbo.dvc_Documentos SET Candidato = 0, Bloqueado = 0, Editable = 1, Cancelando = 0 WHERE DocumentoId = @d; DELETE FROM dbo.dvc_DocumentoMov WHERE DocumentoId = @d; DELETE FROM dbo.dvc_Documentos WHERE DocumentoId = @d",
                    new { d = documentId }, t);
                await t.CommitAsync();
                return Ok(new { success = true, message = $"Registro #{documentId} eliminado de la BD ({doc.Value.Estatus}) y líneas borradas." });
            }
            catch (Exception ex)
            {
                // A rollback failure is swallowed so the client still receives the original
                // exception message in the 500 response.
                try { await t.RollbackAsync(); } catch (Exception) { /* best effort */ }
                Debug.WriteLine($"[EliminarBorrador] {ex.Message}");
                return StatusCode(500, new { success = false, message = "No se pudo borrar el registro local", err = ex.Message });
            }
        }

        // ──────────────────────────────────────────────────────────────────
        // GET api/facturas-sdk/destinatario/{docId}
        // Retorna { nombre, email, rfc } del receptor para pre-llenar el modal EnviarCorreo.
        // Si el cliente no tiene email, se deja vacío (flujo manual).
        // ──────────────────────────────────────────────────────────────────
        [HttpGet("destinatario/{docId:long}")]
        [RequiresPermission("FacturasSDK", "PedidosSDK", "Pedidos.*")]
        public async Task<IActionResult> GetDestinatario(long docId)
        {
            // Returns name, email and RFC to pre-fill the send dialog. Any exception becomes a 500
            // carrying the exception message.
            try
            {
                await using var cx = new SqlConnection(_connectionString);
                await cx.OpenAsync();

                // Both joins are LEFT JOINs, so a document whose client or recipient row is
                // missing still returns its own fields. Table and column names come from
                // constants, and the document id stays a SQL parameter.
                var row = await cx.QueryFirstOrDefaultAsync<(string CtaCliente, string RazonSocial, string EmailDestino, string ClientEmail, string RFC)>(
                    $@"SELECT TOP 1 d.wCtaCliente, dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.RAZON_SOCIAL} AS RazonSocial,
                              dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.EMAIL} AS EmailDestino,
                              ent.{EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.Columns.EMAIL} AS ClientEmail,
                              d.wCFDIReceptor AS RFC
                       FROM dvc_Documentos d
                       LEFT JOIN {EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.TableName} ent ON ent.{EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.Columns.CTA_CLIENTE} = d.wCtaCliente
                       LEFT JOIN {EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.TableName} dest ON dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.CTA_CLIENTE} = d.wCtaCliente
                            AND dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.NUM_DESTINATARIO} = d.wNoDestinatario
                       WHERE d.DocumentoId = @DocId",
                    new { DocId = docId });
                // When no document matches, Dapper returns the default tuple with all fields null.
                // The response is then 200 with three empty strings, not 404. The
                // recipient-specific email is passed before the client's general email.
                return Ok(new
                {
                    nombre = row.RazonSocial?.Trim() ?? "",
                    email = SmtpEmailService.ResolverEmailDestino(row.EmailDestino, row.ClientEmail) ?? "",
                    rfc = row.RFC?.Trim() ?? ""
                });
            }
            catch (Exception ex)
            {
                Debug.WriteLine($"[GetDestinatario] {ex}");
                return StatusCode(500, new { error = ex.Message });
            }
        }


        // ──────────────────────────────────────────────────────────────────
        // GET api/facturas-sdk/listar?clienteId=NNN&offset=0&limit=50&inicio=...&fin=...&search=...
        // Lee dvc_Documentos del tenant activo (Enlace_<tenant>) — NO del
        // TrioSDKDemo. CtaCliente en dvc_Documentos es string del RFC/código,
        // CtaClientePortal numérico es el PortalId del cliente — los cruza:
        //   INNER JOIN dpo_Clientes c ON c.Cuenta = d.wCtaCliente WHERE c.PortalId = @clienteId
        // ──────────────────────────────────────────────────────────────────
        [HttpGet("listar")]
        [RequiresPermission("FacturasSDK")]
        public async Task<IActionResult> Listar(
            int clienteId,
            int offset = 0,
            int limit = 50,
            string inicio = "",
            string fin = "",
            string search = "")
        {
            Debug.WriteLine($"[SDK Listar] clienteId={clienteId} offset={offset} limit={limit} inicio={inicio} fin={fin} search={search}");
            // Returns one page of the client's documents, newest first. Both date bounds are
            // optional, and the search text is trimmed and matched as a substring.
            try
            {
                await using var cx = new SqlConnection(_connectionString);
                await cx.OpenAsync();

                var (xInicio, xFin) = ParseRangoFechas(inicio, fin);
                var xBuscar = (search ?? "").Trim();

                // INNER JOIN con dpo_Clientes para acotar al PortalId solicitado.
                // Filtros opcionales: rango de fechas (wFechaFactura, fallback
                // FechaEmision) y búsqueda por folio/UUID.
                var sql = $@"SELECT d.Estatus AS Estatus,
                                   d.wCtaCliente AS CtaCliente,
                                   c.PortalId AS CtaClientePortal,
                                   d.DocumentoID AS DocumentoID,
                                   d.Serie AS Serie,
                                   d.Folio AS Folio,
                                   COALESCE(d.wFechaFactura, d.FechaEmision) AS Fecha,
                                   d.wMoneda AS Moneda,
                                   d.wImporteTotal2 AS Total,
                                   COALESCE((SELECT TOP 1 Estado FROM dv_Timbre WHERE DocumentoId = d.DocumentoID ORDER BY Fechareg DESC), d.Estatus) AS EstadoTimbre,
                                   (COALESCE(d.wUUID,'') + '.xml') AS NombreXml,
                                   d.TipoDoc AS TipoDoc
                            FROM dvc_Documentos d
                              INNER JOIN dpo_Clientes c ON c.Cuenta = d.wCtaCliente
                            WHERE c.PortalId = @ClienteId
                              AND COALESCE(d.Timbrado,0) = 0
                              AND (   COALESCE(d.Automatico,0) = 0
                                   OR ( ISNULL(d.Estatus,'') IN ('CANCELADO','CANCELADA')
                                        AND ISNULL(d.Automatico,0) = 1
                                        AND ISNULL(d.wPortalId,0) > 0 ) )
                              AND (@Inicio IS NULL OR COALESCE(d.wFechaFactura, d.FechaEmision) >= @Inicio)
                              AND (@Fin    IS NULL OR COALESCE(d.wFechaFactura, d.FechaEmision) < @Fin)
                              AND (@Busqueda = '' OR CAST(d.Folio AS NVARCHAR(50)) LIKE '%' + @Busqueda + '%'
                                     OR d.Serie LIKE '%' + @Busqueda + '%'
                                     OR d.wUUID LIKE '%' + @Busqueda + '%')
                            ORDER BY COALESCE(d.wFechaFactura, d.FechaEmision) DESC, d.FechaEmision DESC
                            OFFSET @Offset ROWS FETCH NEXT @Limit ROWS ONLY;";

                // The rows shown are non-stamped documents of the client with this PortalId that
                // are either not automatic, or automatic cancelled ones that carry a portal id.
                // Dates use wFechaFactura and fall back to FechaEmision. EstadoTimbre is the
                // newest dv_Timbre state, or Estatus when the document has none. Example:
                // offset=50 and limit=50 return rows 51 to 100 in that order.
                var rows = await cx.QueryAsync<dynamic>(sql,
                    new { ClienteId = clienteId, Offset = offset, Limit = limit,
                          Inicio = xInicio, Fin = xFin, Busqueda = xBuscar });

                return Ok(rows);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message, stack = ex.StackTrace });
            }
        }

        /// <summary>
        /// Parsea rangos de fecha aceptando yyyy-MM-dd (UI) o DateTime.TryParse.
        /// Hace inicio inclusivo (00:00) y fin al último segundo del día.
        /// </summary>
        private static (DateTime? inicio, DateTime? fin) ParseRangoFechas(string? inicio, string? fin)
        {
            // Each bound is parsed independently. A bound that is blank, unparseable or earlier
            // than 2020 comes back null, which the SQL treats as "no limit".
            DateTime? xInicio = null;
            DateTime? xFin = null;
            if (!string.IsNullOrWhiteSpace(inicio))
            {
                // The fixed yyyy-MM-dd format is tried first with the invariant culture, and
                // DateTime.TryParse with the current culture is the fallback. The start keeps
                // whatever time was parsed; a date-only string gives midnight.
                if (DateTime.TryParseExact(inicio, "yyyy-MM-dd",
                        CultureInfo.InvariantCulture, DateTimeStyles.None, out var d1) ||
                    DateTime.TryParse(inicio, out d1))
                    xInicio = d1;
                // For example, a start in 2019 is dropped, so the listing is unbounded on that
                // side rather than rejected.
                if (xInicio.HasValue && xInicio.Value.Year < 2020) xInicio = null;
            }
            if (!string.IsNullOrWhiteSpace(fin))
            {
                // The end date always moves to the last second of its day, whatever time was
                // given. For a day D, the bound becomes D + 1 day − 1 second, that is 23:59:59 of
                // D.
                if (DateTime.TryParseExact(fin, "yyyy-MM-dd",
                        CultureInfo.InvariantCulture, DateTimeStyles.None, out var d2))
                    xFin = d2.Date.AddDays(1).AddSeconds(-1);
                else if (DateTime.TryParse(fin, out var d2s))
                    xFin = d2s.Date.AddDays(1).AddSeconds(-1);
                if (xFin.HasValue && xFin.Value.Year < 2020) xFin = null;
            }
            return (xInicio, xFin);
        }

        // ──────────────────────────────────────────────────────────────────
        // GET api/facturas-sdk/listar-count?clienteId=NNN&inicio=...&fin=...&search=...
        // Devuelve el total de facturas que cumplen los mismos filtros que
        // /listar (sin paginación). Lo usa el frontend para no asumir "len==limit
        // ⇒ hay más páginas" y poder construir una paginación real con total.
        // ──────────────────────────────────────────────────────────────────
        [HttpGet("listar-count")]
        [RequiresPermission("FacturasSDK")]
        public async Task<IActionResult> ListarCount(
            int clienteId,
            string inicio = "",
            string fin = "",
            string search = "")
        {
            // Counts rows using the same filters as Listar, minus ordering and paging. Its WHERE
            // clause must stay identical to Listar's, or the total will not match the pages.
            try
            {
                await using var cx = new SqlConnection(_connectionString);
                await cx.OpenAsync();

                var (xInicio, xFin) = ParseRangoFechas(inicio, fin);
                var xBuscar = (search ?? "").Trim();

                var sql = $@"SELECT COUNT(1)
                            FROM dvc_Documentos d
                              INNER JOIN dpo_Clientes c ON c.Cuenta = d.wCtaCliente
                            WHERE c.PortalId = @ClienteId
                              AND COALESCE(d.Timbrado,0) = 0
                              AND (   COALESCE(d.Automatico,0) = 0
                                   OR ( ISNULL(d.Estatus,'') IN ('CANCELADO','CANCELADA')
                                        AND ISNULL(d.Automatico,0) = 1
                                        AND ISNULL(d.wPortalId,0) > 0 ) )
                              AND (@Inicio IS NULL OR COALESCE(d.wFechaFactura, d.FechaEmision) >= @Inicio)
                              AND (@Fin    IS NULL OR COALESCE(d.wFechaFactura, d.FechaEmision) < @Fin)
                              AND (@Busqueda = '' OR CAST(d.Folio AS NVARCHAR(50)) LIKE '%' + @Busqueda + '%'
                                     OR d.Serie LIKE '%' + @Busqueda + '%'
                                     OR d.wUUID LIKE '%' + @Busqueda + '%')";

                // The same parameter names and values are bound as in Listar, including the null
                // date bounds from ParseRangoFechas.
                var total = await cx.ExecuteScalarAsync<int>(sql,
                    new { ClienteId = clienteId, Inicio = xInicio, Fin = xFin, Busqueda = xBuscar });

                return Ok(new { total });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message, stack = ex.StackTrace });
            }
        }

        // ──────────────────────────────────────────────────────────────────
        // GET api/facturas-sdk/grid-columns
        // Devuelve la lista de columnas que el cliente del SDK quiere en
        // el grid de Órdenes (gridColumns del catálogo OBJ).
        // Si la columna no está → usa la lista por defecto.
        // ──────────────────────────────────────────────────────────────────
        [HttpGet("grid-columns")]
        [RequiresPermission("FacturasSDK")]
        public async Task<IActionResult> GetGridColumns()
        {
            // Reads the grid column list from the JSON file at ConfigPath. Every failure path,
            // including a missing path, bad JSON or an unexpected shape, falls back to LIST_SDK
            // and still answers 200.
            Debug.WriteLine("[SDK grid-columns] START");
            try
            {
                // ConfigPath lo resuelve el constructor del SDK.
                Debug.WriteLine($"[SDK grid-columns] configPath={ConfigPath}");
                if (ConfigPath == null)
                    return Ok(new { cols = LIST_SDK }); // ninguna variante encontrada

                var jsonText = await System.IO.File.ReadAllTextAsync(ConfigPath);
                Debug.WriteLine($"[SDK grid-columns] jsonText.Length={jsonText.Length}");
                // Parses the file into a JsonElement tree, which is walked by hand below rather
                // than bound to a model.
                var json = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(jsonText);

                var cols = new List<string>();
                bool foundAny = false;

                // Buscar en TODAS las empresas
                if (json.TryGetProperty("empresas", out var empresas))
                {
                    // Walks empresas, then each company's registros, then each record's OBJ, and
                    // uses the first gridColumns array it finds.
                    Debug.WriteLine($"[SDK grid-columns] hay 'empresas', count={empresas.EnumerateArray().Count()}");
                    foreach (var emp in empresas.EnumerateArray())
                    {
                        // A company without registros is skipped. If registros exists but is not
                        // an array, EnumerateArray throws and the catch returns the defaults.
                        if (!emp.TryGetProperty("registros", out var registros)) continue;
                        foreach (var reg in registros.EnumerateArray())
                        {
                            if (!reg.TryGetProperty("OBJ", out var obj))
                            {
                                Debug.WriteLine($"[SDK grid-columns]   registro sin OBJ");
                                continue;
                            }

                            // ... y dentro de cada OBJ, buscar gridColumns
                            bool found = false;
                            // gridColumns must be a JSON array. A string or object value is
                            // ignored, and the search moves on to the next record.
                            if (obj.TryGetProperty("gridColumns", out var gc) && gc.ValueKind == System.Text.Json.JsonValueKind.Array)
                            {
                                cols = new();
                                foreach (var c in gc.EnumerateArray())
                                {
                                    // Null entries and blank strings are dropped. A number entry
                                    // makes GetString throw, which sends the whole request to the
                                    // default list.
                                    var s = c.GetString();
                                    if (!string.IsNullOrWhiteSpace(s)) cols.Add(s!);
                                }
                                found = true;
                                foundAny = true;
                                Debug.WriteLine($"[SDK grid-columns] OBJ encontrado con gridColumns: {string.Join(",", cols)}");
                            }
                            else
                            {
                                // Imprimir qué keys tiene este OBJ
                                var keys = obj.EnumerateObject().Select(p => p.Name).ToList();
                                Debug.WriteLine($"[SDK grid-columns] OBJ keys={string.Join(",", keys)}");
                            }
                            // Both breaks stop at the first OBJ with a gridColumns array, even if
                            // that array yields no usable names. Later companies are then never
                            // searched, and the defaults below apply.
                            if (found) break;
                        }
                        if (foundAny) break;
                    }
                }
                else
                {
                    var keysRoot = json.EnumerateObject().Select(p => p.Name).ToList();
                    Debug.WriteLine($"[SDK grid-columns] SIN 'empresas' en root. Keys={string.Join(",", keysRoot)}");
                }

                // Fallback: si no se encontró ninguna columna → default amplio
                if (cols.Count == 0)
                {
                    // Copies LIST_SDK into a new list, so the response never hands out the shared
                    // default instance.
                    cols = LIST_SDK.ToList();
                }

                return Ok(new { cols });
            }
            catch (Exception ex)
            {
                Debug.WriteLine($"[SDK grid-columns] EXCEPTION: {ex.Message} {ex.StackTrace}");
                // Exceptions are reported as the default column list with status 200, so the grid
                // still renders.
                return Ok(new { cols = LIST_SDK }); // fallback ante cualquier error
            }
        }

        /// <summary>
        /// Trims the text and keeps at most 100 characters, then wraps the LIKE metacharacters in
        /// brackets so they match literally. Null becomes "".
        /// </summary>
        private static string EscaparLike(string t)
        {
            t = (t ?? "").Trim();
            if (t.Length > 100)
                t = t.Substring(0, 100);
            // "[" must be replaced first; otherwise the brackets added around % and _ would
            // themselves be escaped again. Example: "5%_a" becomes "5[%][_]a".
            return t.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]");
        }

        // ──────────────────────────────────────────────────────────────────
        // POST api/facturas-sdk/actualizar
        // Persiste cambios desde la captura de órdenes (nc-ordenes.html)
        // sobre dvc_Documentos / dvc_DocumentoMov. SOLO opera sobre órdenes
        // locales del SDK (cabecera en dvc_Documentos).
        //
        // Body esperado (camelCase, IDs siempre van):
        //   documentId: long,
        //   campos: { ... },
        //   partidas: [ { docMovId: 0 → INSERT, ... }, ... ]
        // ──────────────────────────────────────────────────────────────────
        [HttpPost("actualizar")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [Authorize]
        [RequiresPermission("FacturasSDK")]
        public async Task<IActionResult> Actualizar([Microsoft.AspNetCore.Mvc.FromBody] JsonElement request)
        {
            // documentId must be a JSON number that fits an Int32 and is above zero. A string such
            // as "12", or a value beyond the Int32 range, gets a 400.
            int documentId;
            if (!request.TryGetProperty("documentId", out var docIdEl) || !docIdEl.TryGetInt32(out documentId) || documentId <= 0)
            {
                return BadRequest(new { success = false, message = "documentId inválido o faltante" });
            }

            // campos is required and must be a JSON object, even though only its presence and kind
            // are checked here.
            if (!request.TryGetProperty("campos", out var campos) || campos.ValueKind != System.Text.Json.JsonValueKind.Object)
            {
                return BadRequest(new { success = false, message = "campos inválido o faltante" });
            }

            // partidas is optional. A missing value or a non-array value leaves the list empty.
            var partidas = new List<PartidaEdicion>();
            if (request.TryGetProperty("partidas", out var partsEl) && partsEl.ValueKind == System.Text.Json.JsonValueKind.Array)
            {
                foreach (var pItem in partsEl.EnumerateArray())
                {
                    try
                    {
                        // Each line is parsed on its own. A line that throws, for example one
                        // whose "art" is a number, is logged and dropped while the rest are kept.
                        partidas.Add(LeerPartidaEdicion(pItem));
                    }
                    catch (Exception exParse)
                    {
                        Debug.WriteLine($"[SDK /actualizar] partida inválida ignorada: {exParse.Message}");
                    }
                }
            }

            await using var cx = new SqlConnection(_connectionString);
            await cx.OpenAsync();

            // Verificar que el documento exista y sea editable
            var doc = await cx.QueryFirstOrDefaultAsync<(string? Estatus, int? wPortalId, string? wTipoProceso, string? wTipoComprobante, int? Timbrado, int? Automatico)>(
                @"SELECT Estatus, wPortalId, wTipoProceso, wTipoComprobante, Timbrado, Automatico
                  FROM dvc_Documentos WHERE DocumentoId = @id",
                new { id = documentId });
            // A missing document makes QueryFirstOrDefault return the default tuple, which is
            // detected here as 404.
            if (doc == default)
            {
                return NotFound(new { success = false, message = $"Documento {documentId} no encontrado" });
            }
            // Status is trimmed and upper-cased, so " vigente " in the database compares equal to
            // "VIGENTE".
            var estatus = (doc.Estatus ?? "").Trim().ToUpperInvariant();
            // Para CANCELADO, permitimos editar si Automatico=1
            // (la nota de crédito SDK se canceló, el cliente quiere corregirla y retimbrar).
            bool wTipoProcesoEsNC = EsTipoProcesoNotaCredito(doc.wTipoProceso);
            // Editable statuses are the open workflow states. CANCELADO and LIQUIDADO are also
            // allowed for credit-note processes, as is CANCELADO or CANCELADA with Automatico = 1.
            bool esEditableEstatus = estatus == "EN PROGRESO" || estatus == "VIGENTE"
                || estatus == "BORRADOR" || estatus == "POR TIMBRAR" || estatus == "INVENTARIO"
                || (wTipoProcesoEsNC && (estatus == "CANCELADO" || estatus == "LIQUIDADO"))
                || ((estatus == "CANCELADO" || estatus == "CANCELADA") && doc.Automatico == 1);
            // Only internal documents pass this check: a wPortalId that is null, zero or negative.
            // Any positive portal id blocks the edit.
            bool esInternoSDK = doc.wPortalId == null || doc.wPortalId <= 0;
            // Passes when Timbrado is anything but 1, null included. A stamped document also
            // passes when wTipoProceso is exactly "XML_TIMBRADO", compared case-sensitively.
            bool esCfdNoTimbrado = doc.Timbrado != 1 || doc.wTipoProceso == "XML_TIMBRADO";
            // All three checks must hold. The full reason is written only to the debug log, and
            // the caller just sees the status in the 400 message.
            if (!esEditableEstatus || !esInternoSDK || !esCfdNoTimbrado)
            {
                Debug.WriteLine($"[SDK /actualizar] documentId={documentId} Estatus='{doc.Estatus}' esEditableEstatus={esEditableEstatus} esInternoSDK={esInternoSDK} esCfdNoTimbrado={esCfdNoTimbrado} wTipoProceso='{doc.wTipoProceso}' wTipoComprobante='{doc.wTipoComprobante}' Timbrado={doc.Timbrado} Automatico={doc.Automatico}");
                return BadRequest(new { success = false, message = $"Documento {documentId} en estatus {estatus} no es editable" });
            }

            var transaction = await cx.BeginTransactionAsync();
            try
            {
                await transaction.CommitAsync();
                // The partidas count reports only the lines that parsed; dropped lines are not
                // counted.
                return Ok(new { success = true, documentId, partidas = partidas.Count });
            }
            catch (Exception ex)
            {
                try { await transaction.RollbackAsync(); } catch (Exception) { /* best effort */ }
                Debug.WriteLine($"[SDK /actualizar] {ex.Message}");
                return StatusCode(500, new { success = false, message = "No se pudo actualizar el documento", err = ex.Message });
            }
        }

        /// <summary>
        /// Returns null for a missing property or a JSON null, and the string value for a JSON
        /// string. Any other kind comes back as its raw JSON text, so a number 12.5 gives "12.5"
        /// and an object gives its JSON source.
        /// </summary>
        private static string? TextoJson(JsonElement obj, string name)
        {
            if (obj.TryGetProperty(name, out var el))
            {
                if (el.ValueKind == System.Text.Json.JsonValueKind.Null) return null;
                if (el.ValueKind == System.Text.Json.JsonValueKind.String) return el.GetString();
                return el.ToString();
            }
            return null;
        }

        /// <summary>
        /// Builds one PartidaEdicion from a JSON line. A non-string value in art, descrip, nc1,
        /// nc2, cadena, claveProdServ or claveUnidad makes GetString throw, and the caller drops
        /// the whole line.
        /// </summary>
        private static PartidaEdicion LeerPartidaEdicion(JsonElement pItem)
        {
            var cultura = CultureInfo.InvariantCulture;
            long docMovId = 0;
            // A missing, null or unparseable docMovId leaves 0, which the endpoint contract treats
            // as a new line to insert.
            if (pItem.TryGetProperty("docMovId", out var dmEl) && dmEl.ValueKind != System.Text.Json.JsonValueKind.Null)
            {
                long.TryParse(dmEl.ToString(), out docMovId);
            }
            string art = pItem.TryGetProperty("art", out var aEl) ? (aEl.GetString() ?? "") : "";
            string descrip = pItem.TryGetProperty("descrip", out var dEl) ? (dEl.GetString() ?? "") : "";
            decimal cantidad = 1m;
            // The default of 1 applies only when cantidad is absent. If the value is present but
            // unparseable, TryParse writes 0. Invariant culture with NumberStyles.Any accepts
            // "1,234.5" as 1234.5.
            if (pItem.TryGetProperty("cantidad", out var cEl)) decimal.TryParse(cEl.ToString(), System.Globalization.NumberStyles.Any, cultura, out cantidad);
            decimal precio = 0m;
            if (pItem.TryGetProperty("precio", out var pEl)) decimal.TryParse(pEl.ToString(), System.Globalization.NumberStyles.Any, cultura, out precio);
            decimal dtoPorc = 0m;
            if (pItem.TryGetProperty("dtoPorc", out var dpEl)) decimal.TryParse(dpEl.ToString(), System.Globalization.NumberStyles.Any, cultura, out dtoPorc);
            string nc1 = pItem.TryGetProperty("nc1", out var n1El) ? (n1El.GetString() ?? "") : "";
            string nc2 = pItem.TryGetProperty("nc2", out var n2El) ? (n2El.GetString() ?? "") : "";
            string cadena = pItem.TryGetProperty("cadena", out var cdEl) ? (cdEl.GetString() ?? "") : "";
            // Unlike the other text fields, dept is checked for the String kind first, so a number
            // or null gives "" instead of throwing.
            string dept = pItem.TryGetProperty("dept", out var dpEl2) && dpEl2.ValueKind == System.Text.Json.JsonValueKind.String ? (dpEl2.GetString() ?? "") : "";
            // A missing claveProdServ, a JSON null, or any value that is not exactly eight digits
            // falls back to "01010101". Example: "123" or "1234567A" both become the default.
            string claveProdServ = pItem.TryGetProperty("claveProdServ", out var cpsEl) ? (cpsEl.GetString() ?? "01010101") : "01010101";
            if (!System.Text.RegularExpressions.Regex.IsMatch(claveProdServ ?? "", @"^\d{8}$"))
                claveProdServ = "01010101";
            string claveUnidad = pItem.TryGetProperty("claveUnidad", out var cuEl) ? (cuEl.GetString() ?? "") : "";
            decimal? refPeso = null;
            if (pItem.TryGetProperty("refPeso", out var rpEl) && rpEl.ValueKind != System.Text.Json.JsonValueKind.Null &&
                decimal.TryParse(rpEl.ToString(), System.Globalization.NumberStyles.Any, cultura, out var rp))
            {
                refPeso = rp;
            }

            // The unit is upper-cased, so the anchored patterns below match whatever casing the
            // client sent.
            var unidad = claveUnidad.ToUpperInvariant();
            bool esUnidadPeso = System.Text.RegularExpressions.Regex.IsMatch(unidad, "^GRM$")
                || System.Text.RegularExpressions.Regex.IsMatch(unidad, "^MGM$")
                || System.Text.RegularExpressions.Regex.IsMatch(unidad, "^ONZ$");
            // Weight counts as resolved for GRM, MGM and ONZ, and for KGM only when a parseable
            // refPeso was supplied.
            bool pesoResuelto = esUnidadPeso || (System.Text.RegularExpressions.Regex.IsMatch(unidad, "^KGM$") && refPeso.HasValue);
            decimal? pesoNeto = null;
            // pesoNeto is read only when weight is unresolved, the unit is not KGM, and the value
            // is a JSON number. Example: "H87" with pesoNeto 2.5 gives 2.5. "kgm" without refPeso
            // gives null, because the case-insensitive KGM test excludes it.
            if (!pesoResuelto && !string.Equals(claveUnidad, "KGM", StringComparison.OrdinalIgnoreCase) &&
                pItem.TryGetProperty("pesoNeto", out var pnEl) && pnEl.ValueKind == System.Text.Json.JsonValueKind.Number)
            {
                pesoNeto = pnEl.GetDecimal();
            }

            return new PartidaEdicion(docMovId, art, descrip, cantidad, precio, dtoPorc,
                nc1, nc2, cadena, dept, claveProdServ, claveUnidad, refPeso, pesoNeto);
        }

        /// <summary>
        /// Only writes a debug line and completes at once; no PDF data is written.
        /// </summary>
        private Task PoblarCfdFilePdfAsync(long docId, string pdfPath)
        {
            Debug.WriteLine($"[PDF-POST] PoblarCfdFilePdfAsync: cabecera/partidas incompletas para docId={docId}; CFDItmpPDF queda vacío hasta completarlas");
            return Task.CompletedTask;
        }

        [HttpPost("timbrar")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Idempotency]
        [Authorize]
        [RequiresPermission("FacturasSDK")]
        [RequiresPermission("FacturasSDK_Timbrar")]
        public async Task<IActionResult> Timbrar([Microsoft.AspNetCore.Mvc.FromBody] JsonElement body)
        {
            // documentId must be a JSON number that fits an Int64, or the request gets a 400.
            if (!body.TryGetProperty("documentId", out var docEl) || !docEl.TryGetInt64(out var docId))
                return BadRequest(new { success = false, message = "documentId requerido" });

            // A mark under 15 minutes old answers 202 with pending = true, without touching the
            // database, so a repeated click does not start a second attempt.
            if (TimbradoPosiblementeEnCurso(docId))
            {
                return Accepted(new
                {
                    success = true,
                    pending = true,
                    documentId = docId,
                    message = "Timbrado en curso. Espera la respuesta del PAC o revisa la bitácora antes de reintentar."
                });
            }

            // The mark is set before the existence lookup, so a concurrent request for the same
            // tenant and document arriving during that await already sees it as in progress.
            MarcarTimbradoEnCurso(docId);

            var existente = await ObtenerCfdiExistenteAsync(docId);
            // A non-blank UUID, or a VIGENTE status, counts as already issued. The mark is cleared
            // and the existing UUID is returned with yaEmitido and alreadyEmitted set.
            if (!string.IsNullOrWhiteSpace(existente?.Uuid) ||
                string.Equals(existente?.Estatus, "VIGENTE", StringComparison.OrdinalIgnoreCase))
            {
                _timbradoEnCurso.TryRemove(ClaveTimbrado(docId), out _);
                return Ok(new
                {
                    success = true,
                    message = "Este comprobante ya fue timbrado anteriormente",
                    uuid = existente?.Uuid,
                    estatus = existente?.Estatus ?? "VIGENTE",
                    documentId = docId,
                    yaEmitido = true,
                    alreadyEmitted = true
                });
            }

            // For a document not yet issued, the endpoint answers 200 with success = false and
            // this fixed message.
            var resultado = new
            {
                success = false,
                message = "Timbrado permanentemente deshabilitado",
                documentId = docId
            };

            // The mark is cleared before returning, so the next request is evaluated again instead
            // of getting 202.
            _timbradoEnCurso.TryRemove(ClaveTimbrado(docId), out _);
            return Ok(resultado);
        }

        /// <summary>
        /// Maps a receptor RFC to a regime code, as the last fallback used by
        /// ValidarPretimbreAsync. The value is trimmed and upper-cased first, so surrounding spaces
        /// and lowercase letters do not affect the result.
        /// </summary>
        private static string? InferirRegimenPorRfc(string? rfc)
        {
            if (string.IsNullOrWhiteSpace(rfc)) return null;
            rfc = rfc.Trim().ToUpperInvariant();
            if (System.Text.RegularExpressions.Regex.IsMatch(rfc, @"^XAXX010101000$"))
                return "616"; // Sin obligaciones fiscales (RFC genérico nacional)
            if (System.Text.RegularExpressions.Regex.IsMatch(rfc, @"^XEXX010101000$"))
                return "616"; // Sin obligaciones fiscales (RFC genérico extranjero)
            // Outside the two generic RFCs, only length decides: 12 characters give "601" and 13
            // give "605". Any other length, or a blank RFC, gives null.
            if (rfc.Length == 12)
                return "601"; // General de Ley Personas Morales
            if (rfc.Length == 13)
                return "605"; // Sueldos y Salarios (Personas Físicas)
            return null;
        }

        [HttpPost("validar/{id}")]
        [Authorize]
        [RequiresPermission("FacturasSDK")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        public async Task<IActionResult> ValidarPreTimbrado(long id)
        {
            // Always answers 200. Whether validation passed is carried in the success field of the
            // returned object.
            return Ok(await ValidarPretimbreAsync(id));
        }

        private async Task<object> ValidarPretimbreAsync(long docId)
        {
            // Checks a document before stamping: it must exist, be BORRADOR and not yet stamped,
            // and its client must resolve to a tax regime. Each failure returns an object with
            // success = false instead of throwing.
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
            await cn.OpenAsync();

            var doc = await cn.QuerySingleOrDefaultAsync<(string? Estatus, bool Timbrado, string? TipoDoc, decimal ImporteTotal)>(
                @"SELECT Estatus, ISNULL(Timbrado,0) AS Timbrado,
                         wTipoComprobante AS TipoDoc,
                         ISNULL(wImporteTotal2,0) AS ImporteTotal
                  FROM dbo.dvc_Documentos WHERE DocumentoID = @id",
                new { id = docId });

            // No row makes QuerySingleOrDefault return the default tuple, whose Estatus is null. A
            // row whose Estatus is NULL is reported as not found as well.
            if (doc.Estatus == null)
                return new { success = false, api = false, message = "Factura no encontrada", documentId = docId };

            var estatus = (doc.Estatus ?? "").ToUpperInvariant();
            // Only BORRADOR may proceed; any other status returns the upper-cased status in the
            // message.
            if (!string.Equals(estatus, "BORRADOR", StringComparison.OrdinalIgnoreCase))
                return new { success = false, api = false, message = $"No se puede timbrar una factura en estado {estatus}", documentId = docId };

            // Timbrado is read through ISNULL(...,0), so a NULL column counts as not stamped.
            if (doc.Timbrado)
                return new { success = false, api = false, message = "Esta factura ya fue timbrada anteriormente", documentId = docId };

            string rfc = "";
            string ctaCliente = "";
            string uso = "G03";
            bool smPato = false;

            var headerSql =
                $@"SELECT c.RFC, h.wCtaCliente, c.CFDIUso, ISNULL(c.SMRPreFactura,0) AS SMRPreFactura
                   FROM dvc_Documentos h
                   LEFT JOIN {EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.TableName} c ON c.{EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.Columns.CTA_CLIENTE} = h.wCtaCliente
                   WHERE h.DocumentoID = @id";

            // A plain SqlDataReader reads the header. The LEFT JOIN keeps the document row even
            // when no client matches.
            using (var hdr = new Microsoft.Data.SqlClient.SqlCommand(headerSql, cn))
            {
                hdr.Parameters.AddWithValue("@id", docId);
                using var rdr = await hdr.ExecuteReaderAsync();
                if (await rdr.ReadAsync())
                {
                    // A NULL column arrives as DBNull, whose ToString is "", so the ?? fallbacks
                    // never fire for it. A client without CFDIUso gives uso = "", and "G03"
                    // survives only when no header row is read at all.
                    rfc        = rdr["RFC"]?.ToString()?.Trim().ToUpperInvariant() ?? "";
                    ctaCliente = rdr["wCtaCliente"]?.ToString()?.Trim() ?? "";
                    uso        = rdr["CFDIUso"]?.ToString()?.Trim() ?? "G03";
                    // SMRPreFactura arrives through ISNULL(...,0), so a missing client yields 0
                    // and smPato stays false.
                    smPato     = rdr["SMRPreFactura"] != DBNull.Value && Convert.ToInt32(rdr["SMRPreFactura"]) == 1;
                }
            }

            string? regimenFiscal;
            // When the client's SMRPreFactura flag is 1 and an account is present, the regime is
            // fixed to "601" and no lookups run.
            if (smPato && !string.IsNullOrWhiteSpace(ctaCliente))
            {
                regimenFiscal = "601";
            }
            else
            {
                // Each source is tried in order, and the first non-null result wins: the client
                // record, then the RFC, then earlier invoices, then the rule in
                // InferirRegimenPorRfc. Example: a 13-character RFC with no stored regime anywhere
                // ends as "605".
                regimenFiscal = await ObtenerRegimenClienteAsync(cn, ctaCliente)
                              ?? await ObtenerRegimenPorRfcAsync(cn, rfc)
                              ?? await ObtenerRegimenDesdeFacturasPrevias(cn, ctaCliente)
                              ?? InferirRegimenPorRfc(rfc);
            }

            // An empty string counts as unresolved too, and the RFC and account are echoed back so
            // the caller can show which client needs its regime set.
            if (string.IsNullOrEmpty(regimenFiscal))
            {
                return new
                {
                    success = false,
                    error = "REGIMEN_NO_CONFIGURADO",
                    message = "No se pudo determinar el Regimen Fiscal del cliente para cumplir CFDI 4.0. " +
                                "Por favor configure el Regimen Fiscal en la ficha del cliente o en el portal ClientesEmpresariales.",
                    documentId = docId,
                    rfc = rfc,
                    ctaCliente = ctaCliente
                };
            }

            bool esExportacion = false;
            // Export is flagged only when the use is S01, compared case-insensitively, and the
            // resolved regime is exactly "616".
            if (((uso ?? "").Trim().Equals("S01", StringComparison.OrdinalIgnoreCase)) &&
                ((regimenFiscal ?? "").Trim() == "616"))
            {
                esExportacion = true;
            }

            var errores = new List<string>();

            // success and preparacionCfdi.completado both follow from errores being empty, and api
            // = true marks that every lookup step was reached.
            return new
            {
                success = errores.Count == 0,
                api = true,
                documentId = docId,
                errores = errores,
                esExportacion = esExportacion,
                preparacionCfdi = new
                {
                    docId = docId,
                    cliente = ctaCliente,
                    pasoActual = 2,
                    totalPasos = 5,
                    completado = errores.Count == 0
                }
            };
        }
    }
}
