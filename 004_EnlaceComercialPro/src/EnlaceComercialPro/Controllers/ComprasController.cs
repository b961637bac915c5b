/*
 * Handles purchase invoices that arrive as CFDI XML files, stored in SQL Server through Dapper on
 * the current company's connection string. leer-xml parses an upload into a CompraDto and writes
 * nothing. guardar-con-pdf takes a CompraDto as JSON, refuses a UUID that is already stored,
 * registers an unknown supplier RFC, writes an optional PDF to a fixed folder, and inserts the
 * header and its lines in one transaction. ver-pdf streams the stored PDF, and eliminar removes
 * the file, the lines and the header. Exceptions become a 500 that carries the exception message.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using System.Xml.Linq;
using EnlaceComercialPro.Services;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    [Authorize]
    public class ComprasController : Controller
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read on every use, so each query runs against whatever connection string the company
        /// context returns at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public ComprasController(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        /// <summary>
        /// Serves the dashboard view from an explicit path rather than by convention, passing
        /// MenuActivo = Compras to it.
        /// </summary>
        [HttpGet("dashboard")]
        public IActionResult DashboardCompras()
        {
            ViewData["MenuActivo"] = "Compras";
            return View("~/Views/EnlaceComercialPro/DashboardCompras.cshtml");
        }

        [HttpGet("lista-compras")]
        public async Task<IActionResult> ListaCompras()
        {
            try
            {
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // Returns every column of every purchase as dynamic rows, newest FechaRegistro
                    // first, without paging.
                    var data = await db.QueryAsync("SELECT * FROM ECP_Compras ORDER BY FechaRegistro DESC");
                    return Ok(data);
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { mensaje = "Error obteniendo historial: " + ex.Message });
            }
        }

        /// <summary>
        /// Parses the file and saves nothing; the CompraDto it returns has the shape
        /// guardar-con-pdf reads.
        /// </summary>
        [HttpPost("leer-xml")]
        public IActionResult LeerXml(IFormFile archivo)
        {
            // A missing or zero-length upload is refused before any parsing.
            if (archivo == null || archivo.Length == 0)
            {
                return BadRequest(new { mensaje = "No se recibió archivo" });
            }

            try
            {
                using (var stream = archivo.OpenReadStream())
                {
                    // Malformed XML throws here and reaches the catch below, so it answers 500
                    // rather than 400.
                    var xml = XDocument.Load(stream);
                    XNamespace cfdi = "http://www.sat.gob.mx/cfd/4";
                    XNamespace cfdi33 = "http://www.sat.gob.mx/cfd/3";

                    // The root is looked up in the version 4 namespace first, then in the version
                    // 3 one. Child elements are then searched in whatever namespace the root
                    // actually uses, so both versions go through the same code.
                    var comp = xml.Element(cfdi + "Comprobante") ?? xml.Element(cfdi33 + "Comprobante");

                    if (comp == null)
                    {
                        return BadRequest(new { mensaje = "El archivo no es un CFDI válido (Formato XML incorrecto)." });
                    }

                    var emisor = comp.Element(comp.Name.Namespace + "Emisor");

                    // Attributes carry no namespace. A missing element or attribute gives null
                    // here instead of throwing.
                    var rfc = emisor?.Attribute("Rfc")?.Value;
                    var nombre = emisor?.Attribute("Nombre")?.Value;

                    var subTotal = comp.Attribute("SubTotal")?.Value;
                    var total = comp.Attribute("Total")?.Value;
                    var moneda = comp.Attribute("Moneda")?.Value;

                    var serie = comp.Attribute("Serie")?.Value;
                    var folioVal = comp.Attribute("Folio")?.Value;
                    // A null part concatenates as empty. For example, Serie "A" and Folio "123"
                    // give "A123", and both missing give "".
                    var folioFinal = (serie + folioVal).Trim();

                    var fecha = comp.Attribute("Fecha")?.Value;
                    var metodoPago = comp.Attribute("MetodoPago")?.Value;
                    var condicionesPago = comp.Attribute("CondicionesDePago")?.Value;

                    // Credit days are the first run of digits in CondicionesDePago. For example,
                    // "Credito 30 dias" gives 30, while "Contado", or a number too large for int,
                    // leaves 0.
                    int diasCredito = 0;
                    if (!string.IsNullOrEmpty(condicionesPago))
                    {
                        var match = System.Text.RegularExpressions.Regex.Match(condicionesPago, @"\d+");
                        if (match.Success) int.TryParse(match.Value, out diasCredito);
                    }

                    // A failed parse leaves 0. Amounts are read with the invariant culture (dot as decimal separator).
                    decimal.TryParse(subTotal, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal subVal);
                    decimal.TryParse(total, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal totalVal);
                    // Fecha is parsed with the server's current culture. When that fails, fechaVal
                    // stays DateTime.MinValue, which is turned into a null FechaFactura below.
                    DateTime.TryParse(fecha, out DateTime fechaVal);

                    var impuestos = comp.Element(comp.Name.Namespace + "Impuestos");
                    // Total tax is transferred plus withheld. For example, 160.00 and 10.00 give
                    // 170.00; with no Impuestos element it stays 0.
                    decimal impuestosVal = 0;
                    if (impuestos != null)
                    {
                        decimal.TryParse(impuestos.Attribute("TotalImpuestosTrasladados")?.Value ?? "0", NumberStyles.Number, CultureInfo.InvariantCulture, out decimal tras);
                        decimal.TryParse(impuestos.Attribute("TotalImpuestosRetenidos")?.Value ?? "0", NumberStyles.Number, CultureInfo.InvariantCulture, out decimal reten);
                        impuestosVal = tras + reten;
                    }

                    var conceptos = comp.Element(comp.Name.Namespace + "Conceptos");
                    var listaPartidas = new List<PartidaDto>();

                    if (conceptos != null)
                    {
                        // One PartidaDto is made per Concepto, in document order. Numbers that
                        // fail to parse become 0, and missing text attributes stay null.
                        foreach (var conc in conceptos.Elements(comp.Name.Namespace + "Concepto"))
                        {
                            decimal.TryParse(conc.Attribute("Cantidad")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal cant);
                            decimal.TryParse(conc.Attribute("ValorUnitario")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal valU);
                            decimal.TryParse(conc.Attribute("Importe")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal imp);

                            listaPartidas.Add(new PartidaDto
                            {
                                ClaveProdServ = conc.Attribute("ClaveProdServ")?.Value,
                                NoIdentificacion = conc.Attribute("NoIdentificacion")?.Value,
                                Descripcion = conc.Attribute("Descripcion")?.Value,
                                Cantidad = cant,
                                ValorUnitario = valU,
                                Importe = imp
                            });
                        }
                    }

                    // The stamp sits inside Complemento under its own namespace, not the
                    // comprobante's. A file without it gives a null Uuid.
                    var complemento = comp.Element(comp.Name.Namespace + "Complemento");
                    XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
                    var timbre = complemento?.Element(tfd + "TimbreFiscalDigital");
                    var uuid = timbre?.Attribute("UUID")?.Value;

                    // FechaVencimiento is not set here, so it leaves as null.
                    return Ok(new CompraDto
                    {
                        Uuid = uuid,
                        ProveedorRFC = rfc,
                        ProveedorNombre = nombre,
                        Subtotal = subVal,
                        Total = totalVal,
                        Moneda = moneda,
                        Folio = folioFinal,
                        FechaFactura = fechaVal == DateTime.MinValue ? null : fechaVal,
                        TotalImpuestos = impuestosVal,
                        MetodoPago = metodoPago,
                        CondicionesDePago = condicionesPago,
                        DiasCredito = diasCredito,
                        Partidas = listaPartidas
                    });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { mensaje = "Error al leer el XML: " + ex.Message });
            }
        }

        [HttpPost("guardar-con-pdf")]
        public async Task<IActionResult> GuardarCompraConPdf(
            [FromForm] string compraJson,
            [FromForm] IFormFile? pdfFile)
        {
            try
            {
                // Property names match case-insensitively, so camelCase JSON binds. A literal JSON
                // null gives a 400, while malformed JSON throws into the catch as a 500.
                var req = JsonSerializer.Deserialize<CompraDto>(compraJson, new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
                if (req == null) return BadRequest(new { mensaje = "Datos de compra inválidos." });

                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // A UUID already present in ECP_Compras stops the save with a 400 before any
                    // file or row is written.
                    var existe = await db.QueryFirstOrDefaultAsync<int?>(
                        "SELECT IdCompra FROM ECP_Compras WHERE UUID = @uuid", new { uuid = req.Uuid });

                    if (existe.HasValue)
                        return BadRequest(new { mensaje = "Esta factura (UUID) ya fue registrada previamente en tus Compras." });

                    var idProveedor = await db.QueryFirstOrDefaultAsync<int?>(
                        "SELECT IdProveedor FROM ECP_Proveedores WHERE RFC = @rfc", new { rfc = req.ProveedorRFC });

                    // Suppliers are keyed by RFC: a new RFC is added with the invoice's supplier
                    // name, and an empty RFC adds nothing.
                    if (!idProveedor.HasValue && !string.IsNullOrEmpty(req.ProveedorRFC))
                    {
                        await db.ExecuteAsync("INSERT INTO ECP_Proveedores (RFC, NombreOficial) VALUES (@rfc, @nombre)",
                            new { rfc = req.ProveedorRFC, nombre = req.ProveedorNombre });
                    }

                    string? rutaPdfFinal = null;

                    if (pdfFile != null && pdfFile.Length > 0)
                    {
                        // Fixed destination folder, created on first use.
                        string carpetaDestino = @"C:\Portal_ZALSAZO\DocumentosRecibidos\Compras";
                        if (!Directory.Exists(carpetaDestino))
                            Directory.CreateDirectory(carpetaDestino);

                        // The name is RFC_Folio_UUID.pdf, with invalid file-name characters and
                        // spaces turned into underscores. For example, RFC "ABC", folio "A 12" and
                        // UUID "u1" give ABC_A_12_u1.pdf.
                        string nombreArchivo = LimpiarNombreArchivo($"{req.ProveedorRFC}_{req.Folio}_{req.Uuid}.pdf").Replace(" ", "_");
                        string carpetaCompleta = Path.GetFullPath(carpetaDestino);
                        rutaPdfFinal = Path.GetFullPath(Path.Combine(carpetaCompleta, nombreArchivo));

                        // The resolved path must begin with the folder plus a separator
                        // (case-insensitive), so any name that resolves outside the folder is
                        // refused.
                        if (!rutaPdfFinal.StartsWith(carpetaCompleta.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                            return BadRequest(new { mensaje = "Nombre de archivo PDF inválido." });

                        // FileMode.Create overwrites a file that already has the same name.
                        using (var fs = new FileStream(rutaPdfFinal, FileMode.Create))
                        {
                            await pdfFile.CopyToAsync(fs);
                        }
                    }

                    // FechaEmision comes from the server's GETDATE(). OUTPUT INSERTED.IdCompra
                    // returns the new key that the detail rows need.
                    string sqlInsert = @"INSERT INTO ECP_Compras (UUID, ProveedorRFC, ProveedorNombre, FechaEmision, Subtotal, Total, Moneda, UsuarioImportador, Folio, FechaFactura, TotalImpuestos, RutaPDF, MetodoPago, CondicionesDePago, DiasCredito, FechaVencimiento) 
                                       OUTPUT INSERTED.IdCompra
                                       VALUES (@Uuid, @ProveedorRFC, @ProveedorNombre, GETDATE(), @Subtotal, @Total, @Moneda, @Usuario, @Folio, @FechaFactura, @TotalImpuestos, @RutaPDF, @MetodoPago, @CondicionesDePago, @DiasCredito, @FechaVencimiento)";

                    // BeginTransaction needs an open connection; the earlier Dapper calls opened
                    // and closed it on their own.
                    await db.OpenAsync();
                    using var tx = db.BeginTransaction();
                    // UsuarioImportador is the signed-in user's name, or "Sistema" when there is
                    // none.
                    int idCompra = await db.QuerySingleAsync<int>(sqlInsert, new
                    {
                        req.Uuid,
                        req.ProveedorRFC,
                        req.ProveedorNombre,
                        req.Subtotal,
                        req.Total,
                        req.Moneda,
                        Usuario = User.Identity?.Name ?? "Sistema",
                        req.Folio,
                        req.FechaFactura,
                        req.TotalImpuestos,
                        RutaPDF = rutaPdfFinal,
                        req.MetodoPago,
                        req.CondicionesDePago,
                        req.DiasCredito,
                        req.FechaVencimiento
                    }, transaction: tx);

                    // Each line uses the new IdCompra and the same transaction. If any insert
                    // throws, Commit is never reached, and disposing the transaction rolls back
                    // the header and the lines together.
                    if (req.Partidas != null && req.Partidas.Any())
                    {
                        string sqlDetalle = @"INSERT INTO ECP_ComprasDetalle (IdCompra, ClaveProdServ, NoIdentificacion, Descripcion, Cantidad, ValorUnitario, Importe) 
                                          VALUES (@IdCompra, @ClaveProdServ, @NoIdentificacion, @Descripcion, @Cantidad, @ValorUnitario, @Importe)";

                        foreach (var item in req.Partidas)
                        {
                            await db.ExecuteAsync(sqlDetalle, new
                            {
                                IdCompra = idCompra,
                                item.ClaveProdServ,
                                item.NoIdentificacion,
                                item.Descripcion,
                                item.Cantidad,
                                item.ValorUnitario,
                                item.Importe
                            }, transaction: tx);
                        }
                    }

                    tx.Commit();
                    return Ok(new { ok = true, id = idCompra });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { mensaje = "Error guardando en BD (Compra+PDF): " + ex.Message });
            }
        }

        /// <summary>
        /// Replaces each character the platform forbids in file names, which includes the directory
        /// separator, with an underscore.
        /// </summary>
        private static string LimpiarNombreArchivo(string nombre)
        {
            var invalidos = Path.GetInvalidFileNameChars();
            return new string(nombre.Select(c => Array.IndexOf(invalidos, c) >= 0 ? '_' : c).ToArray());
        }

        [HttpGet("ver-pdf/{id}")]
        public async Task<IActionResult> VerPdfCompra(int id)
        {
            try
            {
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // RutaPDF holds the absolute path saved at import time. A purchase with none,
                    // or whose file is gone, gives 404.
                    var ruta = await db.QueryFirstOrDefaultAsync<string>("SELECT RutaPDF FROM ECP_Compras WHERE IdCompra = @id", new { id });

                    if (string.IsNullOrEmpty(ruta) || !System.IO.File.Exists(ruta))
                        return NotFound("PDF no encontrado o no se adjuntó archivo a esta orden.");

                    // Not wrapped in using, because the file result disposes the stream once the
                    // response has been written.
                    var stream = new FileStream(ruta, FileMode.Open, FileAccess.Read);
                    return File(stream, "application/pdf");
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, "Error leyendo PDF: " + ex.Message);
            }
        }

        [HttpDelete("eliminar/{id}")]
        public async Task<IActionResult> EliminarCompra(int id)
        {
            try
            {
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    var ruta = await db.QueryFirstOrDefaultAsync<string>(
                        "SELECT RutaPDF FROM ECP_Compras WHERE IdCompra = @id", new { id });

                    // The file goes first, and a failed delete is swallowed, so the rows are
                    // deleted anyway.
                    if (!string.IsNullOrEmpty(ruta) && System.IO.File.Exists(ruta))
                    {
                        try { System.IO.File.Delete(ruta); } catch { }
                    }

                    // Lines are deleted before the header, so nothing still refers to the IdCompra
                    // when the header row goes.
                    await db.ExecuteAsync("DELETE FROM ECP_ComprasDetalle WHERE IdCompra = @id", new { id });

                    var rows = await db.ExecuteAsync("DELETE FROM ECP_Compras WHERE IdCompra = @id", new { id });
                    // Zero rows deleted means no purchase had that id.
                    if (rows == 0) return NotFound(new { mensaje = "Compra no encontrada." });

                    return Ok(new { ok = true });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { mensaje = "Error eliminando la compra: " + ex.Message });
            }
        }
    }

    /// <summary>
    /// Carries a parsed invoice from leer-xml to the caller and back into guardar-con-pdf as JSON.
    /// leer-xml never sets FechaVencimiento; only the posted JSON does.
    /// </summary>
    public class CompraDto
    {
        public string? Uuid { get; set; }
        public string ProveedorRFC { get; set; }
        public string ProveedorNombre { get; set; }
        public decimal Subtotal { get; set; }
        public decimal Total { get; set; }
        public string? Moneda { get; set; }
        public string? Folio { get; set; }
        public DateTime? FechaFactura { get; set; }
        public decimal TotalImpuestos { get; set; }
        public string? MetodoPago { get; set; }
        public string? CondicionesDePago { get; set; }
        public int DiasCredito { get; set; }
        public DateTime? FechaVencimiento { get; set; }
        /// <summary>
        /// Starts as an empty list, so JSON without Partidas still binds to a usable list. An
        /// explicit null is caught by the check in the save.
        /// </summary>
        public List<PartidaDto> Partidas { get; set; } = new();
    }

    /// <summary>
    /// One invoice line. Importe is stored as read from the XML, not recomputed from Cantidad and
    /// ValorUnitario.
    /// </summary>
    public class PartidaDto
    {
        public string? ClaveProdServ { get; set; }
        public string? NoIdentificacion { get; set; }
        public string? Descripcion { get; set; }
        public decimal Cantidad { get; set; }
        public decimal ValorUnitario { get; set; }
        public decimal Importe { get; set; }
    }
}
