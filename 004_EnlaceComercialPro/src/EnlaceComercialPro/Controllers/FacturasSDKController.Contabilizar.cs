/*
 * Posts an accounting entry (póliza) for each document in a request batch. Each document gets its
 * own SQL transaction: it checks for an existing entry with the same reference and definition,
 * loads the document, asks PolizaDefinitionEngine for the lines and their balance check, numbers
 * the entry under an application lock, and inserts the header, the lines and the line-to-document
 * links before committing. One open connection and the definition metadata, resolved once, are
 * shared by every document in turn. Failures for a document roll back only that document and add a
 * message to errores. After the loop, the success count and those messages decide the HTTP status.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Only the listed roles reach this action. The body must hold a documentIds array of
        /// integers and may hold polizaDefinitionId.
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("contabilizar")]
        public async Task<IActionResult> Contabilizar([FromBody] JsonElement body)
        {
            // Takes the first 8 hex characters of a new GUID in "N" format (no dashes) and stamps
            // them on every log line of this request, so one batch's entries can be grouped.
            var correlationId = Guid.NewGuid().ToString("N")[..8];

            // Looks for the custom "UserId" claim first and falls back to the standard
            // name-identifier claim. The value ends up in CreatedBy and UserID of every header
            // inserted.
            var userIdClaim = User.FindFirst("UserId")?.Value
                           ?? User.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier")?.Value;
            // Rejects a missing, non-numeric, zero or negative id with 401 before any database
            // work. For example "abc" or "0" never opens a connection.
            if (!long.TryParse(userIdClaim, out long userId) || userId <= 0)
            {
                _logger.LogWarning("[{Cid}] Contabilizar rechazado: usuario sin UserId válido en claims", correlationId);
                return Unauthorized(new { message = "Sesión inválida. Vuelva a iniciar sesión." });
            }

            try
            {
                // A missing documentIds property or a non-integer element throws and ends in the
                // outer catch as a 500. An empty array skips the loop and returns Ok with success
                // false. A repeated id is processed again, and the existence check rejects it once
                // the first copy has committed.
                var docIds = body.GetProperty("documentIds").EnumerateArray()
                                 .Select(x => x.GetInt64()).ToList();
                // Falls back to definition 31 when the property is absent. A present but
                // non-integer value throws to the outer catch.
                int defId = body.TryGetProperty("polizaDefinitionId", out var defProp) ? defProp.GetInt32() : 31;

                int exitos = 0;
                List<string> errores = new();

                _logger.LogInformation("[{Cid}] Contabilizar: {Count} documentos, DefID={DefId}", correlationId, docIds.Count, defId);

                // This single connection serves the whole batch. Transactions are opened on it one
                // after another, and each is disposed at the end of its iteration.
                using var db = new SqlConnection(_connectionString);
                await db.OpenAsync();

                // The metadata is resolved once, so every document shares the same TipoPolizaID
                // and Diario. A failure here aborts the batch with 500 before any document is
                // touched.
                var defMeta = await PolizaDefinitionEngine.ObtenerDefinitionMetaAsync(db, defId, null);
                _logger.LogInformation("[{Cid}] Definición resuelta: TipoPolizaID={Tipo}, Diario={Diario}",
                    correlationId, defMeta.TipoPolizaID, defMeta.Diario);

                foreach (var id in docIds)
                {
                    // A per-document transaction means a failure rolls back only that document's
                    // rows, and the loop moves on to the next id.
                    using var trx = db.BeginTransaction();

                    try
                    {
                        // Verificar si ya existe póliza con esta definición
                        var exists = await db.QueryFirstOrDefaultAsync<long?>(@"SELECT TOP 1 PolizaID FROM accPoliza WITH(UPDLOCK,HOLDLOCK)
                              WHERE Reference = @refExpected AND PolizaDefinitionID = @defId AND DeletedOn IS NULL",
                            new { refExpected = $"DocumentID{id}", defId }, trx);

                        // The UPDLOCK and HOLDLOCK hints in the previous query keep that key range
                        // locked until this transaction ends. A concurrent request for the same
                        // document and definition waits there instead of also finding no row. The
                        // reference text matches what the header insert writes.
                        if (exists != null)
                        {
                            // Rolling back releases the range lock before moving on.
                            trx.Rollback();
                            errores.Add($"Doc {id}: Ya tiene póliza con definición {defId} (PolizaID: {exists.Value})");
                            continue;
                        }

                        // The read uses NOLOCK, and a null Rate becomes 1. The INNER JOIN means a
                        // document without a matching business entity is reported as not found.
                        var doc = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                            SELECT d.DocumentID, d.DocumentTypeID,
                                ISNULL(d.FolioPrefix, '') + ISNULL(d.Folio, '') AS DocFolio, 
                                d.DateDocument, d.BusinessEntityID,
                                b.OfficialName as BusinessEntityName,
                                d.Total, d.SubTotal as Subtotal, d.TotalTax,
                                d.CurrencyID, ISNULL(d.Rate, 1) as TipCamb
                            FROM docDocument d WITH(NOLOCK)
                            INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON d.BusinessEntityID = b.BusinessEntityID
                            WHERE d.DocumentID = @id", new { id }, trx);

                        if (doc == null) { trx.Rollback(); errores.Add($"Doc {id}: No encontrado"); continue; }
                        // A zero or negative total is rejected without generating lines.
                        if (doc.Total <= 0) { trx.Rollback(); errores.Add($"Doc {id}: Total es 0"); continue; }

                        // Lines are generated inside the same transaction, so anything the engine
                        // reads or writes shares its rollback.
                        var lineas = await PolizaDefinitionEngine.GenerarLineasAsync(db, id, defId, trx);

                        // An empty line list leaves nothing to post, so the document is rolled
                        // back and reported.
                        if (!lineas.Any())
                        {
                            trx.Rollback();
                            errores.Add($"Doc {id}: No se generaron líneas de póliza (verificar definición {defId})");
                            continue;
                        }

                        // Validar cuadre
                        PolizaDefinitionEngine.ValidarCuadre(lineas);
                        // Reaching this log means ValidarCuadre returned without throwing. The
                        // logged Debe and Haber are plain sums over the lines.
                        _logger.LogInformation("[{Cid}] Doc {DocId}: Cuadre OK, {N} líneas, Debe={D:F2}, Haber={H:F2}",
                            correlationId, id, lineas.Count, lineas.Sum(l => l.Debe), lineas.Sum(l => l.Haber));

                        // Construir concepto y referencia
                        var concepto = $"{doc.DocFolio} (ID{doc.DocumentID}) - {doc.BusinessEntityName}";
                        // Truncates to the first 100 characters; a 130-character concept keeps
                        // only its first 100.
                        if (concepto.Length > 100) concepto = concepto.Substring(0, 100);
                        // This text goes on every transaction line. The header's Reference is
                        // DocumentID plus the id instead.
                        var referencia = $"No.{doc.DocFolio}";

                        // Calcular consecutivo
                        int ejercicio = ((DateTime)doc.DateDocument).Year;
                        // Numbering is per type, year and month of the document's own date, not of
                        // the current date.
                        int periodo = ((DateTime)doc.DateDocument).Month;
                        int tipo = defMeta.TipoPolizaID;

                        // The Transaction lock owner holds the lock until commit or rollback,
                        // waiting up to 5000 ms. For tipo 3 and period 7 of a given year, the key
                        // is PolizaNum:T3:E<year>:P7, so only requests for the same type, year and
                        // month serialize.
                        var lockResult = await db.ExecuteScalarAsync<int>(@"DECLARE @r int; EXEC @r = sp_getapplock @Resource = @key, @LockMode = 'Exclusive', 
                              @LockOwner = 'Transaction', @LockTimeout = 5000; SELECT @r;",
                            new { key = $"PolizaNum:T{tipo}:E{ejercicio}:P{periodo}" }, trx);
                        // A negative result means the lock was not granted (timeout, cancellation,
                        // deadlock or error). The exception lands in the general catch, which
                        // rolls back and records the message.
                        if (lockResult < 0)
                            throw new InvalidOperationException("No se pudo obtener el bloqueo de numeración, reintentar");

                        // Takes the highest non-deleted number plus one: existing 1, 2 and 5 give
                        // 6, and none gives 1. A second request holding the same lock key waits
                        // for the first commit, so both never read the same maximum.
                        var siguienteNum = await db.ExecuteScalarAsync<long>(@"SELECT ISNULL(MAX(Num),0)+1 FROM accPoliza 
                              WHERE Tipo=@t AND Ejercicio=@e AND Periodo=@p AND DeletedOn IS NULL",
                            new { t = tipo, e = ejercicio, p = periodo }, trx);

                        // ========================================
                        // INSERT CABECERA (con ID como OUTPUT)
                        // Capturamos PolizaID — NUNCA SCOPE_IDENTITY() entre queries
                        // ========================================
                        var poliza = await db.QuerySingleAsync<long>(@"
                            INSERT INTO accPoliza 
                            (Reference, Tipo, Num, Fecha, Concepto, EntityName, 
                             Ejercicio, Periodo, OwnedBusinessEntityID,
                             PolizaCancelacion, Diario, CreatedOn, CreatedBy, UserID,
                             PolizaDefinitionID, PolizaManual, DocumentID)
                            OUTPUT INSERTED.PolizaID
                            VALUES 
                            (@reference, @tipo, @num, @fecha, @concepto, @entity, 
                             @ejercicio, @periodo, @empresaId,
                             0, @diario, GETDATE(), @userId, @userId,
                             @defId, 0, @docId)",
                            new
                            {
                                reference = $"DocumentID{id}",
                                tipo,
                                num = siguienteNum,
                                fecha = (DateTime)doc.DateDocument,
                                concepto,
                                entity = (string)doc.BusinessEntityName,
                                ejercicio,
                                periodo,
                                empresaId = _empresaId,
                                diario = defMeta.Diario,
                                userId,
                                defId,
                                docId = id
                            }, trx);

                        // The header was written with PolizaCancelacion and PolizaManual at 0. Its
                        // id comes from the OUTPUT clause of that same insert.
                        _logger.LogInformation("[{Cid}] Doc {DocId}: Cabecera insertada PolizaID={Pid}, Num={Num}",
                            correlationId, id, poliza, siguienteNum);

                        // ========================================
                        // INSERT TRANSACCIONES (con ID explícito, NO SCOPE_IDENTITY)
                        // ========================================
                        int txCount = 0, compCount = 0;
                        // Each line is inserted and then immediately linked to the source
                        // document, so txCount and compCount end up equal.
                        foreach (var l in lineas)
                        {
                            // Every line gets the document's single exchange rate and the header's
                            // Diario. NumCtaAlias repeats the account number, and the
                            // foreign-currency amounts are sent as double.
                            var txId = await db.QuerySingleAsync<long>(@"
                                INSERT INTO accPolizaTransaccion 
                                (PolizaID, NumCta, NombreCta, NumCtaAlias, Concepto, 
                                 Debe, Haber, DebeME, HaberME,
                                 Moneda, TipCamb, Diario, AccountingCatalogID, Referencia)
                                OUTPUT INSERTED.PolizaTransaccionID
                                VALUES (@pid, @numCta, @nombreCta, @numCtaAlias, @conc, 
                                 @debe, @haber, @debeME, @haberME,
                                 @moneda, @tc, @diario, @catId, @referencia)",
                                new
                                {
                                    pid = poliza,
                                    numCta = l.Cuenta,
                                    nombreCta = l.NombreCta,
                                    numCtaAlias = l.Cuenta,
                                    conc = concepto,
                                    debe = l.Debe,
                                    haber = l.Haber,
                                    debeME = (double)l.DebeME,
                                    haberME = (double)l.HaberME,
                                    moneda = l.Moneda,
                                    tc = (double)(doc.TipCamb ?? 1),
                                    diario = defMeta.Diario,
                                    catId = l.CatalogID,
                                    referencia
                                }, trx);
                            // Counted only after the insert returned an id.
                            txCount++;

                            // This comprobante row ties the new transaction line back to the
                            // document being posted.
                            await db.ExecuteAsync(@"INSERT INTO accPolizaTransaccionComprobante 
                                  (PolizaTransaccionID, DocumentID) VALUES (@txId, @docId)",
                                new { txId, docId = id }, trx);
                            // Tracks links for the commit log.
                            compCount++;
                        }

                        // Committing here releases both the numbering lock and the range lock from
                        // the existence check.
                        trx.Commit();
                        // Incremented only after a successful commit, so it counts persisted
                        // entries.
                        exitos++;
                        _logger.LogInformation("[{Cid}] Doc {DocId}: COMMIT exitoso. PolizaID={Pid}, {Tx} transacciones, {Comp} comprobantes",
                            correlationId, id, poliza, txCount, compCount);

                        // ========================================
                        // XML SIFEI — FIRE AND FORGET (DESPUÉS DEL COMMIT)
                        // El XML es accesorio, NO bloquea la contabilidad
                        // ========================================
                        var capturedPolizaId = poliza;
                        // Runs after the commit, and the response does not wait for it. Its
                        // failure is only logged, and the posted entry stays in place. It uses its
                        // own connection because the loop keeps using db for the next document.
                        _ = Task.Run(async () =>
                        {
                            try
                            {
                                // This connection is opened and disposed inside the task itself.
                                using var xmlDb = new SqlConnection(_connectionString);
                                await xmlDb.OpenAsync();
                                _logger.LogInformation("[{Cid}] Doc {DocId}: Generando XML SIFEI para PolizaID={Pid}",
                                    correlationId, id, capturedPolizaId);
                                await EnlaceComercialPro.Services.SIFEI.AccountingXmlEngine.GenerateXmlAsync(xmlDb, capturedPolizaId);
                            }
                            catch (Exception xmlEx)
                            {
                                // The entry is already committed here, so the log asks for the XML
                                // to be generated manually later.
                                _logger.LogError(xmlEx, "[{Cid}] Doc {DocId}: XML SIFEI falló (PolizaID={Pid}) — Póliza OK, generar manual después",
                                    correlationId, id, capturedPolizaId);
                            }
                        });
                    }
                    catch (PolizaDescuadradaException ex)
                    {
                        // Every catch rolls back the current document only and records a message;
                        // the loop then continues.
                        trx.Rollback();
                        _logger.LogWarning("[{Cid}] Doc {DocId}: Descuadrada – {Msg}", correlationId, id, ex.Message);
                        errores.Add($"Doc {id}: {ex.Message}");
                    }
                    catch (PolizaYaExisteException ex)
                    {
                        trx.Rollback();
                        errores.Add($"Doc {id}: {ex.Message}");
                    }
                    catch (SqlException ex) when (ex.Number == 2601 || ex.Number == 2627)
                    {
                        // 2601 and 2627 are SQL Server duplicate-key errors from a unique index or
                        // a unique or primary-key constraint.
                        trx.Rollback();
                        _logger.LogWarning("[{Cid}] Doc {DocId}: Violación unique/PK – {Msg}", correlationId, id, ex.Message);
                        errores.Add($"Doc {id}: Póliza duplicada (constraint)");
                    }
                    catch (SqlException ex) when (ex.Number == 1205)
                    {
                        // 1205 marks this transaction as a deadlock victim. There is no automatic
                        // retry; the message asks the caller to retry.
                        trx.Rollback();
                        _logger.LogError(ex, "[{Cid}] Doc {DocId}: Deadlock victim", correlationId, id);
                        errores.Add($"Doc {id}: Conflicto de concurrencia, reintentar");
                    }
                    catch (Exception ex)
                    {
                        // Catches everything else, including the lock-not-granted exception and
                        // errors while reading dynamic columns.
                        trx.Rollback();
                        _logger.LogError(ex, "[{Cid}] Doc {DocId}: Error inesperado", correlationId, id);
                        errores.Add($"Doc {id}: {ex.Message}");
                    }
                }

                // Respuesta apropiada según resultados
                if (exitos == 0 && errores.Any(e => e.Contains("Descuadrada")))
                    return UnprocessableEntity(new { success = false, message = "Ninguna póliza generada por descuadre.", errores });

                // Reached only when nothing succeeded and no message contains "Descuadrada". Any
                // single message about an existing or duplicate entry yields 409, even when mixed
                // with other errors.
                if (exitos == 0 && errores.Any(e => e.Contains("Ya tiene póliza") || e.Contains("duplicada")))
                    return Conflict(new { success = false, message = "Todas las facturas ya tienen póliza.", errores });

                // Any other outcome returns 200. With 3 documents, 2 posted and 1 not found,
                // success is true and errores has one entry; when all fail for other reasons,
                // success is false.
                return Ok(new
                {
                    success = exitos > 0,
                    message = $"Se generaron {exitos} pólizas correctamente.",
                    errores
                });
            }
            catch (Exception ex)
            {
                // Reached for a bad body, connection failures or failures in the definition
                // lookup. Documents committed earlier in the loop are not undone.
                _logger.LogCritical(ex, "[{Cid}] Error masivo en Contabilizar", correlationId);
                return StatusCode(500, new { success = false, message = "Error masivo: " + ex.Message });
            }
        }
    }
}
