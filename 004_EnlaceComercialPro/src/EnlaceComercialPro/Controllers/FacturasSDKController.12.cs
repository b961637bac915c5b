using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    [HttpPost("timbrar")]
    [Idempotency] // Evita timbrados duplicados si el ERP reintenta la llamada
    public async Task<IActionResult> Timbrar([FromBody] System.Text.Json.JsonElement body)
    {
        // Declared outside the try so the timeout log and message can name the document. It stays
        // 0 if reading documentId fails.
        long docId = 0;
        try
        {
            docId = body.GetProperty("documentId").GetInt64();
            var password = body.GetProperty("password").GetString();

            // PRE-TIMBRADO: validar ANTES de mandar al SDK.
            // Si el Uso CFDI no es compatible con el Régimen del receptor, timbrar devolvería
            // CFDI40161 del SAT (BriteVex lo timbra igual y cobra el timbre aunque sea
            // "de prueba" — daño real). Los errores devuelven 400 y NO llegan al bridge.
            var preTimbrado = await ValidarPretimbreAsync(docId);
            // Returning here means no request reaches the bridge, so no stamp is spent.
            if (preTimbrado != null) return BadRequest(preTimbrado);

            using var client = _bridgeFactory.Create();
            // Timeout has to be set before the first request on this client; HttpClient refuses
            // changes afterwards.
            client.Timeout = TimeSpan.FromMinutes(5); // Timbrado es lento

            // Escaping keeps characters such as & or = in the password from breaking the query. A
            // null password throws here and ends as a 500.
            var response = await client.PostAsync($"sdk/timbrar?id={docId}&password={Uri.EscapeDataString(password!)}", null);
            var result = await response.Content.ReadAsStringAsync();
            // The bridge's JSON is parsed and re-sent as is; on failure its raw body and status
            // code pass through unchanged.
            if (response.IsSuccessStatusCode) return Ok(System.Text.Json.JsonSerializer.Deserialize<object>(result));
            return StatusCode((int)response.StatusCode, result);
        }
        catch (TaskCanceledException ex)
        {
            // HttpClient reports its own timeout as TaskCanceledException, which is why this maps
            // to 504 rather than 500.
            _logger.LogWarning(ex, "Timeout al timbrar doc {Id}", docId);
            return StatusCode(504, new { succeeded = false, message = $"Timeout: el bridge tardo mas de 5 min en timbrar el doc {docId}. Puede haber estado ocupado con otros timbrados." });
        }
        catch (Exception ex) { return StatusCode(500, new { succeeded = false, message = ex.Message }); }
    }

    /// <summary>
    /// Pre-validación de datos antes de timbrar. Lee directamente de la BD de BriteVex.
    /// Devuelve null si todo OK; un objeto con el error si hay un dato que provocaría el rechazo del SAT.
    /// Si NO puede leer (BD inaccesible), NO bloquea: el bridge dará el error real.
    /// </summary>
    private async Task<object?> ValidarPretimbreAsync(long docId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var doc = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT TOP 1
                        d.DocumentID,
                        b.OfficialName,
                        b.BusinessEntityKey AS RFC,
                        c.ReceptorUsoCFDI   AS UsoCFDI,
                        b.CompanyTypeName   AS Regimen
                    FROM docDocument d
                    LEFT JOIN orgBusinessEntity b ON b.BusinessEntityID = d.BusinessEntityID
                    LEFT JOIN docDocumentCFD c ON c.DocumentID = d.DocumentID
                    WHERE d.DocumentID = @id", new { id = docId });

            if (doc == null)
                return new { succeeded = false, message = $"Documento {docId} no encontrado." };

            // LEFT JOINs can return NULL columns; they become empty strings so the blank checks
            // below treat them as missing.
            string rfc = (string)(doc.RFC ?? "");
            string usoCfdi = (string)(doc.UsoCFDI ?? "");
            string regimen = (string)(doc.Regimen ?? "");
            string cliente = (string)(doc.OfficialName ?? "");

            // Use code is checked before regime, so a document missing both reports PRE-001 only.
            if (string.IsNullOrWhiteSpace(usoCfdi))
                return new
                {
                    succeeded = false,
                    message =
                        "El documento no tiene 'Uso CFDI' capturado. " +
                        "Edita la factura en BriteVex y asignalo (ej. G03 = Gastos en general).",
                    code = "PRE-001"
                };

            if (string.IsNullOrWhiteSpace(regimen))
            {
                // Sin régimen: se sugiere uno a partir del RFC.
                var inferencia = InferirRegimenPorRfc(rfc);
                return new
                {
                    succeeded = false,
                    message =
                        $"Falta el RÉGIMEN FISCAL del receptor para el cliente '{cliente}' (RFC {rfc}). " +
                        $"Edita el cliente en BriteVex -> Datos Fiscales -> Régimen Fiscal." +
                        (inferencia != null ? $" Probable: {inferencia}." : ""),
                    code = "PRE-002",
                    receptorRFC = rfc,
                    receptorNombre = cliente,
                    usoCFD = usoCfdi,
                    inferenciaRegimen = inferencia
                };
            }

            var regimenUpper = (regimen ?? string.Empty).Trim();
            // Normalización: el régimen puede venir como "612" o "612 - Personas..."
            var regimenClave = regimenUpper;
            // Extraer solo la clave si viene con descripción
            var match = System.Text.RegularExpressions.Regex.Match(regimenClave, @"^\s*(\d{3})");
            if (match.Success) regimenClave = match.Groups[1].Value;

            HashSet<string>? usosAllowed = null;
            bool ok;
            if (_usoCfdiPorRegimen.TryGetValue(regimenClave, out usosAllowed))
            {
                ok = usosAllowed.Contains(usoCfdi!);
            }
            else
            {
                // An unknown regime key is not rejected outright. The use code is checked against
                // the generic set instead.
                ok = _usoCfdiGenericosOK.Contains(usoCfdi!);
                // Swapping in the generic set makes the PRE-003 message list the codes that were
                // actually checked.
                usosAllowed = _usoCfdiGenericosOK;
            }

            if (!ok)
            {
                return new
                {
                    succeeded = false,
                    message =
                        $"El Uso CFDI '{usoCfdi}' NO es compatible con el Régimen Fiscal '{regimen}' del cliente '{cliente}'. " +
                        $"Cambia el Uso CFDI por uno valido para este régimen (ej. {string.Join(", ", usosAllowed!.Take(5))}...). " +
                        $"Evita gastar timbre en un CFDI que el SAT rechazara (CFDI40161).",
                    code = "PRE-003",
                    usoCFD = usoCfdi,
                    regimenFiscal = regimen,
                    regimenClave = regimenClave,
                    usosPermitidos = usosAllowed!.ToArray()
                };
            }

            return null; // OK — dejar pasar el timbrado
        }
        catch (Exception ex)
        {
            // Si NO se pudo consultar BD, NO bloqueamos — el SDK tiene su propia validación
            // y devolverá el error real del SAT si hay un problema.
            _logger.LogWarning(ex, "Pre-validacion fallo doc {Id} — se omite y se intenta timbrado", docId);
            // Any read or query failure lets stamping continue. A document that is read but not
            // found still blocks, at PRE-001's sibling check above.
            return null;
        }
    }

    /// <summary>
    /// Inferencia del Régimen Fiscal cuando el receptor no lo tiene capturado:
    /// 1) RFC genérico XAXX010101000 -> 616
    /// 2) RFC genérico XEXX010101000 -> 616
    /// 3) RFC de 12 caracteres -> 601
    /// 4) RFC de 13 caracteres -> 612
    /// </summary>
    private static string? InferirRegimenPorRfc(string? rfc)
    {
        if (string.IsNullOrWhiteSpace(rfc)) return null;
        // Trimming and upper-casing let " xaxx010101000 " match the generic RFC. The length rules
        // also count the trimmed value.
        rfc = rfc.Trim().ToUpperInvariant();

        if (rfc == "XAXX010101000")
            return "616";
        if (rfc == "XEXX010101000")
            return "616";
        // The generic RFCs are also 13 characters long, so they must be checked before the length
        // rules or they would be suggested 612 instead of 616.
        if (rfc.Length == 12)
            return "601";
        if (rfc.Length == 13)
            return "612";

        return null;
    }

    [HttpGet("validar/{id}")]
    public async Task<IActionResult> ValidarPreTimbrado(long id)
    {
        try
        {
            // Pre-validación es más costosa — damos 90s
            using var client = _bridgeFactory.Create(TimeSpan.FromSeconds(90));
            var response = await client.GetAsync($"sdk/validar-pre-timbrado?id={id}");
            var result = await response.Content.ReadAsStringAsync();
            if (response.IsSuccessStatusCode) return Ok(System.Text.Json.JsonSerializer.Deserialize<object>(result));
            return StatusCode((int)response.StatusCode, result);
        }
        catch (TaskCanceledException)
        {
            return StatusCode(504, new { success = false, message = "El bridge no respondió en 90s. Verifica que el servicio EnlaceComercialPro_SDK esté corriendo y reintenta." });
        }
        catch (HttpRequestException ex)
        {
            // Connection failures get 503 here. Timbrar has no such catch, so the same failure
            // there becomes 500.
            return StatusCode(503, new { succeeded = false, message = "No se pudo conectar al bridge SDK. Servicio detenido o puerto 5001 bloqueado.", detail = ex.Message });
        }
        catch (Exception ex) { return StatusCode(500, new { success = false, message = ex.Message }); }
    }

}
