/*
 * Builds the JSON payload for invoicing one accounting document by id. The header comes from a
 * bridge HTTP call, which may fail without stopping the request, merged with database rows.
 * Ownership is checked against the database row before any data is returned. The header is then
 * merged, docCabecera and docCfd rows are combined into cfd, and a fiscal concept label is
 * injected. Line items and taxes are read last. Any database failure outside the inner try blocks
 * becomes a 502.
 */
using System.Collections.Concurrent;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Text.Json;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
[HttpGet("bridge-document/{id:long}")]
public async Task<IActionResult> GetBridgeDocument(long id)
{
    var currentUser = User;
    // May be null; the ownership check below then forbids the request.
    long? userId = currentUser.EnlaceUserId();

    dynamic? bridgeDoc = null;
    dynamic? impuestos = null;
    dynamic? bridgeLineas = null;
    dynamic? cfd = null;
    bool bridgeFound = false;

    try
    {
        using var bridgeHttp = _bridgeFactory.Create();
        // A timeout throws, and the catch below swallows it, so a slow bridge only costs up to 15
        // seconds.
        bridgeHttp.Timeout = TimeSpan.FromSeconds(15);
        var bridgeResp = await bridgeHttp.GetAsync($"/documento?id={id}");
        if (bridgeResp.IsSuccessStatusCode)
        {
            var json = await bridgeResp.Content.ReadAsStringAsync();
            var result = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(json);
            // bridgeFound is set last, so a missing property makes GetProperty throw and the
            // document is still treated as not found.
            if (result.TryGetProperty("ok", out var okProp) && okProp.GetBoolean())
            {
                bridgeDoc = result.GetProperty("cabecera");
                impuestos = result.GetProperty("moduleCode");
                bridgeLineas = result.GetProperty("lineas");
                bridgeFound = true;
            }
        }
    }
    catch (Exception)
    {
        // Bridge no disponible, continuamos sin él
    }

    try
    {
        using var conn = new SqlConnection(_connectionString);

        var sys = await DocumentoDataService.GetSysUsuarioAsync(conn, id);
        // A missing row and a row owned by another company both give Forbid, so callers cannot
        // tell them apart.
        if (!userId.HasValue || sys == null || userId.Value != (long)sys.CODIGOEMPRESA)
            return Forbid();

        // sys is never null here because of the return above; the header becomes a dictionary on
        // both branches.
        if (!bridgeFound && sys != null)
        {
            bridgeDoc = (System.Collections.Generic.IDictionary<string, object?>)sys;
        }
        else if (bridgeFound && sys != null)
        {
            var dict = new System.Collections.Generic.Dictionary<string, object?>();
            if (bridgeDoc is System.Text.Json.JsonElement bd)
            {
                foreach (var prop in bd.EnumerateObject())
                {
                    // Bridge values are flattened to strings, and JSON null stays null.
                    dict[prop.Name] = prop.Value.ValueKind == System.Text.Json.JsonValueKind.Null ? null : prop.Value.ToString();
                }
            }
            foreach (var kvp in (System.Collections.Generic.IDictionary<string, object?>)sys)
            {
                // Database values overwrite bridge values with the same key unless they are null
                // or DBNull. For example, bridge "Total":"10" and database Total 12.5 give 12.5.
                if (kvp.Value != null && kvp.Value != DBNull.Value)
                {
                    dict[kvp.Key] = kvp.Value;
                }
            }
            bridgeDoc = dict;
        }

        var docCols = await _schemaCache.GetColumnsAsync(conn, "docCabecera");
        // On failure the error is logged and cfd stays null; the docCfd step below then starts
        // from an empty dictionary.
        try
        {
            var docRow = await DocumentoDataService.GetDocCabeceraExpandoAsync(conn, id, docCols);
            if (docRow != null)
            {
                cfd = (System.Collections.Generic.IDictionary<string, object?>)docRow;
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo obtener docCabecera para id {Id}", id);
        }

        try
        {
            if (await _schemaCache.TableExistsAsync(conn, "docCfd"))
            {
                var cfdCols = await _schemaCache.GetColumnsAsync(conn, "docCfd");
                var cfdRow = await DocumentoDataService.GetCfdExpandoAsync(conn, id, cfdCols);
                if (cfdRow != null)
                {
                    var cfdDict = (System.Collections.Generic.IDictionary<string, object?>)cfdRow;
                    var cabDict = cfd as System.Collections.Generic.IDictionary<string, object?>;
                    if (cabDict == null)
                    {
                        cabDict = new System.Collections.Generic.Dictionary<string, object?>();
                        cfd = cabDict;
                    }
                    // docCabecera values win, and docCfd only fills keys that are absent, null or
                    // blank strings. For example, header Serie " " with docCfd Serie "A" gives
                    // "A", while a non-null non-string header value is kept.
                    foreach (var kvp in cfdDict)
                    {
                        if (cabDict.ContainsKey(kvp.Key) && cabDict[kvp.Key] != null)
                        {
                            var str = cabDict[kvp.Key] as string;
                            if (str == null || !string.IsNullOrWhiteSpace(str))
                            {
                                continue;
                            }
                        }
                        cabDict[kvp.Key] = kvp.Value;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudieron obtener los datos CFD para id {Id}", id);
        }

        var conceptoFiscal = "3";
        try
        {
            // The default is 3, but an unparseable ConceptoFiscal such as "abc" makes TryParse set
            // cfVal to 0, and 0 is what gets looked up.
            long cfVal = 3;
            var dictCabForCf = bridgeDoc as System.Collections.Generic.IDictionary<string, object?>;
            if (dictCabForCf != null && dictCabForCf.TryGetValue("ConceptoFiscal", out var cfObj) && cfObj != null)
            {
                long.TryParse(cfObj.ToString(), out cfVal);
            }
            var cfLabel = await FacturacionGestoriaEjecutaDataService.GetGestoriaValorAsync(conn, cfVal);
            // A blank or missing label keeps the fallback "3".
            if (!string.IsNullOrWhiteSpace(cfLabel))
            {
                conceptoFiscal = cfLabel;
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo resolver el concepto fiscal");
        }

        // Inject ConceptoFiscal into the document header on the SERVER side
        var mergeDictCab = bridgeDoc as System.Collections.Generic.IDictionary<string, object?>;
        if (mergeDictCab != null)
        {
            // The header is always a dictionary by this point, so the resolved label always
            // travels with the document.
            mergeDictCab["_conceptoFiscal"] = conceptoFiscal;
        }
        // These reads have no inner catch, so a failure here ends in the 502 response.
        var partidas = await DocumentoDataService.GetPartidasAsync(conn, id);
        impuestos = await DocumentoDataService.GetImpuestosAsync(conn, id);

        // relaciones holds the bridge's "lineas" value, or null when the bridge was unavailable.
        return Ok(new { documento = bridgeDoc, cfd, partidas, impuestos, relaciones = bridgeLineas });
    }
    catch (Exception ex)
    {
        _logger.LogError(ex, "Error al cargar bridge document {Id}", id);
        // The trace identifier in the message lets support match the response to the logged error.
        return StatusCode(502, new { success = false, message = $"Error al cargar los datos del documento contable. Contacte con el soporte tecnico. TraceId: {HttpContext.TraceIdentifier}" });
    }
}
}
