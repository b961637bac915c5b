/*
 * Handles receipt (contra recibo) writes, the payment listing for one receipt, and file downloads.
 * `Guardar` creates or edits a receipt inside one transaction. It rejects folios already tied to
 * another receipt, rewrites the detail rows, and appends a "ContraRecibo #id del dd/MM/yyyy" mark
 * to the `Comments` of each matching docDocument row. The edit branch of `Guardar` and `Eliminar`
 * remove that mark by exact string replacement, so all three places must build it identically from
 * the id and the stored `FechaCR`. Evidence files live in a folder per receipt id, and
 * `DescargarArchivo` serves only files that resolve inside two base folders.
 */
using System.Data;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Repositories;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services;
using System.IO.Compression;
using MimeKit;
using Google.Apis.Calendar.v3;
using QRCoder;
using System.Drawing;
using System.IO;


namespace EnlaceComercialPro.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// Read from `_companyContext` on every access instead of being cached, so each query uses
        /// whatever connection string the context holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public ContraReciboController(
            IConfiguration configuration,
            IDashboardRepository dashboardRepository,
            ILogger<ContraReciboController> logger,
            ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            // The configured folder is also one of the allowed download roots in
            // `DescargarArchivo`. The literal path applies only when the key is absent.
            _rutaDocumentosXml = configuration.GetValue<string>("Rutas:DocumentosLorlerel") 
                ?? @"C:\Compacw\Empresas\telteVex\Documentos\";
            _dashboardRepository = dashboardRepository;
            _logger = logger;
        }


        [HttpGet("/api/EnlaceComercialPro/pagos-contrarecibo/{id}")]
        public async Task<IActionResult> GetPagosContraRecibo(int id)
        {
            // Only a customer user (a ClienteId claim above 0) is held to his own receipts.
            if (User.GetClienteId() != null && !await UsuarioPuedeAccederCR(id)) return Forbid();
            // One connection serves all three queries. Each query has its own `try`, so a failure
            // in one does not stop the others.
            using var db = new SqlConnection(_connectionString);

            // Collects the rows of the first two queries in one list: first-query rows come first,
            // each group keeping its own SQL ordering.
            var todos = new List<IDictionary<string, object?>>();
            string? errBritevex = null;
            string? errManual   = null;

            // ─── Query 1: Pagos vía BriteVex ───
            try
            {
                // For each invoice in the receipt detail, lists the uncancelled payment operations
                // applied to it. The NULL columns and matching aliases give these rows the same
                // shape as the manual rows below.
                var sqlBritevex = @"
                    SELECT
                        df.Folio                                                          AS folioFactura,
                        fo.DateOperation                                                  AS fechaCarga,
                        ISNULL(fo.FolioPrefix,'') + ISNULL(fo.DocumentNumber,'')         AS folioRecepcion,
                        vws.CFDIFolioFiscal                                               AS uuid,
                        dp.Amount                                                         AS montoValidado,
                        NULL                                                              AS rutaArchivo,
                        NULL                                                              AS json_Acuse,
                        NULL                                                              AS usuario,
                        NULL                                                              AS empresa,
                        'BRITEVEX'                                                        AS origen
                    FROM ECP_DetalleFacturas df WITH(NOLOCK)
                    INNER JOIN docDocument doc WITH(NOLOCK)
                        ON df.Folio = doc.Folio
                        AND doc.CancelledOn IS NULL
                    INNER JOIN docDocumentPayment dp WITH(NOLOCK)
                        ON doc.DocumentID = dp.DocumentID
                    INNER JOIN docFinancialOperation fo WITH(NOLOCK)
                        ON dp.FinancialOperationID = fo.FinancialOperationID
                        AND fo.CancelledOn IS NULL
                    LEFT JOIN vwLBSDocumentCFDFinancialOperationStatus vws WITH(NOLOCK)
                        ON fo.FinancialOperationID = vws.FinancialOperationID
                    WHERE df.IdContraRecibo = @id
                    ORDER BY fo.DateOperation DESC";
                var registrosBritevex = await db.QueryAsync(sqlBritevex, new { id });
                todos.AddRange(registrosBritevex.Select(x => (IDictionary<string, object?>)x));
            }
            catch (Exception exC)
            {
                // Only the message is kept. It is returned to the client, or combined into a 500
                // if the second query also fails.
                errBritevex = exC.Message;
            }

            // ─── Query 2: Pagos registrados desde Enlace Facturación ───
            try
            {
                // Joins each uploaded payment to every detail invoice of the same receipt, so one
                // payment over invoices A and B yields two rows. OUTER APPLY looks in the acuse
                // JSON's `detalles` array for the entry whose `folio` or `Folio` equals that
                // invoice. Example: a 1000 payment whose JSON lists A with total 600 and B with
                // 400 gives rows A/600 and B/400. Without valid JSON or a matching entry, both
                // rows show the detail folio and 1000.
                var sqlManual = @"
                    SELECT
                        ISNULL(det.folioJson, d.Folio)          AS folioFactura,
                        p.FechaCarga                             AS fechaCarga,
                        p.FolioRecepcion                         AS folioRecepcion,
                        NULL                                     AS uuid,
                        ISNULL(det.montoJson, p.MontoValidado)  AS montoValidado,
                        p.RutaArchivo                            AS rutaArchivo,
                        p.JSON_Acuse                             AS json_Acuse,
                        p.Usuario                                AS usuario,
                        p.Empresa                                AS empresa,
                        'MANUAL'                                 AS origen
                    FROM ECP_PagosRecibidos p WITH(NOLOCK)
                    LEFT JOIN ECP_DetalleFacturas d WITH(NOLOCK)
                        ON d.IdContraRecibo = p.IdContraRecibo
                    OUTER APPLY (
                        SELECT TOP 1
                            JSON_VALUE(j.[value], '$.folio')                          AS folioJson,
                            TRY_CAST(JSON_VALUE(j.[value], '$.total') AS DECIMAL(18,2)) AS montoJson
                        FROM OPENJSON(p.JSON_Acuse, '$.detalles') j
                        WHERE p.JSON_Acuse IS NOT NULL
                          AND ISJSON(p.JSON_Acuse) = 1
                          AND (  JSON_VALUE(j.[value], '$.folio') = d.Folio
                              OR JSON_VALUE(j.[value], '$.Folio') = d.Folio )
                    ) det
                    WHERE p.IdContraRecibo = @id
                    ORDER BY p.FechaCarga DESC, d.Folio";
                var registrosManual = await db.QueryAsync(sqlManual, new { id });
                todos.AddRange(registrosManual.Select(x => (IDictionary<string, object?>)x));
            }
            catch (Exception exM)
            {
                errManual = exM.Message;
            }

            // ─── Query 3: Resumen de comprobantes manuales (1 fila por comprobante) ───
            var resumenManual = new List<IDictionary<string, object?>>();
            try
            {
                // One row per uploaded payment, without the invoice join, so each proof appears
                // once.
                var sqlResumen = @"
                    SELECT
                        p.FolioRecepcion  AS folioRecepcion,
                        p.MontoValidado   AS montoValidado,
                        p.RutaArchivo     AS rutaArchivo,
                        p.JSON_Acuse      AS json_Acuse,
                        p.FechaCarga      AS fechaCarga,
                        p.Usuario         AS usuario
                    FROM ECP_PagosRecibidos p WITH(NOLOCK)
                    WHERE p.IdContraRecibo = @id
                    ORDER BY p.FechaCarga DESC";
                var reg2 = await db.QueryAsync(sqlResumen, new { id });
                resumenManual = reg2.Select(x => (IDictionary<string, object?>)x).ToList();
            }
            catch (Exception ex2)
            {
                // A failure here is only logged and leaves `comprobantes` empty. It never
                // contributes to the 500 below.
                _logger.LogWarning(ex2, "Error silenciado en UnknownMethod");
            }

            // Si ambas queries fallaron, reportar error
            if (errBritevex != null && errManual != null)
                return StatusCode(500, new { error = $"BriteVex: {errBritevex} | Manual: {errManual}" });

            // Respuesta enriquecida: { facturas: [...], comprobantes: [...], errBritevex, errManual }
            return Ok(new {
                facturas      = todos,
                comprobantes  = resumenManual,
                errBritevex,
                errManual
            });
        }

        /// <summary>
        /// Requests are throttled by the "UploadPolicy" rate limiter.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/guardar")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
        public async Task<IActionResult> Guardar([FromBody] MaestroContraRecibo data)
        {
            // Rejected before any connection is opened.
            if (data.Detalles == null || !data.Detalles.Any())
                return BadRequest(new { success = false, message = "No hay facturas para registrar." });
                
            using var db = new SqlConnection(_connectionString);
            // The explicit open is needed because `BeginTransaction` requires an open connection.
            // Every command below passes `t` so all changes commit or roll back together.
            await db.OpenAsync();
            
            using var t = db.BeginTransaction();
            
            try
            {
                // An id above 0 means editing an existing receipt; 0 or less creates a new one.
                int id = data.IdContraRecibo;
                
                if (id > 0)
                {
                    // Modificación: Validar si ya tiene comprobantes registrados (Bloquear edición profunda)
                    var tieneComprobantes = await db.ExecuteScalarAsync<int>(
                        "SELECT COUNT(1) FROM ECP_PagosRecibidos WHERE IdContraRecibo = @id",
                        new { id }, t);
                        
                    // Early returns inside the `try` leave the transaction uncommitted. Disposing
                    // an uncommitted `SqlTransaction` rolls it back, so nothing is written.
                    if (tieneComprobantes > 0)
                    {
                        return BadRequest(new { success = false, message = "No se puede MODIFICAR un Contra Recibo que ya tiene comprobantes de pago registrados. Debe eliminar los pagos primero para mantener la integridad." });
                    }

                    // Validar que ningún folio en la lista ya esté ligado a otro Contra Recibo
                    foreach (var det in data.Detalles)
                    {
                        // Excludes the receipt being edited, so re-saving its own folios does not
                        // count as a conflict.
                        var otroCR = await db.QueryFirstOrDefaultAsync<int?>(
                            "SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @Folio AND IdContraRecibo <> @id",
                            new { det.Folio, id }, t);
                        if (otroCR.HasValue)
                            return BadRequest(new { success = false, message = $"El folio {det.Folio} ya está registrado en el Contra Recibo #{otroCR}." });
                    }

                    // The old folios and date are read before the detail rows are deleted, because
                    // the old marks can only be rebuilt from them.
                    var foliosAntiguos = await db.QueryAsync<string>(
                        "SELECT Folio FROM ECP_DetalleFacturas WHERE IdContraRecibo = @id",
                        new { id }, t);
                        
                    var oldFechaCR = await db.QueryFirstOrDefaultAsync<DateTime?>(
                        "SELECT FechaCR FROM ECP_ContraRecibos WHERE IdContraRecibo = @id",
                        new { id }, t);

                    // If the header row no longer exists, the date is null and old marks are left
                    // in place.
                    if (oldFechaCR.HasValue)
                    {
                        string oldFechaStr = oldFechaCR.Value.ToString("dd/MM/yyyy");
                        string oldMarca = $"ContraRecibo #{id} del {oldFechaStr}";
                        // The piped form is removed first so a " | mark" suffix disappears whole.
                        // The bare form then catches a mark that was the only content. Example:
                        // "Nota | ContraRecibo #12 del …" becomes "Nota".
                        string oldMarcaConPipe = $" | {oldMarca}";

                        foreach (var fOld in foliosAntiguos)
                        {
                            // `keycore` strips leading letters and trims, so "AB123" also matches
                            // a docDocument row storing "123". The third condition matches rows
                            // whose prefix plus folio equals the full text. Only document type 5
                            // is touched.
                            string keycore = System.Text.RegularExpressions.Regex.Replace(fOld ?? "", @"^[A-Za-z]+", "").Trim();                            await db.ExecuteAsync(@"
                                UPDATE docDocument 
                                SET Comments = REPLACE(REPLACE(Comments, @oldMarcaConPipe, ''), @oldMarca, '')
                                WHERE (Folio = @Folio OR Folio = @folioLimpio OR (ISNULL(FolioPrefix,'') + Folio) = @Folio) 
                                  AND DocumentTypeID = 5",
                                new { Folio = fOld, folioLimpio = keycore, oldMarcaConPipe, oldMarca }, t);
                        }
                    }

                    // The header is overwritten with the submitted customer, date and plant before
                    // the detail is rebuilt.
                    await db.ExecuteAsync(
                        "UPDATE ECP_ContraRecibos SET BusinessEntityID = @BusinessEntityID, FechaCR = @FechaCR, Planta = @Planta WHERE IdContraRecibo = @id", 
                        new { data.BusinessEntityID, data.FechaCR, data.Planta, id }, t);
                        
                    // Borramos el detalle actual antes de reinsertar las facturas editadas
                    await db.ExecuteAsync("DELETE FROM ECP_DetalleFacturas WHERE IdContraRecibo = @id", new { id }, t);
                }
                else
                {
                    // Validar que ningún folio en la lista ya esté ligado a otro Contra Recibo
                    foreach (var det in data.Detalles)
                    {
                        // For a new receipt, a folio already present in any detail row is a
                        // conflict.
                        var otroCR = await db.QueryFirstOrDefaultAsync<int?>(
                            "SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @Folio",
                            new { det.Folio }, t);
                        if (otroCR.HasValue)
                            return BadRequest(new { success = false, message = $"El folio {det.Folio} ya está registrado en el Contra Recibo #{otroCR}." });
                    }

                    // `SCOPE_IDENTITY()` returns the identity generated by this INSERT in the same
                    // batch. `data` serves as the parameter object, so `@BusinessEntityID`,
                    // `@FechaCR` and `@Planta` bind to its properties.
                    int nuevoId = await db.QuerySingleAsync<int>(
                        "INSERT INTO ECP_ContraRecibos (BusinessEntityID, FechaCR, Planta) VALUES (@BusinessEntityID, @FechaCR, @Planta); SELECT CAST(SCOPE_IDENTITY() as int);",
                        data, t);
                    id = nuevoId;
                }
                
                // `Orden` numbers the invoices 1, 2, 3… in the order they arrive in `Detalles`.
                int ord = 1;
                // The mark uses the new `FechaCR`, which is what a later edit or delete will read
                // back to remove it.
                string fechaStr = data.FechaCR.ToString("dd/MM/yyyy");
                // Insertar detalle marcando Planta e Indice (Orden)
                foreach(var det in data.Detalles)
                {
                    await db.ExecuteAsync(@"
                        INSERT INTO ECP_DetalleFacturas (Folio, IdContraRecibo, Planta, Orden) 
                        VALUES (@Folio, @id, @Planta, @Orden)", 
                        new { det.Folio, id, det.Planta, Orden = ord++ }, t);

                    // Escribir en Observaciones de Britevex
                    string keycore = System.Text.RegularExpressions.Regex.Replace(det.Folio ?? "", @"^[A-Za-z]+", "").Trim();                    await db.ExecuteAsync(@"
                        UPDATE docDocument 
                        SET Comments = LTRIM(RTRIM(ISNULL(Comments, ''))) + 
                                       CASE WHEN LTRIM(RTRIM(ISNULL(Comments, ''))) = '' THEN '' ELSE ' | ' END + 
                                       'ContraRecibo #' + CAST(@id AS VARCHAR) + ' del ' + @fechaStr
                        WHERE (Folio = @Folio OR Folio = @folioLimpioObj OR (ISNULL(FolioPrefix,'') + Folio) = @Folio) 
                          AND DocumentTypeID = 5 
                          AND CancelledOn IS NULL",
                        new { det.Folio, folioLimpioObj = keycore, id, fechaStr }, t);
                }
                
                // Committed only after every detail row and comment update has succeeded.
                t.Commit();
                return Ok(new { success = true, id });
            }
            catch(Exception ex)
            {
                // Any SQL failure undoes the header, detail and comment changes together, and the
                // client gets the message with a 500.
                t.Rollback();
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        /// <summary>
        /// Limited to the Admin and Gerente roles. It does not check for uploaded payments before
        /// deleting.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpDelete("/api/EnlaceComercialPro/eliminar/{id}")]
        [Authorize(Roles = "Admin,Gerente")]
        public async Task<IActionResult> Eliminar(int id)
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            
            using var t = db.BeginTransaction();
            try
            {
                // Folios and date are read first because the marks must be stripped before the
                // rows they are rebuilt from are deleted.
                var foliosDelete = await db.QueryAsync<string>(
                    "SELECT Folio FROM ECP_DetalleFacturas WHERE IdContraRecibo = @id",
                    new { id }, t);
                    
                var oldFecha = await db.QueryFirstOrDefaultAsync<DateTime?>(
                    "SELECT FechaCR FROM ECP_ContraRecibos WHERE IdContraRecibo = @id",
                    new { id }, t);
                    
                if (oldFecha.HasValue)
                {
                    string fStr = oldFecha.Value.ToString("dd/MM/yyyy");
                    string m = $"ContraRecibo #{id} del {fStr}";
                    string mConPipe = $" | {m}";
                    
                    // Uses the same piped-then-bare replacement and folio matching as the edit
                    // branch of `Guardar`.
                    foreach(var f in foliosDelete)
                    {
                        string keycore = System.Text.RegularExpressions.Regex.Replace(f ?? "", @"^[A-Za-z]+", "").Trim();                        await db.ExecuteAsync(@"
                            UPDATE docDocument 
                            SET Comments = REPLACE(REPLACE(Comments, @marcaConPipe, ''), @marca, '')
                            WHERE (Folio = @Folio OR Folio = @folioLimpioObj OR (ISNULL(FolioPrefix,'') + Folio) = @Folio) 
                              AND DocumentTypeID = 5",
                            new { Folio = f, folioLimpioObj = keycore, marcaConPipe = mConPipe, marca = m }, t);
                    }
                }

                // Detail rows are deleted before the header, inside the same transaction.
                await db.ExecuteAsync("DELETE FROM ECP_DetalleFacturas WHERE IdContraRecibo = @id", new { id }, t);
                await db.ExecuteAsync("DELETE FROM ECP_ContraRecibos WHERE IdContraRecibo = @id", new { id }, t);
                
                t.Commit();
                return Ok();
            }
            catch(Exception ex) { t.Rollback(); return StatusCode(500, ex.ToString()); }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/evidencias-cr/{id}")]
        public async Task<IActionResult> GetEvidenciasCR(int id)
        {
            // The access check runs before any disk access.
            if (!await UsuarioPuedeAccederCR(id)) return Forbid();
            try {
                string dir = $@"C:\EnlaceComercialPro\Evidencias_CR\{id}";
                // A receipt without an evidence folder gets an empty list, not a 404.
                if (!Directory.Exists(dir)) return Ok(new List<object>());
                // Lists only the files directly in the folder, with size in bytes and local
                // creation time.
                var arch = Directory.GetFiles(dir).Select(a => new { 
                    Nombre = System.IO.Path.GetFileName(a), 
                    Size = new FileInfo(a).Length,
                    Fecha = new FileInfo(a).CreationTime.ToString("yyyy-MM-dd HH:mm")
                });
                return Ok(arch);
            } catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/descargar-evidencia-cr/{id}/{nombre}")]
        public async Task<IActionResult> DescargarEvidenciaCR(int id, string nombre)
        {
            if (!await UsuarioPuedeAccederCR(id)) return Forbid();
            try {
                nombre = System.IO.Path.GetFileName(nombre); // Sec: prevent path traversal

                string path = System.IO.Path.Combine($@"C:\EnlaceComercialPro\Evidencias_CR\{id}", nombre);
                if (!System.IO.File.Exists(path)) return NotFound(new { error = "Evidencia extraviada o no encontrada" });
                
                string mime = "application/octet-stream";
                // The MIME type is chosen from a lower-cased extension. Later checks override
                // earlier ones, and unknown extensions stay application/octet-stream.
                if (nombre.ToLower().EndsWith(".pdf")) mime = "application/pdf";
                if (nombre.ToLower().EndsWith(".jpg") || nombre.ToLower().EndsWith(".jpeg")) mime = "image/jpeg";
                if (nombre.ToLower().EndsWith(".png")) mime = "image/png";
                if (nombre.ToLower().EndsWith(".zip")) mime = "application/zip";
                
                // `FileStreamResult` disposes the stream after writing the response, so it is not
                // wrapped in `using` here.
                var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
                return File(stream, mime, nombre);
            } catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/descargar-archivo")]
        [Authorize(Roles = "Admin,Administrador,Gerente,Supervisor")]
        public IActionResult DescargarArchivo([FromQuery] string ruta)
        {
            // Empty input is reported as not found. `GetFullPath` resolves relative segments such
            // as ".." so the prefix check runs on the real target, and malformed paths become a
            // 400.
            if (string.IsNullOrEmpty(ruta)) return NotFound("Archivo no encontrado.");
            string canon;
            try { canon = System.IO.Path.GetFullPath(ruta); }
            catch { return BadRequest("Ruta invalida."); }
            // Each root ends in a backslash so a sibling folder sharing the prefix, such as one
            // with a trailing "2", does not match.
            var bases = new[] {
                System.IO.Path.GetFullPath(_rutaDocumentosXml).TrimEnd('\\') + "\\",
                @"C:\EnlaceComercialPro\Evidencias_CR\"
            };
            // The prefix check ignores case.
            if (!bases.Any(b => canon.StartsWith(b, StringComparison.OrdinalIgnoreCase)))
            {
                _logger.LogWarning("[Sec] Intento de descarga fuera de carpetas permitidas por {U}: {R}",
                    this.User?.Identity?.Name ?? "?", ruta);
                return Forbid();
            }
            if (!System.IO.File.Exists(canon)) return NotFound("Archivo no encontrado.");
            // The whole file is loaded into memory and always labelled application/pdf, whatever
            // its extension.
            byte[] bytes = System.IO.File.ReadAllBytes(canon);
            return File(bytes, "application/pdf", System.IO.Path.GetFileName(canon));
        }
    }
}
