/*
 * Builds a ZIP download for one invoice, which either an internal user or the client who owns it
 * may fetch. The action loads the invoice and checks ownership. It then loads the linked receipts
 * and gathers the allowed document roots from the database and configuration. For each receipt it
 * copies the PDF and XML from disk into the archive, or rebuilds them from XML stored in the
 * database. A running summary with amounts, a total and per-receipt notes is written last as a
 * text entry.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ConsultarEstado.*", RolesAdicionales = "Finanzas")]
    [RequiresModule("MOD_FINANZAS", "MOD_FINANCIERO")]
    public partial class FinanzasController : Controller
    {
        [NonAction] // no route template in the source
        [HttpGet]
        public async Task<IActionResult> DescargarZipDocumentos(int id)
        {
            try
            {
                using var conn = new SqlConnection(_connectionString);

                // Dapper returns a dynamic row, which is why it is cast to IDictionary<string,
                // object> below to read columns by name.
                var factura = await conn.QueryFirstOrDefaultAsync(
                    "SP_ObtenerFacturaPorId",
                    new { Id = id },
                    commandType: CommandType.StoredProcedure);

                if (factura == null)
                    return NotFound("Factura no encontrada.");

                // Internal users skip the ownership check; everyone else must carry a client claim
                // whose number equals the invoice's IdCliente.
                if (!EsInterno())
                {
                    // The three claim names are tried in order, and the first one present wins.
                    var claimCliente = User?.FindFirst("ClienteId")?.Value
                                    ?? User?.FindFirst("clienteId")?.Value
                                    ?? User?.FindFirst("ncliente")?.Value;
                    // An absent or non-numeric claim leaves clienteId null, which always leads to
                    // Forbid.
                    long? clienteId = long.TryParse(claimCliente, out var cid) ? cid : null;
                    long facturaCliente = Convert.ToInt64(((IDictionary<string, object>)factura)["IdCliente"] ?? 0L);
                    if (!clienteId.HasValue || facturaCliente != clienteId.Value)
                        return Forbid();
                }

                var f = (IDictionary<string, object>)factura;
                // A null Folio throws here and ends in the 500 response at the bottom.
                string folio = f["Folio"].ToString().Trim();
                string nombreZip = $"Factura_{folio}.zip";

                // The receipts are fetched with the same id that identified the invoice.
                var cfdisAsociados = (await conn.QueryAsync(
                    "SP_RecFin_ObtenerCfdisPorOrden",
                    new { IdOrden = id },
                    commandType: CommandType.StoredProcedure))
                    .Select(x => (IDictionary<string, object>)x).ToList();

                var rutasBD = new List<string>();
                // A failure to read the roots from the database is only logged, so the configured
                // root can still be used on its own.
                try
                {
                    var rutas = await conn.QueryAsync<string>(
                        "SP_EFOS_Helper_ObtenerRutasDB",
                        commandType: CommandType.StoredProcedure);
                    rutasBD.AddRange(rutas.Where(r => !string.IsNullOrWhiteSpace(r)));
                }
                catch (Exception exRutas)
                {
                    _logger.LogWarning(exRutas, "No se pudieron obtener las rutas de documentos desde la base de datos.");
                }

                if (!string.IsNullOrWhiteSpace(_rutaDocumentosXml))
                    rutasBD.Add(_rutaDocumentosXml);

                var raicesNorm = new List<string>();
                foreach (var r in rutasBD)
                {
                    try
                    {
                        // Each root is made absolute, loses trailing separators and gets exactly
                        // one back, e.g. " D:\Cfdi\ " becomes "D:\Cfdi\". Roots that cannot be
                        // normalized are dropped silently.
                        raicesNorm.Add(Path.GetFullPath(r.Trim()).TrimEnd('\\', '/') + System.IO.Path.DirectorySeparatorChar);
                    }
                    catch { }
                }

                // This case-insensitive set is shared by every entry added, so names from
                // different receipts cannot collide in the archive.
                var nombresUsados = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                using var memoryStream = new MemoryStream();
                // leaveOpen is true so memoryStream outlives the archive, and the archive must be
                // disposed before the bytes are read so its directory gets written.
                using (var zipStream = new ZipArchive(memoryStream, ZipArchiveMode.Create, true))
                {
                    var sbMetadatos = new StringBuilder();
                    sbMetadatos.AppendLine("---------------------------------------------");
                    sbMetadatos.AppendLine($"   ORDEN INTERNO: {id}   ");
                    sbMetadatos.AppendLine("---------------------------------------------");
                    sbMetadatos.AppendLine($"Proveedor: {f["Proveedor"]}");
                    sbMetadatos.AppendLine($"Folio/UUID Base: {folio}");
                    // This uses the server's local clock.
                    sbMetadatos.AppendLine($"Fecha de Descarga: {DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}");
                    sbMetadatos.AppendLine("=============================================");
                    decimal totalNotasCredito = 0m;

                    foreach (var cfdi in cfdisAsociados)
                    {
                        // Both a null UUID and a blank one become "SIN_UUID".
                        string uuid = cfdi["UUID"]?.ToString()?.Trim() ?? "SIN_UUID";
                        if (string.IsNullOrWhiteSpace(uuid)) uuid = "SIN_UUID";
                        // Anything but letters, digits and hyphens becomes an underscore, e.g. "A1
                        // B2/C3" gives "A1_B2_C3". This value is used only in the names of rebuilt
                        // entries.
                        string uuidSafe = Regex.Replace(uuid, @"[^a-zA-Z0-9\-]", "_");

                        long? idCfdi = cfdi["Id"] != null ? Convert.ToInt64(cfdi["Id"]) : null;
                        int usado = cfdi["CfdiUsado"] != null ? Convert.ToInt32(cfdi["CfdiUsado"]) : 0;

                        // A row without an Id is listed but adds no files and nothing to the
                        // total.
                        if (idCfdi == null)
                        {
                            sbMetadatos.AppendLine($"CFDI: {uuid,-36} | ⚠ No tiene ID asociado en la BD. (Se omite el PDF y XML)");
                            continue;
                        }

                        // A CfdiUsado value of 0 or 1 passes. Anything above 1 is noted as a
                        // duplicate, skipped and left out of the total.
                        if (usado > 1)
                        {
                            sbMetadatos.AppendLine($"CFDI: {uuid,-36} | ⚠ CFDI duplicado en la base de datos");
                            continue;
                        }

                        decimal totalMon = 0m;
                        // A value that does not parse under the current culture leaves totalMon at
                        // 0.
                        if (cfdi["TotalMON"] != null) decimal.TryParse(cfdi["TotalMON"].ToString(), out totalMon);

                        // The sum covers only rows that passed the Id and duplicate checks. For
                        // example, rows of 1,250.50 and 300 give 1,550.50 in the final line.
                        totalNotasCredito += totalMon;
                        sbMetadatos.AppendLine($"CFDI: {uuid,-36} | Monto: ${totalMon:N2}");

                        string rutaRel = cfdi["RutaRelativa"]?.ToString();

                        // For the PDF, the stored RutaPDF is tried first against the normalized
                        // roots, and RutaRelativa is the fallback.
                        string rutaPdfAbs = ResolverRutaSegura(cfdi["RutaPDF"]?.ToString(), ".pdf", raicesNorm)
                                            ?? ResolverAbsolutaPorRel(rutaRel, ".pdf", raicesNorm);
                        string rutaXmlAbs = ResolverRutaSegura(cfdi["RutaXML"]?.ToString(), ".xml", raicesNorm);

                        // The XML falls back in order: the stored RutaXML, then the PDF's sibling,
                        // then RutaRelativa. For example, D:\Cfdi\Lote\abc.pdf yields
                        // D:\Cfdi\Lote\abc.xml, used only if it is inside a root and exists.
                        if (rutaXmlAbs == null && rutaPdfAbs != null)
                        {
                            string baseCand = Path.ChangeExtension(rutaPdfAbs, ".xml");
                            if (EstaDentroDeRaices(baseCand, raicesNorm) && System.IO.File.Exists(baseCand))
                                rutaXmlAbs = baseCand;
                        }
                        if (rutaXmlAbs == null)
                            rutaXmlAbs = ResolverAbsolutaPorRel(rutaRel, ".xml", raicesNorm);

                        // made turns true only once the PDF entry is written. A receipt with only
                        // a disk XML still goes on to the database step.
                        bool made = false;
                        try
                        {
                            // The XML is added before the PDF, so if the XML copy throws, the PDF
                            // is never attempted and made stays false.
                            if (rutaXmlAbs != null)
                                zipStream.CreateEntryFromFile(rutaXmlAbs, NombreUnicoEnZip(rutaXmlAbs, nombresUsados));

                            if (rutaPdfAbs != null)
                            {
                                zipStream.CreateEntryFromFile(rutaPdfAbs, NombreUnicoEnZip(rutaPdfAbs, nombresUsados));
                                made = true;
                            }
                        }
                        catch (Exception exZip)
                        {
                            // The failure is logged and noted in the summary, and processing
                            // continues with the database fallback for this receipt.
                            _logger.LogWarning(exZip, "No se pudieron agregar al ZIP los archivos del CFDI {IdCfdi}", new object?[] { idCfdi });
                            sbMetadatos.AppendLine($"⚠ Error al inyectar al ZIP los archivos del CFDI {uuid}.");
                        }

                        if (made) continue;

                        string? xmlDesdeBd = await conn.ExecuteScalarAsync<string?>(
                            "SP_Dcs_ObtenerXmlPorCFDI",
                            new { IdCfdi = idCfdi.Value },
                            commandType: CommandType.StoredProcedure);
                        if (!string.IsNullOrWhiteSpace(xmlDesdeBd))
                        {
                            // The stored XML is written as UTF-8 under
                            // "<uuidSafe>_RECONSTRUIDO.xml", made unique through the shared name
                            // set.
                            using (var zXml = zipStream.CreateEntry(NombreUnicoEnZip(uuidSafe + "_RECONSTRUIDO.xml", nombresUsados)).Open())
                            using (var sw = new StreamWriter(zXml, Encoding.UTF8)) { sw.Write(xmlDesdeBd); }

                            try
                            {
                                // The template is looked for under the application base directory
                                // first, then under the current working directory.
                                string rutaPlantilla = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plantillas", "FacturaCfdi.html");
                                if (!System.IO.File.Exists(rutaPlantilla))
                                    rutaPlantilla = Path.Combine(Directory.GetCurrentDirectory(), "Plantillas", "FacturaCfdi.html");

                                var pdfService = new EnlaceComercialPro.Services.PdfGeneratorService(rutaPlantilla);
                                // If PDF generation throws, the rebuilt XML entry stays in the
                                // archive and the summary records the error.
                                byte[] pdfBytes = await pdfService.GenerarFacturaPdfAsync(xmlDesdeBd);

                                using (var zPdf = zipStream.CreateEntry(NombreUnicoEnZip(uuidSafe + "_RECONSTRUIDO.pdf", nombresUsados)).Open())
                                using (var msPdf = new MemoryStream(pdfBytes)) { msPdf.CopyTo(zPdf); }

                                sbMetadatos.AppendLine($"✓ CFDI {uuid} reconstruido exitosamente.");
                            }
                            catch (Exception ex)
                            {
                                _logger.LogWarning(ex, "No se pudo reconstruir el PDF del CFDI {IdCfdi}", new object?[] { idCfdi });
                                sbMetadatos.AppendLine($"⚠ Error al reconstruir {uuid}.");
                            }

                            // This note is appended whether or not the PDF rebuild succeeded.
                            sbMetadatos.AppendLine($"ℹ XML del CFDI {uuid} recuperado desde la base de datos.");
                        }
                        else
                        {
                            // This case means no PDF was added from disk and the database returned
                            // no XML text.
                            sbMetadatos.AppendLine($"⚠ CFDI {uuid} no encontrado en disco ni en base de datos.");
                        }
                    }

                    sbMetadatos.AppendLine("=============================================");
                    sbMetadatos.AppendLine($"TOTAL VENTA INTERNO OC: ${totalNotasCredito:N2}");
                    sbMetadatos.AppendLine("---------------------------------------------");

                    // The summary is written after the loop so it carries every per-receipt note
                    // and the final total.
                    using (var zipEntry = zipStream.CreateEntry("Resumen_Documentos.txt").Open())
                    using (var writer = new StreamWriter(zipEntry, Encoding.UTF8)) { writer.Write(sbMetadatos.ToString()); }
                }
                memoryStream.Position = 0;
                // ToArray copies the whole buffer after the archive has been closed, so the
                // finished ZIP is returned under "Factura_<folio>.zip".
                return File(memoryStream.ToArray(), "application/zip", nombreZip);
            }
            catch (Exception ex)
            {
                // Any failure not caught inside the loop ends here. The partly built archive is
                // discarded, and the caller gets a generic 500 message.
                _logger.LogError(ex, "Error al generar el ZIP de documentos de la factura {Id}", id);
                return StatusCode(StatusCodes.Status500InternalServerError, "Error al generar el ZIP de la factura.");
            }
        }
    }
}
