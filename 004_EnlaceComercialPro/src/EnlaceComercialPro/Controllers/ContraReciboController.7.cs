/*
 * Records a payment receipt for a contra recibo inside one SQL transaction: it rejects a second
 * payment for the same recibo, optionally saves the uploaded PDF under a per-client, per-year
 * folder, works out the payment date, and inserts a row holding a JSON acknowledgement that is
 * also returned to the caller. EstaDentroDe confines the PDF folder to the Pagos base directory.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using System;
using System.Threading.Tasks;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers
{
    [Authorize]
    [ApiController]
    [RequiresModule("MOD_CONTRARECIBOS", "MOD_FINANCIERO")]
    public partial class ContraReciboController : Controller
    {
        [HttpPost]
        public async Task<IActionResult> ConfirmarPagoParcial([FromBody] PagoParcialRequest req)
        {
            try
            {
                using var connection = new SqlConnection(_connectionString);
                await connection.OpenAsync();
                using var tx = connection.BeginTransaction();

                // Validar duplicidad
                if (req.IdContraRecibo > 0)
                {
                    // UPDLOCK with HOLDLOCK keeps the key range locked until commit, so a
                    // concurrent request for the same IdContraRecibo waits here instead of also
                    // finding no row and inserting a duplicate. An early return leaves the
                    // transaction uncommitted, and disposing it rolls back.
                    string? existeFolio = await connection.QueryFirstOrDefaultAsync<string>("SELECT FolioRecepcion FROM ECP_PagosRecibidos WITH (UPDLOCK, HOLDLOCK) WHERE IdContraRecibo = @id", new { id = req.IdContraRecibo }, transaction: tx);
                    if (!string.IsNullOrEmpty(existeFolio))
                        return BadRequest(new { error = "Ya se registró un pago para este Contra Recibo (Folio: " + existeFolio + ")." });
                }

                // 1. Generar Folio y Guardar Archivo
                string folio = req.IdContraRecibo > 0 ? $"REC-{DateTime.Now:yyyyMMdd}-{req.IdContraRecibo}" : $"REC-{DateTime.Now:yyyyMMddHHmmss}-M{DateTime.Now.Ticks % 10000}";
                // Stored as RutaArchivo when no PDF is sent, so the column always has text.
                string rutaGuardado = "(Sin Comprobante)";

                if (!string.IsNullOrEmpty(req.PdfBase64)) {
                    byte[] pdfBytes = Convert.FromBase64String(req.PdfBase64);
                    
                    string rfcCarpeta = req.DatosExtraidos?.Rfc ?? "S_RFC";
                    string rutaServer = Path.Combine(_rutaDocumentosXml, "Pagos", $"{rfcCarpeta}_{req.Cliente}", DateTime.Now.Year.ToString()).Replace(" ", "_");
                    string rutaBasePagos = Path.GetFullPath(Path.Combine(_rutaDocumentosXml, "Pagos").Replace(" ", "_"));
                    // Rfc and Cliente come from the request, so a value holding ".." segments
                    // could point outside Pagos; such a path is refused before any folder or file
                    // is created.
                    if (!EstaDentroDe(rutaBasePagos, Path.GetFullPath(rutaServer)))
                        return BadRequest(new { error = "El RFC o el nombre del cliente no es válido para la carpeta de comprobantes." });
                    
                    if (!Directory.Exists(rutaServer)) Directory.CreateDirectory(rutaServer);
                    rutaGuardado = Path.Combine(rutaServer, $"{folio}.pdf");
                    await System.IO.File.WriteAllBytesAsync(rutaGuardado, pdfBytes);
                }

                // 2. Preparar Objetos JSON
                DateTime? fechaOp = null;
                if (!string.IsNullOrEmpty(req.FechaPago)) {
                    if (DateTime.TryParse(req.FechaPago, out DateTime parsedDate)) fechaOp = parsedDate;
                } else if (!string.IsNullOrEmpty(req.DatosExtraidos?.FechaPago)) {
                    // Read as day, month, year, e.g. "dd/mm/yy" is rebuilt as "20yy-mm-dd" before
                    // parsing; an explicit FechaPago takes precedence, and an unparsable one
                    // leaves fechaOp null with no fallback to the extracted value.
                    var dMatch = Regex.Match(req.DatosExtraidos.FechaPago, @"(\d{2})[-/\s](\d{2})[-/\s](\d{2,4})");
                    if (dMatch.Success) {
                        string y = dMatch.Groups[3].Value;
                        if(y.Length == 2) y = "20" + y; // Asumir siglo 21
                        // Formato seguro yyyy-MM-dd para C#
                        if(DateTime.TryParse($"{y}-{dMatch.Groups[2].Value}-{dMatch.Groups[1].Value}", out DateTime parsedDate2)) fechaOp = parsedDate2;
                    }
                }
                var _detalles = req.Detalles ?? new List<DetalleFacturaPago>();
                var _filtradas = req.FacturasFiltradas ?? new List<string>();
                // Keeps lines with a positive amount plus any zero-amount line whose Id the client
                // listed in FacturasFiltradas.
                var detallesParaJson = _detalles.Where(t => t.Monto > 0 || _filtradas.Contains(t.Id)).ToList();

                var jsonAcuse = new 
                {
                    FolioRecepcion = folio,
                    IdContraRecibo = req.IdContraRecibo,
                    IdCliente = req.ClienteId,
                    MontoTotal = req.Monto,
                    Cliente = req.Cliente,
                    Detalles = detallesParaJson,
                    DatosOCR = req.DatosExtraidos,
                    Validado = true
                };

                // Prefers the GivenName claim, then the identity name, and writes "Admin" when
                // neither exists.
                string user = User?.Claims?.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.GivenName)?.Value ?? User?.Identity?.Name ?? "Admin";

                await connection.ExecuteAsync(
                    @"INSERT INTO ECP_PagosRecibidos (IdContraRecibo, FolioRecepcion, MontoValidado, RutaArchivo, JSON_Acuse, Usuario, Empresa, FechaPago) 
                      VALUES (@id, @folio, @monto, @ruta, @json, @usr, 'IBC', @fechaOp)", 
                    new { 
                        id = req.IdContraRecibo, 
                        folio, 
                        monto = req.Monto, 
                        ruta = rutaGuardado, 
                        json = JsonSerializer.Serialize(jsonAcuse),
                        usr = user,
                        fechaOp = fechaOp
                    }, transaction: tx);
                tx.Commit();

                // Returns the same object serialized into JSON_Acuse, so the response matches the
                // stored acknowledgement.
                return Ok(jsonAcuse);
            }
            catch (Exception ex) {
                _logger.LogError(ex, "[ConfirmarPagoParcial] Error al procesar pago parcial para CR #{CR}", req?.IdContraRecibo);
                // Also catches a malformed PdfBase64 (FormatException); the uncommitted
                // transaction is rolled back on disposal.
                return StatusCode(500, new { error = "Error interno: " + ex.Message });
            }
        }

        private static bool EstaDentroDe(string carpetaBase, string ruta)
        {
            // Example: base …\Pagos and ruta …\Pagos\X_Y\year give "X_Y\year", accepted; a ruta
            // escaping upward gives a ".."-prefixed result, rejected; the base itself gives ".",
            // also rejected. A ruta on another drive comes back rooted and fails the last check.
            string relativa = Path.GetRelativePath(carpetaBase, ruta);
            return relativa != "." && relativa != ".."
                && !relativa.StartsWith(".." + Path.DirectorySeparatorChar)
                && !relativa.StartsWith(".." + Path.AltDirectorySeparatorChar)
                && !Path.IsPathRooted(relativa);
        }
    }
}
