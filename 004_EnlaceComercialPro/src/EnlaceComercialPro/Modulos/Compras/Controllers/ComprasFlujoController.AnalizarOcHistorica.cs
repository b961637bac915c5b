/*
 * Handles supplier price data in two ways: checking purchase concepts against the ERP through the
 * bridge service, and importing a supplier's .xlsx price sheet. AnalizarOcHistorica reads the
 * upload and maps columns by header keywords. It parses the price, validity date and credit days,
 * then marks each row OK or OMITIDO with a reason. Only in "aplicar" mode does it save the price,
 * meta and history, all on one open SqlConnection. ValidarConceptosEnErpAsync returns one entry
 * per requested concept, with null where the bridge gave none. Two small helpers turn stored
 * values into a "1" flag and a positive decimal.
 */
using System.Data;
using System.Linq;
using System.Text.Json.Nodes;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using System.Text.Json;
using MiniExcelLibs;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// API de flujo de Órdenes de Compra: configuración por proveedor (concepto cXp + vigencia + moneda MXN),
/// pedidos por área y pre-flight antes de entregar la OC al proveedor.
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    // ── ERP bridge calls ─────────────────────────────────────────────────

    /// <summary>Valida un catálogo de conceptos cXp en ERP vía bridge (CtrlE cxp_concepto leer).</summary>
    private async Task<List<ProveedorValidarConceptoOcResponse?>> ValidarConceptosEnErpAsync(long proveedorId, List<ConceptoOcReq> conceptos)
    {
        // The list is padded with nulls so it is never shorter than conceptos; a longer array from
        // the bridge is kept as it is.
        var results = new List<ProveedorValidarConceptoOcResponse?>();
        try
        {
            // Only the supplier id and each concept's identifier and description are sent to the
            // bridge.
            var payload = JsonSerializer.Serialize(new
            {
                proveedorId,
                conceptos = conceptos.Select(c => new { noIdentificacion = c.NoIdentificacion, descripcion = c.Descripcion }).ToArray()
            });
            // A timeout or connection failure throws into the catch, so every concept then comes
            // back as null.
            using var bridgeClient = _bridgeFactory.Create(timeout: TimeSpan.FromSeconds(10));
            using var resp = await bridgeClient.PostAsync("api/bridge/proveedor/validar-conceptos-oc",
                new StringContent(payload, System.Text.Encoding.UTF8, "application/json"));
            // The body is parsed whatever the HTTP status, so a non-JSON error body throws and
            // ends in the catch.
            using var doc = JsonDocument.Parse(await resp.Content.ReadAsStringAsync());
            // A response without a "results" array adds nothing, and every concept is then padded
            // as null.
            if (doc.RootElement.TryGetProperty("results", out var arr) && arr.ValueKind == JsonValueKind.Array)
            {
                foreach (var e in arr.EnumerateArray())
                {
                    // Each field is read only when it has the expected JSON kind, so an id sent as
                    // the string "12" becomes null instead of throwing.
                    long? id = e.TryGetProperty("id_cat_cxp_concepto", out var iv) && iv.ValueKind == JsonValueKind.Number ? iv.GetInt64() : null;
                    results.Add(new ProveedorValidarConceptoOcResponse {
                        IdCatCxpConcepto = id,
                        Estado = e.TryGetProperty("estado", out var ea) && ea.ValueKind == JsonValueKind.String ? ea.GetString() : null,
                        Primary = e.TryGetProperty("primary", out var pa) && pa.ValueKind == JsonValueKind.String ? pa.GetString() : null,
                        Secondary = e.TryGetProperty("secondary", out var sa) && sa.ValueKind == JsonValueKind.String ? sa.GetString() : null
                    });
                }
            }
        }
        catch (Exception ex)
        {
            // Errors are logged and swallowed; entries parsed before the failure stay in the list.
            _logger.LogError(ex, "ValidarConceptosEnERP: error");
        }
        while (results.Count < conceptos.Count) results.Add(null);
        return results;
    }

    // ── OC analysis (histórico ERP → plan de gasto) ──────────────────────

    /// <summary>
    /// Carga un Excel de OC histórica (misma plantilla que la entrega para crear OCs) del proveedor
    /// y extrae concepto/precio/vigencia/moneda para la configuración por proveedor.
    /// Primer renglón = encabezados · sin modo "aplicar" es sólo preview y no escribe en BD.
    /// </summary>
    [HttpPost("analizar-oc")]
    [Consumes("multipart/form-data")]
    public async Task<IActionResult> AnalizarOcHistorica(
        [FromForm] long proveedorId,
        [FromForm] IFormFile? file,
        [FromForm] string? modo)
    {
        // Requests carrying this header value are refused before the supplier, file or database is
        // touched.
        if (Request.Headers["Mxds-Origin"] == "compras-finquera")
            return BadRequest(new { ok = false, error = "CtrlE desconectado." });

        if (proveedorId <= 0 || file == null || file.Length == 0)
            return BadRequest(new { ok = false, error = "proveedorId y archivo .xlsx requeridos." });
        // Only the file name is checked here; the content is checked against the signature below.
        if (!file.FileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { ok = false, error = "Formato .xlsx requerido." });

        try
        {
            // Any other modo, including null, is a preview: rows are classified and counted but
            // nothing is written.
            var aplicar = string.Equals(modo, "aplicar", StringComparison.OrdinalIgnoreCase);
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            // dbId, the supplier id inside the portal database, is the id used for every write
            // below.
            var dbId = await db.ResolveProveedorDbIdAsync(proveedorId);
            if (dbId <= 0) return NotFound(new { ok = false, error = "Proveedor no encontrado en el portal." });

            // The whole upload is buffered in memory so its first bytes can be inspected and the
            // stream rewound for MiniExcel.
            using var ms = new MemoryStream();
            await file.CopyToAsync(ms);
            if (ms.Length < 4) return BadRequest(new { ok = false, error = "Archivo vacío o ilegible." });
            var sig = ms.GetBuffer();
            // 50 4B 03 04 is the ZIP local file header signature, which every .xlsx package starts
            // with.
            if (sig[0] != 0x50 || sig[1] != 0x4B || sig[2] != 3 || sig[3] != 4)
                return BadRequest(new { ok = false, error = ".xlsx inválido (firma PK ausente)." });

            ms.Position = 0;
            // Taking one row past the limit detects an oversized sheet without reading all of it.
            // Each row is a dictionary keyed by the first-row header text.
            var filas = ms.Query(useHeaderRow: true).Cast<IDictionary<string, object>>().Take(ComprasFlujoController.MaxFilasOc + 1).ToList();
            if (filas.Count > ComprasFlujoController.MaxFilasOc)
                return BadRequest(new { ok = false, error = $"Demasiadas filas (máx. {ComprasFlujoController.MaxFilasOc})." });

            // detección por encabezado (concepto / precio / vigencia / moneda)
            var resumen = new List<object>();
            // actualizados counts OK rows in both modes, so in preview it is the number that would
            // be written.
            int actualizados = 0, omitidos = 0;
            foreach (var row in filas)
            {
                // Values reset for every row; a missing column leaves its value empty.
                string concepto = "", mercancia = "", unidad = "", condPago = "", monedaOc = "", precioTxt = "";
                object? precioVal = null, vigenciaVal = null, diasVal = null;
                foreach (var kv in row)
                {
                    // Headers are trimmed and lowercased, then matched by substring. The first
                    // matching branch wins, so "precio concepto" counts as the concept. A later
                    // column of the same kind overwrites an earlier one.
                    var k = (kv.Key ?? "").Trim().ToLowerInvariant();
                    var v = kv.Value?.ToString() ?? "";
                    if (k.Contains("concepto") || k == "concepto")
                        concepto = v.Trim();
                    else if (k.Contains("mercanc") || k.Contains("descripcion de la") || k == "producto")
                        mercancia = v.Trim();
                    else if (k.Contains("precio") || k.Contains("monto") || k == "total")
                    {
                        // The raw cell keeps its type for numeric parsing, while precioTxt tells
                        // an empty cell apart from an unreadable one.
                        precioVal = kv.Value;
                        precioTxt = v.Trim();
                    }
                    else if (k.Contains("unidad") || k == "um" || k.Contains("u.m.") || k.Contains("medida"))
                        unidad = v.Trim();
                    else if (k.Contains("vigencia") || k.Contains("vence"))
                        vigenciaVal = kv.Value;
                    else if (k.Contains("condicion de pago"))
                        condPago = v.Trim();
                    else if (k.Contains("dias cr") || k.Contains("cred") || k.Contains("plazo"))
                        diasVal = kv.Value;
                    else if (k.Contains("moneda"))
                        monedaOc = v.Trim();
                }

                // Numeric cells are used directly. Text has "$" and "," removed and is parsed with
                // invariant culture, so "$1,250.50" becomes 1250.5.
                double precio = 0;
                bool precioOk = false;
                if (precioVal is double pd) { precio = pd; precioOk = true; }
                else if (precioVal is decimal pm) { precio = (double)pm; precioOk = true; }
                else if (precioVal is int pi) { precio = pi; precioOk = true; }
                else if (!string.IsNullOrWhiteSpace(precioTxt)
                    && double.TryParse(precioTxt.Replace("$", "").Replace(",", "").Trim(), System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture, out var pr)) { precio = pr; precioOk = true; }
                // A null result becomes an empty vigencia both in the summary and in the stored
                // meta.
                var vigFecha = ComprasFlujoController.ParseVigencia(vigenciaVal);

                // Credit days are null when the cell is absent or unreadable; non-double cells go
                // through the text parse, so "30" gives 30.
                double? diasCred = null;
                if (diasVal is double dd) diasCred = dd;
                else if (diasVal is not null
                    && double.TryParse((diasVal.ToString() ?? "").Replace(",", "").Trim(), System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture, out var dc)) diasCred = dc;

                // búsqueda del concepto en la BD del portal
                string estadoFila;
                string motivo = "";
                long idConceptoDb = 0;
                // Checks run in a fixed order and the first failure sets the reported motivo. The
                // catalog lookup runs before any price check.
                if (string.IsNullOrWhiteSpace(concepto))
                {
                    estadoFila = "OMITIDO";
                    motivo = "Sin concepto.";
                }
                else
                {
                    idConceptoDb = await db.ResolveConceptoIdsAsync(concepto);
                    if (idConceptoDb <= 0)
                    {
                        estadoFila = "OMITIDO";
                        // The description only changes the message; the lookup uses the concept
                        // text alone.
                        motivo = string.IsNullOrWhiteSpace(mercancia) ? "Concepto no encontrado (sin descripción)." : "Concepto no encontrado en el catálogo.";
                    }
                    else if (string.IsNullOrWhiteSpace(precioTxt))
                    {
                        estadoFila = "OMITIDO";
                        motivo = "Sin precio.";
                    }
                    else if (!precioOk)
                    {
                        estadoFila = "OMITIDO";
                        motivo = "Precio ilegible.";
                    }
                    else if (!(precio > 0))
                    {
                        // The negated comparison also rejects NaN, which fails every comparison,
                        // as well as zero and negative prices.
                        estadoFila = "OMITIDO";
                        motivo = "El precio debe ser mayor a cero.";
                    }
                    else if (!ComprasFlujoController.MonedaEsPesos(monedaOc))
                    {
                        estadoFila = "OMITIDO";
                        motivo = "Moneda distinta de MXN.";
                    }
                    else if (condPago.Length > 200 || monedaOc.Length > 10)
                    {
                        // Length limits are checked before these texts are stored.
                        estadoFila = "OMITIDO";
                        motivo = "Texto demasiado largo.";
                    }
                    else
                    {
                        estadoFila = "OK";
                    }
                }

                if (estadoFila == "OK")
                {
                    actualizados++;
                    if (aplicar)
                    {
                        // The previous price is read before the new one is saved so the history
                        // keeps the old value; reading it afterwards could return the new price.
                        var precioAnterior = await db.ObtenerPrecioAnteriorAsync(idConceptoDb, dbId, null);
                        await db.GuardarPrecioProveedorAsync(dbId, idConceptoDb, precio, unidad);
                        // The history is tagged "excel" and gets the date as yyyy-MM-dd, or empty
                        // when no vigencia was parsed.
                        await UpsertMetaYHistAsync(db, dbId, idConceptoDb, precio, precioAnterior,
                            vigFecha?.ToString("yyyy-MM-dd") ?? "", condPago, diasCred, monedaOc, "excel");
                    }
                }
                else
                {
                    omitidos++;
                }

                // Every input row gets a summary entry whatever its state; precio is null when it
                // could not be parsed.
                resumen.Add(new
                {
                    clave = concepto,
                    producto = mercancia,
                    precio = precioOk ? precio : (double?)null,
                    vigencia = vigFecha?.ToString("yyyy-MM-dd") ?? "",
                    estado = estadoFila,
                    motivo
                });
            }

            // altas is always zero here, since rows are only counted as updated or skipped.
            return Ok(new { ok = true, aplicado = aplicar, actualizados, altas = 0, omitidos, filas = resumen });
        }
        catch (Exception ex)
        {
            // Any failure returns the generic ERROR_BD. Rows already applied before the failure
            // are not undone by this method.
            _logger.LogError(ex, "[CompraFinquera] Error analizando OC");
            return StatusCode(500, new { ok = false, error = "ERROR_BD" });
        }
    }

    // ── OC processing helpers ────────────────────────────────────────────

    private static async Task<bool> IsProveedorDevueltoAsync(SqlConnection db)
    {
        // A null value counts as "0"; only the trimmed text "1" is true, so " 1 " is true and
        // "true" is false.
        var devuelto = await LeerValorDevueltoAsync(db);
        return (devuelto ?? "0").Trim() == "1";
    }

    /// <summary>
    /// The stored value is parsed with NumberStyles.Any and invariant culture; zero, negative or
    /// unreadable values give 0m, so "1,500.75" gives 1500.75 and "-3" gives 0.
    /// </summary>
    private static async Task<decimal> AnalisisOcDec(Microsoft.Data.SqlClient.SqlConnection db, Microsoft.Data.SqlClient.SqlTransaction tx)
    {
        var v = await LeerValorDecimalAsync(db, tx);
        return decimal.TryParse((v ?? "").Trim(), System.Globalization.NumberStyles.Any,
            System.Globalization.CultureInfo.InvariantCulture, out var d) && d > 0 ? d : 0m;
    }
}
