/*
 * Serves the printable form of a stamped CFDI invoice or REP payment receipt. Print first resolves
 * the document row from a folio, document id or operation id, then checks access: staff and
 * developer roles pass freely, while any other user must own the document and it must be stamped.
 * It looks for the XML at the stored path or by UUID under the indexed roots, and returns an
 * existing PDF when only a PDF is found. Otherwise it rebuilds the XML from the database, gathers
 * extra template tokens, picks a template, applies the receiver's logo and returns HTML. Every
 * step appends to a diagnostics list that only staff responses expose.
 */
using Dapper;
using EnlaceComercialPro.Controladores;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Modulos.Facturacion.Tenant;
using EnlaceComercialPro.Modulos.Financiero.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Linq;
using System.IO.Compression;
using System.Text;
using System.Security.Claims;
using System.Text.Json;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

public partial class FinanzasController : Controller
{
    /// <summary>
    /// Re-genera la representación impresa del CFDI desde el XML timbrado.
    /// GET /Finanzas/Print?documentId= | ?operacionId= | ?folio=
    /// </summary>
    [NonAction] // no route template in the source
    public async Task<IActionResult> Print(string? folio, long? documentId, long? operacionId,
        [FromServices] EnlaceComercialPro.Services.ILogoAssetService logos)
    {
        // Unauthenticated requests are challenged before any database work happens.
        if (!(User.Identity?.IsAuthenticated ?? false)) return Challenge();

        // Usuarios internos, admin y desarrolladores: sin restricción por cliente
        // y con el diagnóstico visible en las respuestas de error.
        bool incluirPieGeneradoPor = EsInterno()
            || User.HasClaim(EnlaceIam.Seguridad.Permisos.Claims.TipoPermiso,
                EnlaceIam.Seguridad.Permisos.Permiso.RolAccesoTotal)
            || User.HasClaim(EnlaceIam.Seguridad.Permisos.Claims.TipoPermiso,
                EnlaceIam.Seguridad.Permisos.Permiso.EntornoDesarrollador)
            || User.HasClaim(EnlaceIam.Seguridad.Permisos.Claims.TipoPermiso,
                EnlaceIam.Seguridad.Permisos.Permiso.DesarrolladorSistema);

        // Filled only once a CFDI has been resolved, and then passed to both UUID searches (XML
        // and PDF) below.
        var uuidsCfdi = new List<string>();
        // Step-by-step notes that are serialized into error responses only when the staff flag is
        // set; client responses carry null instead.
        var diag = new List<string>();

        CfdiRef? cfdi;
        try
        {
            // One connection serves both lookups, and any failure here, connection errors
            // included, ends the request with a generic 500 whose body holds no exception text.
            using var cn = new SqlConnection(_connectionString);
            cfdi = await ResolverCfdiAsync(cn, folio, documentId, operacionId);
            if (cfdi != null)
                uuidsCfdi = await RaicesCfdiAsync(cn);
        }
        catch (Exception exResolver)
        {
            _logger.LogError(exResolver, "[Finanzas.Print] Error resolviendo el CFDI");
            return StatusCode(500, new { error = "Error consultando el CFDI." });
        }

        // Autorización: un cliente no-interno sólo puede imprimir SUS facturas y sólo si están timbradas.
        // Las facturas registradas manualmente (Timbrada=0, sin UUID) se bloquean aquí.
        if (!incluirPieGeneradoPor)
        {
            var claimIdPrint = User.GetIdClienteWeb();
            // When cfdi is null, the null-conditional comparison is true, so a client gets Forbid
            // rather than NotFound. A client whose claim is 42 asking for a document of entity 17
            // is forbidden, and so is one asking for its own document with Timbrada 0.
            if (claimIdPrint == null || cfdi?.BusinessEntityID != claimIdPrint.Value || cfdi.Timbrada != 1)
                return Forbid();
        }

        // Only staff can reach this branch with a null cfdi, because clients were already
        // forbidden above.
        if (cfdi == null)
        {
            return NotFound(new {
                error = "CFDI no encontrado para los parámetros especificados.",
                diagnostico = incluirPieGeneradoPor ? new List<string> { "ResolverCfdiAsync no devolvió resultados" } : null
            });
        }

        // EsRep equal to 1 marks a payment receipt; this flag chooses the reconstruction route,
        // the token source and the template throughout.
        bool esRep = cfdi.EsRep == 1;
        string? xmlPath = null;
        string? pdfEnLugar = null;   // PDF ya generado con el mismo UUID

        diag.Add($"CFDI encontrado: DocumentID={cfdi.DocumentID?.ToString() ?? "N/A"}, OperacionID={cfdi.FinancialOperationID?.ToString() ?? "N/A"}, Timbrada={cfdi.Timbrada}");

        // 0) Si ya tenemos XmlPath absoluto guardado (legacy), intentarlo primero
        try
        {
            // The stored path is trimmed first. A value starting with temp_, not ending in .xml,
            // or missing on disk is ignored, and the UUID search runs instead.
            var rutaTimbrada = cfdi.XmlPath?.Trim();
            if (!string.IsNullOrWhiteSpace(rutaTimbrada)
                && !rutaTimbrada.StartsWith("temp_")
                && rutaTimbrada.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)
                && System.IO.File.Exists(rutaTimbrada))
            {
                xmlPath = rutaTimbrada;
                diag.Add("XmlPath absoluto encontrado en CXC_DOC");
            }
            else
            {
                // 1) Buscar el XML por UUID en los directorios indexados.
                xmlPath = BuscarCfdiPorUuid(uuidsCfdi, cfdi.Uuid, ".xml");
                diag.Add(xmlPath != null ? "XML encontrado por UUID" : "XML NO encontrado por UUID");
            }

            // 1b) Sin XML: buscar un PDF ya generado con el mismo UUID.
            if (xmlPath == null)
                pdfEnLugar = BuscarCfdiPorUuid(uuidsCfdi, cfdi.Uuid, ".pdf");
        }
        catch (Exception exXml)
        {
            // Lookup errors are logged and swallowed, so the database reconstruction below still
            // gets its chance.
            diag.Add("Error paso XML");
            _logger.LogWarning(exXml,
                "[Finanzas.Print] Error buscando el XML para DocumentID={Doc}, OperacionID={Op}",
                cfdi.DocumentID, cfdi.FinancialOperationID);
        }

