/*
 * Turns a posted list of invoice IDs into accounting journal entries, one per invoice, and reports
 * the outcome for each invoice in a single response. The action first resolves the caller, the
 * entry definition and shared accounting settings once, on one open connection. It then loops over
 * the IDs and gives each invoice its own transaction, so a failure rolls back only that invoice
 * and is recorded as an error string. After each commit it writes an audit record and tries a
 * cross-database sync under a per-entry lock; neither step can undo the committed entry. The final
 * HTTP status depends on the success count and on the text of the collected errors.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using static EnlaceComercialPro.Services.PolizaDefinitionEngine;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Helpers;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    // ------------------------------------------------------------------
    // POST /api/facturas-sdk/generar-polizas
    //
    // Genera una póliza contable por cada factura en la lista 'ids'.
    // Usa las reglas de PolizaVentaReglas y ContabilidadPolizaHelpers.
    //
    // Body:
    //   ids              : number[]  — FacturaIDs a procesar
    //   definicionPolizaID: number? — si se omite, toma la definición
    //                                 que aplica a facturas de cliente
    //
    // Respuesta por factura procesada:
    //   docId, polizaId, num, sincronizada (bool), mensaje
    // ------------------------------------------------------------------
    [HttpPost("generar-polizas")]
    public async Task<IActionResult> GenerarPolizas([FromBody] JsonElement body)
    {
        // codigo closure: identifica cada invocacion del endpoint en los logs
        // para distinguir requests concurrentes y diagnosticar duplicados.
        var codigo = Guid.NewGuid().ToString("N")[..8];

        // The "emp_id" claim is preferred, and the name identifier claim is used only when emp_id
        // is absent.
        var claimValue = User.FindFirst("emp_id")?.Value ?? User.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
        // A missing, non-numeric, zero or negative value ends in 401 before the body is parsed or
        // the database is touched.
        if (!long.TryParse(claimValue, out var empId) || empId <= 0)
        {
            _logger.LogWarning("[GenerarPolizas {Codigo}] No se pudo resolver identidad del usuario (emp_id / NameIdentifier)", codigo);
            return Unauthorized(new { error = "No se pudo resolver la identidad del usuario" });
        }

        // Anything thrown outside the per-invoice handlers, including a malformed body, falls
        // through to the outer catch and returns 500.
        try
        {
            // "ids" is required and must be an array of integers. Duplicates are kept, so an
            // invoice listed twice is processed twice, and the second pass is stopped by the
            // existing-entry check.
            var ids = body.GetProperty("ids").EnumerateArray().Select(x => x.GetInt64()).ToList();
            // definicionPolizaID is optional, but when it is present it must be an integer.
            int? definicionParam = body.TryGetProperty("definicionPolizaID", out var defProp) ? defProp.GetInt32() : null;

            int generadas = 0;
            int sincronizadas = 0;
            var errores = new List<string>();
            var resultados = new List<object>();

            // One connection serves setup, every invoice transaction, the audit writes and the
            // sync lock calls, so they all run strictly one after another.
            using var conn = new SqlConnection(_connectionString);
            await conn.OpenAsync();

            int definicionId;
            if (definicionParam.HasValue)
            {
                definicionId = definicionParam.Value;
            }
            else
            {
                // Without an explicit ID, the definition picked by PrimeraDefinicionFacturaCliente
                // is used. If none exists, the whole request gets a 400 rather than one error per
                // invoice.
                var definiciones = await PolizaVentaReglas.GetDefinicionesAsync(conn);
                var primera = PolizaVentaReglas.PrimeraDefinicionFacturaCliente(definiciones);
                if (!primera.HasValue)
                    return BadRequest(new { success = false, mensaje = "No hay una definición de póliza activa para facturas de cliente. Indique definicionPolizaID." });
                definicionId = primera.Value;
            }

            _logger.LogInformation("[GenerarPolizas {Codigo}] Inicio: {Total} facturas, definición {DefinicionId}", codigo, ids.Count, definicionId);

            // An ID passed in the body gets the same existence and applicability checks as one
            // chosen automatically.
            var defInfo = await ContabilidadPolizaHelpers.GetDefinicionPolizaInfoAsync(conn, definicionId, null);
            if (defInfo == null)
                return BadRequest(new { success = false, mensaje = $"La definición de póliza {definicionId} no existe o está inactiva." });
            if (!defInfo.AplicaFacturaCliente)
                return BadRequest(new { success = false, mensaje = $"La definición {definicionId} ({defInfo.Nombre}) no aplica a facturas de cliente." });

            // The accounting user, the rounding line, the BD_COMERCIAL parameter, the definition
            // metadata and the concept template are read once, outside any transaction, and reused
            // for every invoice.
            long usuarioContableId;
            try
            {
                usuarioContableId = await ContabilidadPolizaHelpers.GetUsuarioContableIdAsync(conn, null);
            }
            catch (PolizaConfiguracionException ex)
            {
                // A configuration problem found during setup stops the whole batch with 422,
                // because no invoice could be posted without these values.
                return UnprocessableEntity(new { success = false, mensaje = ex.Message });
            }

            // Passed unchanged to GenerarLineasAsync; it is null when the setting is absent.
            var modoCuentas = _config["PolizasVenta:ModoCuentas"];

            PolizaLinea lineaRedondeo;
            try
            {
                lineaRedondeo = await ContabilidadPolizaHelpers.GetLineaRedondeoAsync(conn, _config["PolizasVenta:CuentaRedondeo"], null);
            }
            catch (PolizaConfiguracionException ex)
            {
                return UnprocessableEntity(new { success = false, mensaje = ex.Message });
            }

            // This parameter is handed to GetFacturaAsync for every invoice lookup.
            var bdComercial = await ContabilidadPolizaHelpers.GetParametroAsync(conn, "BD_COMERCIAL", null);
            var meta = await FacturasPolizaDatos.GetDefinicionMetaAsync(conn, definicionId, null);
            var plantillaConcepto = await ContabilidadPolizaHelpers.GetPlantillaConceptoAsync(conn, definicionId);

            _logger.LogInformation("[GenerarPolizas {Codigo}] TipoPoliza={TipoPolizaId} Diario={Diario}", codigo, meta.TipoPolizaID, meta.Diario);

            // Each pass ends one of two ways: a rollback plus an error string, or a commit plus an
            // entry in resultados.
            foreach (var facturaId in ids)
            {
                // The transaction covers the checks, the folio draw and the inserts for this
                // invoice only, so invoices committed earlier stay committed whatever happens
                // later.
                using var tx = conn.BeginTransaction();
                try
                {
                    // An entry already tied to this invoice and definition is reported with its
                    // definition name and entry ID. Its "ya existe" wording later counts toward
                    // the 409 response.
                    var existente = await FacturasPolizaDatos.GetPolizaExistenteAsync(conn, tx, facturaId, definicionId);
                    if (existente != null)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: ya existe póliza para la definición {existente.DefId}"
                            + (string.IsNullOrWhiteSpace(existente.Definicion) ? "" : " (" + existente.Definicion.Trim() + ")")
                            + $" (póliza {existente.PolizaId})");
                        continue;
                    }

                    // The row is dynamic, so each field is cast or converted where it is used. A
                    // missing field fails only at run time and lands in the generic catch.
                    dynamic factura = await FacturasPolizaDatos.GetFacturaAsync(conn, tx, facturaId, bdComercial);
                    if (factura == null)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: factura no encontrada");
                        continue;
                    }

                    // Flags are converted through object to int, so 1 means set and any other
                    // value means not set.
                    if (Convert.ToInt32((object)factura.Contabilizada) == 1)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: la factura ya está contabilizada");
                        continue;
                    }

                    // CoincideDefinicion comes from the invoice query and must be 1 for the
                    // document type to match this definition.
                    if (Convert.ToInt32((object)factura.CoincideDefinicion) != 1)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: el tipo de documento no corresponde a la definición {definicionId}.");
                        continue;
                    }

                    bool cancelada = Convert.ToInt32((object)factura.Cancelada) == 1;
                    // A cancelled invoice may be posted only with a cancellation definition, and
                    // an active one only with a non-cancellation definition. The two checks
                    // together cover both mismatches.
                    if (cancelada && !defInfo.EsCancelacion)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: la factura está cancelada y la definición no es de cancelación");
                        continue;
                    }
                    if (!cancelada && defInfo.EsCancelacion)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: la definición es de cancelación pero la factura no está cancelada");
                        continue;
                    }

                    // A zero or negative total is rejected before any lines are built.
                    if (factura.Total <= 0)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: total en cero");
                        continue;
                    }

                    // Lines are generated inside the same transaction, so the reads they make see
                    // the same state as the checks above.
                    var lineas = await PolizaVentaReglas.GenerarLineasAsync(conn, facturaId, definicionId, tx, modoCuentas);
                    if (!lineas.Any())
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: no se generaron movimientos (definición {definicionId})");
                        continue;
                    }

                    // Called only for its effect on lineas, since no return value is kept. A
                    // PolizaDescuadradaException thrown anywhere in this block is handled below.
                    PolizaVentaReglas.AjustarRedondeo(lineas, lineaRedondeo);

                    _logger.LogInformation("[GenerarPolizas {Codigo}] Doc {FacturaId}: {Lineas} líneas, Debe={Debe}, Haber={Haber}",
                        codigo, facturaId, lineas.Count, lineas.Sum(l => l.Debe), lineas.Sum(l => l.Haber));

                    // The concept text is built once and used both as the entry concept and as the
                    // concept of every movement.
                    string concepto = PolizaVentaReglas.ArmarConcepto(
                        plantillaConcepto,
                        (string)factura.Serie,
                        (string)factura.Folio,
                        (string)factura.RazonSocial,
                        facturaId,
                        (string)factura.UUID,
                        null);
                    // Stays null, so every movement is inserted without a segment.
                    string? segmento = null;

                    // Fiscal year and period come from the invoice date, not the current date. An
                    // invoice dated in month 3 posts to period 3 of its own year and appears as
                    // "03" in the audit text.
                    int ejercicio = ((DateTime)factura.Fecha).Year;
                    int periodo = ((DateTime)factura.Fecha).Month;
                    int tipoPolizaId = meta.TipoPolizaID;

                    // The code treats any negative status as an unavailable period and skips the
                    // invoice; zero and positive values go ahead.
                    int estadoPeriodo = await ContabilidadPolizaHelpers.ValidarPeriodoAbiertoAsync(conn, tx, tipoPolizaId, ejercicio, periodo);
                    if (estadoPeriodo < 0)
                    {
                        tx.Rollback();
                        errores.Add($"Doc {facturaId}: periodo contable no disponible (código {estadoPeriodo})");
                        _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: periodo no disponible ({Resultado})", codigo, facturaId, estadoPeriodo);
                        continue;
                    }

                    // The folio is drawn inside the transaction for this entry type, year and
                    // period, right before the insert that uses it.
                    long folio = await FacturasPolizaDatos.SiguienteFolioAsync(conn, tx, tipoPolizaId, ejercicio, periodo);

                    // The header records the invoice, type, folio, date, concept, UUID, year,
                    // period, accounting user, journal and definition.
                    long polizaId = await FacturasPolizaDatos.InsertarPolizaAsync(conn, tx, new FacturasPolizaDatos.PolizaNueva(
                        facturaId,
                        tipoPolizaId,
                        folio,
                        (DateTime)factura.Fecha,
                        concepto,
                        (string)factura.UUID,
                        ejercicio,
                        periodo,
                        usuarioContableId,
                        meta.Diario,
                        definicionId));

                    _logger.LogInformation("[GenerarPolizas {Codigo}] Doc {FacturaId}: póliza {PolizaId} creada con folio {Folio}", codigo, facturaId, polizaId, folio);

                    // These counters feed only the log line written after the commit.
                    int movimientos = 0;
                    int vinculos = 0;
                    foreach (var linea in lineas)
                    {
                        // The account is passed in both account positions. Null foreign-currency
                        // amounts and a null exchange rate are sent as 0.
                        long movimientoId = await FacturasPolizaDatos.InsertarMovimientoAsync(
                            conn, tx, polizaId,
                            linea.Cuenta, linea.NombreCta, linea.Cuenta,
                            concepto,
                            linea.Debe, linea.Haber,
                            (double)linea.DebeME, (double)linea.HaberME,
                            linea.Moneda, (double)linea.TipoCambio,
                            meta.Diario, linea.CatalogID, segmento);
                        movimientos++;

                        // Each movement is linked back to the invoice, so vinculos ends equal to
                        // movimientos.
                        await FacturasPolizaDatos.VincularMovimientoAsync(conn, tx, movimientoId, facturaId);
                        vinculos++;
                    }

                    // From this commit on the entry counts as generated. Audit and sync failures
                    // below only add log warnings or a sync message.
                    tx.Commit();
                    generadas++;

                    // Audit failures are logged and swallowed, so a committed entry is never
                    // reported as failed.
                    try
                    {
                        // The user name falls back to "#" plus the employee ID when the identity
                        // has no name.
                        await AuditoriaHelper.RegistrarAsync(
                            conn,
                            User?.Identity?.Name ?? $"#{empId}",
                            "GENERAR_POLIZA_FACTURA",
                            $"Póliza {polizaId} tipo {tipoPolizaId} folio {folio} ({ejercicio}/{periodo:00}) definición {definicionId} documento {(string)factura.Documento} (ID {facturaId})",
                            RequestHelpers.GetClientIp(HttpContext));
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "[GenerarPolizas {Codigo}] Doc {FacturaId}: no se pudo registrar auditoría de la póliza {PolizaId}", codigo, facturaId, polizaId);
                    }

                    _logger.LogInformation("[GenerarPolizas {Codigo}] Doc {FacturaId}: póliza {PolizaId} con {Movimientos} movimientos y {Vinculos} vínculos",
                        codigo, facturaId, polizaId, movimientos, vinculos);

                    bool sincronizada = false;
                    string? errorSync = null;
                    // The lock is taken before the try so the finally can tell whether there is
                    // anything to release; a negative result means the lock was not obtained.
                    int lockSync = await CrossDbPolizaSync.TryLockAsync(conn, polizaId);
                    try
                    {
                        try
                        {
                            // Without the lock, the entry is reported as unsynced and no retry is
                            // attempted.
                            if (lockSync < 0)
                            {
                                errorSync = "Sincronización en curso por otro proceso";
                                _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: no se obtuvo el bloqueo de sincronización ({Lock})", codigo, facturaId, lockSync);
                            }
                            else if (await CrossDbPolizaSync.YaSincronizadaAsync(conn, polizaId))
                            {
                                // An entry that was already synced counts the same as one synced
                                // now.
                                sincronizada = true;
                                _logger.LogInformation("[GenerarPolizas {Codigo}] Doc {FacturaId}: póliza ya sincronizada", codigo, facturaId);
                            }
                            else
                            {
                                // The sync receives the connection string rather than the shared
                                // connection, along with the user name.
                                var sync = await CrossDbPolizaSync.SincronizarAsync(_connectionString, polizaId, _logger, User?.Identity?.Name);
                                // A sync result reporting that the entry already existed is also
                                // counted as a success.
                                if (sync.Ok || sync.YaSincronizada)
                                {
                                    sincronizada = true;
                                    _logger.LogInformation("[GenerarPolizas {Codigo}] Doc {FacturaId}: sincronizada, folio {Folio}, guid {Guid}", codigo, facturaId, sync.Folio, sync.Guid);
                                }
                                else
                                {
                                    errorSync = sync.Error ?? "Error de sincronización sin detalle";
                                    _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: sincronización fallida (HTTP {Status}): {Error}", codigo, facturaId, sync.HttpStatusHint, errorSync);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // An exception during sync leaves the committed entry in place and
                            // only marks it as unsynced.
                            errorSync = "Excepción al sincronizar";
                            _logger.LogWarning(ex, "[GenerarPolizas {Codigo}] Doc {FacturaId}: excepción al sincronizar", codigo, facturaId);
                        }
                    }
                    finally
                    {
                        // The lock is released only when this call acquired it, and a failure to
                        // release it is only logged.
                        if (lockSync >= 0)
                        {
                            try
                            {
                                await CrossDbPolizaSync.LiberarLockAsync(conn, polizaId);
                            }
                            catch (Exception ex)
                            {
                                _logger.LogWarning(ex, "[GenerarPolizas {Codigo}] Doc {FacturaId}: no se pudo liberar el bloqueo de sincronización", codigo, facturaId);
                            }
                        }
                    }

                    // sincronizadas can never exceed generadas, because it is counted only after a
                    // commit.
                    if (sincronizada)
                        sincronizadas++;

                    // Exactly one result is added per committed entry. Its mensaje carries the
                    // sync error, or "motivo desconocido" when none was set.
                    resultados.Add(new
                    {
                        docId = facturaId,
                        polizaId,
                        num = folio,
                        sincronizada,
                        mensaje = sincronizada ? "Generada y sincronizada" : "Generada, sin sincronizar: " + (errorSync ?? "motivo desconocido")
                    });
                }
                catch (PolizaDescuadradaException ex)
                {
                    // Each handler rolls back only the current invoice and records an error, so
                    // the loop moves on to the next ID.
                    tx.Rollback();
                    _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: póliza descuadrada: {Mensaje}", codigo, facturaId, ex.Message);
                    errores.Add($"Doc {facturaId}: {ex.Message}");
                }
                catch (PolizaYaExisteException ex)
                {
                    tx.Rollback();
                    errores.Add($"Doc {facturaId}: {ex.Message}");
                }
                catch (PolizaConfiguracionException ex)
                {
                    tx.Rollback();
                    _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: error de configuración: {Mensaje}", codigo, facturaId, ex.Message);
                    errores.Add($"Doc {facturaId}: {ex.Message}");
                }
                catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
                {
                    // Duplicate-key errors from the inserts get "ya existe" wording, so they count
                    // toward the 409 rule below.
                    tx.Rollback();
                    _logger.LogWarning("[GenerarPolizas {Codigo}] Doc {FacturaId}: registro duplicado: {Mensaje}", codigo, facturaId, ex.Message);
                    errores.Add($"Doc {facturaId}: ya existe una póliza para esta factura (registro duplicado)");
                }
                catch (SqlException ex) when (ex.Number == 1205)
                {
                    // The message tells the client the lock conflict can be retried, and the
                    // exception is logged at error level.
                    tx.Rollback();
                    _logger.LogError(ex, "[GenerarPolizas {Codigo}] Doc {FacturaId}: bloqueo de base de datos", codigo, facturaId);
                    errores.Add($"Doc {facturaId}: bloqueo de base de datos, intente de nuevo");
                }
                catch (Exception ex)
                {
                    // The error text includes the request code, so a user's report can be matched
                    // to the logged exception.
                    tx.Rollback();
                    _logger.LogError(ex, "[GenerarPolizas {Codigo}] Doc {FacturaId}: error inesperado", codigo, facturaId);
                    errores.Add($"Doc {facturaId}: error inesperado (ref {codigo})");
                }
            }

            // Both status rules apply only when nothing was generated, and the configuration rule
            // is checked first. For example, three failed invoices where one has a configuration
            // message give 422, even if the other two were duplicates.
            if (generadas == 0 && errores.Any(e => e.Contains("configuración", StringComparison.OrdinalIgnoreCase)))
                return UnprocessableEntity(new { success = false, mensaje = "No se generaron pólizas: revise la configuración contable.", errores });

            // The match is ordinal and case-sensitive, on "ya existe" or "duplicad".
            if (generadas == 0 && errores.Any(e => e.Contains("ya existe") || e.Contains("duplicad")))
                return Conflict(new { success = false, mensaje = "No se generaron pólizas: las facturas ya tienen póliza.", errores });

            // Example: 5 entries generated and 3 synced give pendientesSync 2, and the message
            // ends with "(2 pendientes de sincronizar)".
            var pendientesSync = generadas - sincronizadas;
            // Mixed outcomes return 200. So does an empty or fully failed batch whose errors match
            // neither rule above, with success false when nothing was generated.
            return Ok(new
            {
                success = generadas > 0,
                mensaje = $"Pólizas generadas: {generadas}, sincronizadas: {sincronizadas}."
                    + (pendientesSync <= 0 ? "" : $" ({pendientesSync} pendientes de sincronizar)"),
                generadas,
                sincronizadas,
                pendientesSync,
                sincronizacion = resultados,
                errores
            });
        }
        catch (Exception ex)
        {
            // The client sees only a generic message here; the details stay in the log under the
            // request code.
            _logger.LogError(ex, "[GenerarPolizas {Codigo}] Error general", codigo);
            return StatusCode(500, new { success = false, message = "Error interno al generar pólizas" });
        }
    }
}