        // The PDF shortcut applies only when no XML was found. Existence is checked again right
        // before reading, and a read failure falls through to the XML steps instead of failing the
        // request.
        if (xmlPath == null && pdfEnLugar != null && System.IO.File.Exists(pdfEnLugar))
        {
            try
            {
                return File(await System.IO.File.ReadAllBytesAsync(pdfEnLugar), "application/pdf");
            }
            catch (Exception exPdf)
            {
                diag.Add("Error leyendo PDF");
                _logger.LogError(exPdf, "[Finanzas.Print] Error leyendo el PDF para DocumentID={Doc}", cfdi.DocumentID);
            }
        }

        // 2) Si encontramos el XML, leerlo
        string? xmlContent = null;
        if (xmlPath != null && System.IO.File.Exists(xmlPath))
        {
            try
            {
                // Read synchronously as UTF-8. On failure xmlContent stays null, which hands the
                // work to step 2b.
                xmlContent = System.IO.File.ReadAllText(xmlPath, Encoding.UTF8);
                diag.Add($"XML leído OK ({xmlContent.Length} caracteres)");
            }
            catch (Exception exRead)
            {
                diag.Add("Error leyendo XML");
                _logger.LogError(exRead, "[Finanzas.Print] Error leyendo el XML para DocumentID={Doc}", cfdi.DocumentID);
            }
        }

        // A null value means no step has supplied tokens yet. Steps 4 and 5 run only while it is
        // still null, so the first source to fill it wins.
        Dictionary<string, string>? extraTokens = null;

        // 2b) Si no encontramos el XML físico, reconstruimos desde BD
        if (string.IsNullOrWhiteSpace(xmlContent) && cfdi.DocumentID.HasValue)
        {
            try
            {
                // The staff flag is passed along. The returned tokens are kept only when the
                // rebuilt XML is non-empty.
                var (xmlRec, tokensRec) = await ReconstruirCfdiXmlDesdeBd(cfdi.DocumentID.Value, incluirPieGeneradoPor);
                if (!string.IsNullOrWhiteSpace(xmlRec))
                {
                    xmlContent = xmlRec;
                    extraTokens = tokensRec;
                    diag.Add($"2b) XML reconstruido desde BD ({xmlRec.Length} caracteres)");
                }
                else
                {
                    diag.Add("2b) reconstrucción XML devolvió null/empty");
                }
            }
            catch (Exception exRec)
            {
                diag.Add("2b) error reconstruyendo XML desde BD");
                _logger.LogWarning(exRec,
                    "[Finanzas.Print] Reconstrucción XML desde BD falló para DocumentID={Doc}",
                    cfdi.DocumentID);
            }
        }

        // 3) Caso REP sin XML: obtener cabecera+docs de BD y construir el XML
        if (string.IsNullOrWhiteSpace(xmlContent) & esRep && cfdi.Timbrada == 1 && cfdi.FinancialOperationID.HasValue)
        {
            // This route is taken only for a stamped REP with an operation id, and only when
            // neither the file nor step 2b produced XML. An unstamped REP without XML ends at the
            // final NotFound.
            try
            {
                using var cnRep = new SqlConnection(_connectionString);
                var repDatos = await XmlFacturaHelper.ObtenerRepCabDoctosDesdeBD(
                    cnRep, cfdi.FinancialOperationID.Value);
                // Item1 holds the header and Item2 the related documents. A missing result skips
                // the build and leaves xmlContent empty.
                var repXmlFromBd = repDatos.HasValue
                    ? XmlFacturaHelper.ConstruirXmlRepDesdeBd(repDatos.Value.Item1, repDatos.Value.Item2)
                    : null;
                if (!string.IsNullOrWhiteSpace(repXmlFromBd))
                {
                    xmlContent = repXmlFromBd;
                    // A non-empty XML can only come from the HasValue branch, which is why
                    // repDatos is dereferenced with the null-forgiving operator.
                    diag.Add($"XML REP construido desde BD (PAG_CABCFDI + PAG_DOCDTOS) con {repDatos!.Value.Item2.Count} documento(s) relacionado(s)");
                }
                else
                {
                    diag.Add("REP: no se pudo construir XML desde BD");
                }
            }
            catch (Exception exRep)
            {
                diag.Add("REP: error construyendo XML desde BD");
                _logger.LogWarning(exRep,
                    "[Finanzas.Print] Construcción del XML REP desde BD falló para OperacionID={Op}",
                    cfdi.FinancialOperationID);
            }
        }

        // 4) Caso REP con XML: rescatar IncluyePago y FormaPagoPago para que aparezcan en el PDF
        if (!string.IsNullOrWhiteSpace(xmlContent) & esRep && extraTokens == null && cfdi.FinancialOperationID.HasValue)
        {
            // Runs for a REP that has XML but no tokens yet, so tokens from step 2b take
            // precedence. The payment tokens are built from both the XML text and the two database
            // fields.
            try
            {
                using var cnPago = new SqlConnection(_connectionString);
                var (incluyePago, formaPagoPago) = await XmlFacturaHelper.ObtenerDatosPagoRepDesdeBD(
                    cnPago, cfdi.FinancialOperationID.Value);
                extraTokens = XmlFacturaHelper.ConstruirTokensPagoRep(xmlContent, incluyePago, formaPagoPago);
            }
            catch (Exception exPago)
            {
                diag.Add("REP: error leyendo extras de pago");
                _logger.LogWarning(exPago,
                    "[Finanzas.Print] Error consultando extras de pago para OperacionID={Op}",
                    cfdi.FinancialOperationID);
            }
        }

        // 5) Tokens adicionales del documento
        if (extraTokens == null && !string.IsNullOrWhiteSpace(xmlContent) && cfdi.DocumentID.HasValue)
        {
            try
            {
                // Covers invoices, and REPs whose step 4 failed. A null result leaves the template
                // filled from the XML alone.
                extraTokens = await ObtenerExtraTokensAsync(cfdi.DocumentID.Value);
                if (extraTokens != null)
                    diag.Add($"Tokens extra desde BD: {extraTokens.Count} token(s)");
            }
            catch (Exception exTokens)
            {
                diag.Add("Error leyendo tokens extra desde BD");
                _logger.LogWarning(exTokens,
                    "[Finanzas.Print] Error leyendo tokens extra para DocumentID={Doc}",
                    cfdi.DocumentID);
            }
        }

        // 6) Generar la representación impresa
        if (!string.IsNullOrWhiteSpace(xmlContent))
        {
            try
            {
                // REPs use template type 4 and invoices type 3. The type serves as the database
                // fallback when no module template applies.
                int tipoPlantilla = esRep ? 4 : 3;
                string? rutaPlantilla = null;

                try
                {
                    using var cnPlantilla = new SqlConnection(_connectionString);
                    if (!esRep)
                    {
                        // A null ModuleID becomes 0 and skips the module lookup, so only invoices
                        // with a positive module id try a module-specific template.
                        long moduleId = cfdi.ModuleID.GetValueOrDefault();
                        if (moduleId > 0)
                        {
                            rutaPlantilla = await PlantillasCfdiService.ObtenerRutaPlantillaModuloAsync(cnPlantilla, moduleId);
                            diag.Add($"Plantilla módulo {moduleId}: {rutaPlantilla ?? "(null)"}");
                        }
                    }
                    if (string.IsNullOrWhiteSpace(rutaPlantilla))
                    {
                        rutaPlantilla = await PlantillasCfdiService.ObtenerRutaPlantillaAsync(cnPlantilla, tipoPlantilla);
                        diag.Add($"Plantilla tipo {tipoPlantilla}: {rutaPlantilla ?? "(null)"}");
                    }
                }
                catch (Exception exPlantilla)
                {
                    // Template lookup errors do not stop the request; the bundled defaults below
                    // are tried next.
                    diag.Add("Error consultando la plantilla en BD");
                    _logger.LogWarning(exPlantilla, "[Finanzas.Print] Error consultando la plantilla de impresión");
                }

                // A database path that no longer exists on disk also falls back. The default paths
                // are relative, so they resolve against the process working directory.
                if (string.IsNullOrWhiteSpace(rutaPlantilla) || !System.IO.File.Exists(rutaPlantilla))
                {
                    var plantillaDefecto = esRep ? "Plantillas/CFDI/rep.html" : "Plantillas/CFDI/factura.html";
                    diag.Add("Plantilla por defecto: " + plantillaDefecto);
                    rutaPlantilla = System.IO.File.Exists(plantillaDefecto) ? plantillaDefecto : null;
                }

                if (rutaPlantilla == null || !System.IO.File.Exists(rutaPlantilla))
                {
                    // Without any template the request fails with 500 even though XML is
                    // available.
                    return StatusCode(500, new { error = "No se encontró la plantilla de impresión del CFDI.", folio, diagnostico = incluirPieGeneradoPor ? diag : null });
                }

                diag.Add("Plantilla: " + rutaPlantilla);
                var pdfSvc = new PdfGeneratorService(rutaPlantilla);

                // Logo personalizado del cliente según el RFC del receptor
                try
                {
                    var doc = XDocument.Parse(xmlContent);
                    // The namespace is chosen by searching the whole text for the version-4
                    // namespace string, otherwise version 3 is assumed. If the root uses neither,
                    // Receptor is not found and the default logo stays.
                    XNamespace ns = xmlContent.Contains("http://www.sat.gob.mx/cfd/4")
                        ? "http://www.sat.gob.mx/cfd/4"
                        : "http://www.sat.gob.mx/cfd/3";
                    var rfcReceptor = doc.Root?.Element(ns + "Receptor")?.Attribute("Rfc")?.Value;
                    if (!string.IsNullOrWhiteSpace(rfcReceptor))
                    {
                        using var cnLogo = new SqlConnection(_connectionString);
                        var rutaLogo = await LogoClienteService.ObtenerRutaLogoPorRfcAsync(cnLogo, rfcReceptor);
                        // The override is applied only when the logo path exists on disk, so a
                        // stale database path leaves the default logo in place.
                        if (!string.IsNullOrWhiteSpace(rutaLogo) && System.IO.File.Exists(rutaLogo))
                        {
                            pdfSvc.SetLogoOverride(rutaLogo);
                            diag.Add("Logo cliente: " + rutaLogo);
                        }
                        else
                        {
                            diag.Add("Logo cliente no encontrado para RFC " + rfcReceptor + "; se usa el logo por defecto");
                        }
                    }
                }
                catch (Exception exLogo)
                {
                    // Logo failures, including malformed XML thrown by XDocument.Parse, cost only
                    // the custom logo. The same XML still reaches GenerarFacturaHtmlAsync, which
                    // may then fail into the general catch.
                    diag.Add("Error resolviendo el logo del cliente");
                    _logger.LogWarning(exLogo, "[Finanzas.Print] Error resolviendo el logo del cliente");
                }

                string html = await pdfSvc.GenerarFacturaHtmlAsync(xmlContent, extraTokens);

                diag.Add($"HTML generado con éxito ({html.Length} caracteres)");

                // The response is HTML, not a PDF, with the generated-by footer injected by the
                // logo service before it is sent.
                return Content(logos.InyectarPieGeneradoPor(html), "text/html; charset=utf-8");
            }
            catch (UnauthorizedAccessException exAuth)
            {
                // Access-denied errors are reported as 403, and a missing file raised during
                // generation as 500. These specific catches must stay ahead of the general
                // Exception catch to take effect.
                _logger.LogError(exAuth, "[Finanzas.Print] Acceso denegado al XML ({Folio})", folio);
                return StatusCode(403, new { error = "No se pudo leer el XML timbrado.", folio, diagnostico = incluirPieGeneradoPor ? diag : null });
            }
            catch (FileNotFoundException exNoFile)
            {
                _logger.LogError(exNoFile, "[Finanzas.Print] XML no encontrado ({Folio})", folio);
                return StatusCode(500, new { error = "XML de la factura no disponible en el servidor.", folio, diagnostico = incluirPieGeneradoPor ? diag : null });
            }
            catch (Exception exGen)
            {
                _logger.LogError(exGen, "[Finanzas.Print] Error generando PDF ({Folio})", folio);
                return StatusCode(500, new { error = "Error generando PDF.", folio, diagnostico = incluirPieGeneradoPor ? diag : null });
            }
        }

        // Reached when no source produced XML, for example no file was found, there was no
        // DocumentID to rebuild from, and it was not a stamped REP. A null folio concatenates as
        // empty text in the message.
        return NotFound(new
        {
            error = "XML no localizado para folio/documento " + folio + ".",
            folio,
            diagnostico = incluirPieGeneradoPor ? diag : null,
            pista = incluirPieGeneradoPor
                ? "Verifique que el XML timbrado exista en los directorios de lectura o que el documento pueda reconstruirse desde BD."
                : null
        });
    }
}
