/*
 * Serves the finance module's HTTP endpoints over one SQL Server database through Dapper:
 * unapplied customer payments, printable account statements, bank reconciliation, supplier tax
 * files, invoice listings with verification marks, and retrieval of invoice PDF, HTML or XML. Each
 * action opens its own connection from the accessor's connection string and returns dynamic rows
 * as dictionaries or anonymous objects. File actions share one configured documents root: payment
 * receipts go under its Pagos folder, tax files into a sibling ExpedienteFiscal folder, and
 * VerArchivo serves only files under those roots. ECP_Conciliacion is created on demand by the two
 * actions that insert into it, and ECP_FacturasVerificacion by the invoice listing that joins it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Text;
using System.IO;
using System.IO.Compression;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using EnlaceComercialPro.Models;
using QRCoder;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using ClaimTypes = System.Security.Claims.ClaimTypes;

using Microsoft.AspNetCore.RateLimiting;
namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Role authorization and the module filter apply to every action here; GetFacturaPdf also
    /// checks authentication itself, and GetFacturasPendientes narrows results further by role
    /// claim.
    /// </summary>
    [Authorize(Roles = "Admin,Finanzas")] 
    [ApiController]
    [Filters.RequiresModule("MOD_FINANZAS", "MOD_FINANCIERO")]
    public class FinanzasController : Controller
    {
        private readonly IConnectionStringAccessor _connectionStringAccessor; 
        /// <summary>
        /// Root folder for CFDI documents: payment PDFs, the ExpedienteFiscal sibling folder, the
        /// VerArchivo allow-list, and the PDF, XML and ZIP file searches all derive from this
        /// value.
        /// </summary>
        private readonly string _rutaDocumentosXml;
        private readonly EnlaceComercialPro.Repositories.IDashboardRepository _dashboardRepository;
        private readonly Microsoft.Extensions.Logging.ILogger<FinanzasController> _logger;

        /// <summary>
        /// Evaluated on every access, so each action gets the connection string from the accessor
        /// when it opens its connection; nothing is cached at construction.
        /// </summary>
        private string _connectionString => _connectionStringAccessor.GetConexionZALSAZO();

        public FinanzasController(
            IConfiguration configuration, 
            IConnectionStringAccessor connectionStringAccessor,
            EnlaceComercialPro.Repositories.IDashboardRepository dashboardRepository,
            Microsoft.Extensions.Logging.ILogger<FinanzasController> logger)
        {
            _connectionStringAccessor = connectionStringAccessor;
            // Falls back to a fixed local path when the Rutas:DocumentosLorlerel setting is
            // absent; the value is used as given, with no check that the folder exists.
            _rutaDocumentosXml = configuration.GetValue<string>("Rutas:DocumentosLorlerel") ?? @"C:\Compacw\Empresas\telteVex\Documentos\";
            _dashboardRepository = dashboardRepository;
            _logger = logger;
        }

        /// <summary>
        /// Records a payment tied to a customer but not yet applied to invoices: it creates a
        /// placeholder contra recibo, optionally stores the receipt PDF, then saves a payment row
        /// whose JSON acknowledgement is also the HTTP response body.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/guardar-pago-sin-aplicar")]
        public async Task<IActionResult> GuardarPagoSinAplicar([FromBody] PagoSinAplicarRequest req)
        {
            using (SqlConnection db = new SqlConnection(_connectionString))
            {
                try
                {
                    // 1. Crear Contra Recibo Virtual
                    int idCrVirtual = 0;
                    try 
                    {
                        string sqlCR = @"
                            INSERT INTO ECP_ContraRecibos (BusinessEntityID, FechaCR, Planta) 
                            VALUES (@clienteId, GETDATE(), 'PAGO SIN APLICAR'); 
                            SELECT CAST(SCOPE_IDENTITY() as int);";
                        // SCOPE_IDENTITY returns the id generated by this batch's insert. That id
                        // feeds both the PDF file name and the folio, so this step must come
                        // first; a failure here returns 400 with the database message before
                        // anything is written to disk.
                        idCrVirtual = await db.QuerySingleAsync<int>(sqlCR, new { clienteId = req.ClienteId });
                    }
                    catch(Exception exCR) 
                    {
                        return BadRequest("Error al crear registro de enlace: " + exCR.Message);
                    }

                    // 2. Guardar PDF (Opcional según el requerimiento)
                    string pathFinal = "(Sin Comprobante)";
                    if (!string.IsNullOrEmpty(req.PdfBase64))
                    {
                        // Convert.FromBase64String throws FormatException on malformed input;
                        // nothing catches it locally, so it propagates out of the action, after
                        // the contra recibo row has already been inserted.
                        var pdfBytes = Convert.FromBase64String(req.PdfBase64);
                        // Without extracted data or an RFC, the folder name starts with the
                        // literal S_RFC.
                        string rfcCarpeta = req.DatosExtraidos?.Rfc ?? "S_RFC"; 
                        
                        string baseDir = _rutaDocumentosXml;
                        // Splitting on every invalid file-name character and joining the pieces
                        // removes those characters; for example, RFC ABC123 and name Foo/Bar give
                        // the folder ABC123_FooBar.
                        string carpetaCliente = string.Concat((rfcCarpeta + "_" + req.NombreCliente).Split(Path.GetInvalidFileNameChars()));
                        // Spaces are replaced across the whole combined path, base folder
                        // included, which is why VerArchivo applies the same replacement to its
                        // Pagos root. Receipts are grouped per customer folder and current year.
                        string dirPagos = Path.Combine(baseDir, "Pagos", carpetaCliente, DateTime.Now.Year.ToString()).Replace(" ", "_");

                        if (!Directory.Exists(dirPagos)) Directory.CreateDirectory(dirPagos);

                        // Nombre del archivo
                        string nombreArchivo = $"REC-{DateTime.Now:yyyyMMdd}-SA-{idCrVirtual}"; 
                        // Example: contra recibo 57 gives REC-<yyyyMMdd>-SA-57.pdf. Without a PDF,
                        // the stored path stays the marker text (Sin Comprobante).
                        pathFinal = Path.Combine(dirPagos, nombreArchivo + ".pdf"); 
                        
                        await System.IO.File.WriteAllBytesAsync(pathFinal, pdfBytes);
                    }

                    // 3. Crear JSON Acuse
                    string folio = $"REC-SA-{DateTime.Now:yyyyMMdd}-{idCrVirtual}";
                    
                    var acuse = new {
                        folio = folio,
                        idContraRecibo = idCrVirtual,
                        montoTotal = req.Monto,
                        cliente = req.NombreCliente,
                        facturas = new List<object>(), // Lista vacía porque es un pago libre sin aplicar
                        extracted = req.DatosExtraidos,
                        matched = true, // Asumimos match correcto porque lo seleccionó el usuario manualmente
                        msg = "Pago registrado y ligado a cliente (Pendiente de aplicar a facturas)"
                    };

                    // User name preference: the GivenName claim, then the identity name, then the
                    // literal Admin.
                    string currentUser = User?.Claims?.FirstOrDefault(c => c.Type == ClaimTypes.GivenName)?.Value ?? User?.Identity?.Name ?? "Admin";

                    // The company column is a fixed value. The stored JSON_Acuse is the same acuse
                    // object that Ok returns, serialized with System.Text.Json.
                    string sqlInsert = @"INSERT INTO ECP_PagosRecibidos (IdContraRecibo, FolioRecepcion, MontoValidado, RutaArchivo, JSON_Acuse, Usuario, Empresa) 
                                        VALUES (@id, @folio, @monto, @ruta, @json, @usr, 'ZALSAZO')";

                    await db.ExecuteAsync(sqlInsert, new { 
                        id = idCrVirtual, 
                        folio = folio, 
                        monto = req.Monto, 
                        ruta = pathFinal, 
                        json = System.Text.Json.JsonSerializer.Serialize(acuse), 
                        usr = currentUser 
                    });

                    // The acknowledgement lists no invoices, because this payment is recorded
                    // without being applied to any.
                    return Ok(acuse);
                }
                finally { db.Dispose(); }
            }
        }


        /// <summary>
        /// Renders a Razor print view of one customer's account statement. Errors and a missing
        /// customer are returned as plain-text content with status 200 rather than as error status
        /// codes.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/imprimir-estado-cuenta")]
        public async Task<IActionResult> ImprimirEstadoCuenta([FromQuery] int clienteId, [FromQuery] string inicio, [FromQuery] string fin, [FromQuery] string tipo, [FromQuery] int? diasManual = null)
        {
            try
            {
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // The RFC in this result is a fixed literal in the query, not a value read
                    // from the customer.
                    dynamic clienteInfo = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT c.BusinessEntityID, b.OfficialName as Cliente, 'XAXX010101000' as RFC
                    FROM orgCustomer c WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                    WHERE c.BusinessEntityID = @clienteId", new { clienteId = clienteId });

                    // An unknown customer produces a plain-text message, not a 404, so callers
                    // must check the body.
                    if (clienteInfo == null) return Content("El cliente seleccionado no existe en la base de datos.");

                    // Picks the first docDocument column, in column order, whose type id is in the
                    // listed set and whose name lacks Cancel; CreatedOn is used when none matches.
                    // The name comes from sys.columns and is interpolated below as a column
                    // identifier.
                    string colFecha = await db.QueryFirstOrDefaultAsync<string>(@"
                        SELECT TOP 1 name FROM sys.columns 
                        WHERE object_id = OBJECT_ID('docDocument') 
                        AND system_type_id IN (40, 42, 43, 58, 61) 
                        AND name NOT LIKE '%Cancel%' 
                        ORDER BY column_id") ?? "CreatedOn";
                    
                    // Appending 23:59:59 makes the inclusive upper bound cover the whole end day;
                    // with fin null the string is just the time part.
                    string finAjustado = fin + " 23:59:59"; 

                    // The date test is grouped, so an invoice is listed if it falls in the range
                    // or still has a balance above 1.00, whatever its date; cancelled documents
                    // are excluded. The LEFT JOIN shows Sin Asignar for folios without a detail
                    // row, and a folio in several detail rows appears once per row. Style 103
                    // formats the date day-first.
                    string sqlFacturas = $@"
                    SELECT 
                        CAST(doc.Folio AS VARCHAR(50)) as Folio,
                        CONVERT(varchar, doc.{colFecha}, 103) as FechaFactura,
                        ISNULL(doc.Title, '') as Planta,
                        ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as Total,
                        ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2) as Saldo,
                        ISNULL(CAST(d.IdContraRecibo AS VARCHAR(50)), 'Sin Asignar') as ContraRecibo
                    FROM docDocument doc WITH(NOLOCK)
                    LEFT JOIN ECP_DetalleFacturas d WITH(NOLOCK) ON doc.Folio = d.Folio
                    WHERE doc.BusinessEntityID = @clienteId
                      AND doc.CancelledOn IS NULL 
                      AND (doc.{colFecha} >= @inicio AND doc.{colFecha} <= @finAjustado OR doc.Balance > 1.00)
                    ORDER BY doc.{colFecha} ASC";

                    // A null inicio is sent as an empty string parameter.
                    var facturas = await db.QueryAsync<dynamic>(sqlFacturas, new { clienteId = clienteId, inicio = inicio ?? "", finAjustado = finAjustado });

                    ViewBag.Cliente = clienteInfo;
                    ViewBag.FechaInicio = inicio ?? "";
                    ViewBag.FechaFin = fin ?? "";
                    // Credit days default to 30 when diasManual is not supplied.
                    ViewBag.DiasCredito = diasManual ?? 30; 

                    // Only the exact value detalle chooses the detail view with contra recibo
                    // totals; any other tipo, including null, gets the summary view.
                    if (tipo == "detalle")
                    {
                        // Totals are summed per contra recibo over its linked documents; ISNULL
                        // turns cancelled or unmatched folios into 0. The INNER JOIN drops contra
                        // recibos with no detail rows, such as the placeholders created for
                        // unapplied payments.
                        string sqlCR = @"
                        SELECT m.IdContraRecibo, m.FechaCR, m.Planta,
                               SUM(ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2)) as TotalCR, 
                               SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) as SaldoCR
                        FROM ECP_ContraRecibos m
                        INNER JOIN ECP_DetalleFacturas d ON m.IdContraRecibo = d.IdContraRecibo
                        LEFT JOIN docDocument doc WITH(NOLOCK) ON d.Folio = doc.Folio AND doc.CancelledOn IS NULL
                        WHERE m.BusinessEntityID = @clienteId
                        GROUP BY m.IdContraRecibo, m.FechaCR, m.Planta
                        ORDER BY m.IdContraRecibo DESC";

                        var crList = await db.QueryAsync(sqlCR, new { clienteId = clienteId });
                        ViewBag.ContraRecibos = crList;

                        return View("~/Views/Formatosimpresion/EstadoCuentaDetallesCR.cshtml", facturas);
                    }

                    return View("~/Views/Formatosimpresion/EstadoCuentaResumen.cshtml", facturas);
                }
            }
            catch (Exception ex) 
            { 
                return Content("Ocurrió un error al generar el Estado de Cuenta: " + ex.Message); 
            }
        }

        // ══════════════════════════════════════════════════════════
        // 🏦 C O N C I L I A C I Ó N   B A N C A R I A
        // ══════════════════════════════════════════════════════════

        /// <summary>
        /// Devuelve movimientos bancarios (abonos) de un periodo junto con su estado de conciliación.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/conciliacion-datos")]
        public async Task<IActionResult> GetConciliacionDatos([FromQuery] string? inicio, [FromQuery] string? fin)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                
                // Without inicio, the period starts one month before now; without fin, it ends
                // now. DateTime.Parse throws on an unparseable value, which the catch turns into a
                // 500.
                DateTime fechaIni = !string.IsNullOrEmpty(inicio) ? DateTime.Parse(inicio) : DateTime.Now.AddMonths(-1);
                // A given fin is parsed as midnight, then moved one day forward minus one second:
                // fin D becomes D 23:59:59, so the whole end day is included.
                DateTime fechaFin = !string.IsNullOrEmpty(fin) ? DateTime.Parse(fin).AddDays(1).AddSeconds(-1) : DateTime.Now;

                // Movimientos bancarios con abono y su conciliación
                var sqlBanco = @"
                    SELECT
                        e.Id           AS idMovBanco,
                        e.Fecha        AS fecha,
                        e.Referencia   AS referencia,
                        e.Concepto     AS concepto,
                        e.Ordenante    AS ordenante,
                        e.ClaveRastreo AS claveRastreo,
                        e.Abonos       AS monto,
                        CASE WHEN MAX(c.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END AS conciliado,
                        MAX(c.IdConciliacion) AS idConciliacion,
                        MAX(c.IdPagoRecibido) AS idPagoRecibido,
                        MAX(c.FolioFinanciero) AS folioFinanciero,
                        MAX(c.TipoMatch)    AS tipoMatch,
                        MAX(c.Diferencia)   AS diferencia,
                        MAX(c.UsuarioConcilia) AS usuarioConcilia,
                        MAX(c.FechaConcilia) AS fechaConcilia
                    FROM ECP_EstadosCuenta e WITH(NOLOCK)
                    LEFT JOIN ECP_Conciliacion c WITH(NOLOCK) ON e.Id = c.IdMovBanco
                    WHERE e.Abonos > 0
                      AND e.Fecha >= @ini AND e.Fecha <= @fin
                    GROUP BY 
                        e.Id, e.Fecha, e.Referencia, e.Concepto, e.Ordenante, e.ClaveRastreo, e.Abonos
                    ORDER BY e.Fecha ASC, e.Id ASC";

                // Consultamos recibos y conciliación (Fuente Principal + COMPAC lista de pagos)
                var sqlReps = @"
                    SELECT
                        p.IdPago          AS idPago,
                        p.FolioRecepcion  AS folio,
                        p.MontoValidado   AS monto,
                        p.FechaCarga      AS fecha,
                        p.Usuario         AS usuario,
                        b.OfficialName    AS cliente,
                        cr.IdContraRecibo AS idContraRecibo,
                        CASE WHEN MAX(c.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END AS conciliado,
                        MAX(c.IdConciliacion)  AS idConciliacion,
                        NULL              AS uuid
                    FROM ECP_PagosRecibidos p WITH(NOLOCK)
                    INNER JOIN ECP_ContraRecibos cr WITH(NOLOCK) ON p.IdContraRecibo = cr.IdContraRecibo
                    INNER JOIN orgBusinessEntity b  WITH(NOLOCK) ON cr.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN ECP_Conciliacion c WITH(NOLOCK) ON p.IdPago = c.IdPagoRecibido
                    WHERE p.FechaCarga >= @ini AND p.FechaCarga <= @fin
                    GROUP BY 
                        p.IdPago, p.FolioRecepcion, p.MontoValidado, p.FechaCarga, p.Usuario, b.OfficialName, cr.IdContraRecibo
                    
                    UNION ALL
                    
                    SELECT
                        -f.FinancialOperationID AS idPago,
                        MAX(f.DocumentNumber) AS folio,
                        MAX(f.Amount) AS monto,
                        MAX(f.DateOperation) AS fecha,
                        'BRITEVEX' AS usuario,
                        MAX(be.OfficialName) AS cliente,
                        NULL AS idContraRecibo,
                        CASE WHEN MAX(cc.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END AS conciliado,
                        MAX(cc.IdConciliacion) AS idConciliacion,
                        NULL AS uuid
                    FROM docFinancialOperation f WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON f.BusinessEntityID = be.BusinessEntityID
                    LEFT JOIN ECP_Conciliacion cc WITH(NOLOCK) ON -f.FinancialOperationID = cc.IdPagoRecibido
                    WHERE CAST(f.DateOperation AS DATE) >= CAST(@ini AS DATE) 
                      AND CAST(f.DateOperation AS DATE) <= CAST(@fin AS DATE)
                      AND f.DocumentTypeID = 31 
                      AND f.CancelledOn IS NULL
                    GROUP BY f.FinancialOperationID
                      
                    ORDER BY fecha ASC";

                // Only credits (Abonos greater than 0) within the period are listed. Grouping by
                // the movement columns, with MAX over the reconciliation fields, collapses any
                // number of reconciliation rows into one row per movement; conciliado is 1 when at
                // least one exists, and each MAX is taken separately.
                var banco = await db.QueryAsync<dynamic>(sqlBanco, new { ini = fechaIni, fin = fechaFin });
                // The union lists ECP payment receipts and docFinancialOperation rows of type 31
                // side by side. The second part negates FinancialOperationID so that, for positive
                // source ids, the two kinds never share an id. Its reconciliation join uses the
                // same negated id, so reconciling such an operation stores the negative number in
                // IdPagoRecibido. That part compares dates only, while the first compares full
                // timestamps.
                var reps  = await db.QueryAsync<dynamic>(sqlReps,  new { ini = fechaIni, fin = fechaFin });

                // Dapper's dynamic rows are cast to IDictionary so the JSON serializer writes them
                // as objects keyed by column alias.
                return Ok(new {
                    banco = banco.Select(x => (System.Collections.Generic.IDictionary<string, object>)x).ToList(),
                    reps  = reps .Select(x => (System.Collections.Generic.IDictionary<string, object>)x).ToList()
                });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Registra conciliación entre un movimiento bancario y un pago de ECP o de COMPAC.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/conciliacion-aplicar")]
        public async Task<IActionResult> AplicarConciliacion([FromBody] ConciliacionRequest req)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                string usuario = User?.Claims?.FirstOrDefault(c => c.Type == ClaimTypes.GivenName)?.Value
                                 ?? User?.Identity?.Name ?? "Sistema";

                // Creates ECP_Conciliacion on first use; AplicarConciliacionMasiva runs the same
                // DDL, so both must change together if columns change.
                await db.ExecuteAsync(@"
                    IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ECP_Conciliacion')
                    CREATE TABLE ECP_Conciliacion (
                        IdConciliacion   INT IDENTITY(1,1) PRIMARY KEY,
                        IdMovBanco       INT NOT NULL,
                        IdPagoRecibido   INT,
                        FolioFinanciero  NVARCHAR(100),
                        TipoMatch        NVARCHAR(50),
                        Diferencia       DECIMAL(18,2) DEFAULT 0,
                        Notas            NVARCHAR(MAX),
                        UsuarioConcilia  NVARCHAR(200),
                        FechaConcilia    DATETIME DEFAULT GETDATE()
                    )");

                // Each bank movement gets at most one reconciliation through this action: an
                // existing row for IdMovBanco returns 400 instead of inserting a second row.
                var yaExiste = await db.QueryFirstOrDefaultAsync<int?>(
                    "SELECT IdConciliacion FROM ECP_Conciliacion WHERE IdMovBanco = @id", new { id = req.IdMovBanco });
                if (yaExiste.HasValue)
                    return BadRequest(new { error = "Este movimiento bancario ya fue conciliado." });

                // TipoMatch is derived, not taken from the request: Diferencia 0 gives EXACTO, and
                // any other value, negative included, gives PARCIAL; for example, 0.01 is PARCIAL.
                // FechaConcilia comes from the column default.
                await db.ExecuteAsync(@"
                    INSERT INTO ECP_Conciliacion (IdMovBanco, IdPagoRecibido, FolioFinanciero, TipoMatch, Diferencia, Notas, UsuarioConcilia)
                    VALUES (@IdMovBanco, @IdPagoRecibido, @FolioFinanciero, @TipoMatch, @Diferencia, @Notas, @usuario)",
                    new { 
                        req.IdMovBanco, 
                        req.IdPagoRecibido, 
                        req.FolioFinanciero, 
                        TipoMatch = req.Diferencia == 0 ? "EXACTO" : "PARCIAL",
                        req.Diferencia,
                        req.Notas,
                        usuario
                    });

                return Ok(new { ok = true });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Realiza la conciliación de múltiples coincidencias exactas en una sola transacción.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/conciliacion-masiva")]
        public async Task<IActionResult> AplicarConciliacionMasiva([FromBody] List<ConciliacionRequest> reqs)
        {
            try
            {
                // A null or empty list is rejected before any database work or table creation.
                if (reqs == null || !reqs.Any()) return BadRequest(new { error = "No se enviaron registros para conciliar." });

                using var db = new SqlConnection(_connectionString);
                string usuario = User?.Claims?.FirstOrDefault(c => c.Type == ClaimTypes.GivenName)?.Value
                                 ?? User?.Identity?.Name ?? "Sistema";

                await db.ExecuteAsync(@"
                    IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ECP_Conciliacion')
                    CREATE TABLE ECP_Conciliacion (
                        IdConciliacion   INT IDENTITY(1,1) PRIMARY KEY,
                        IdMovBanco       INT NOT NULL,
                        IdPagoRecibido   INT,
                        FolioFinanciero  NVARCHAR(100),
                        TipoMatch        NVARCHAR(50),
                        Diferencia       DECIMAL(18,2) DEFAULT 0,
                        Notas            NVARCHAR(MAX),
                        UsuarioConcilia  NVARCHAR(200),
                        FechaConcilia    DATETIME DEFAULT GETDATE()
                    )");

                int procesados = 0;
                // Opened explicitly because BeginTransaction needs an open connection; the DDL
                // above ran with Dapper opening and closing the connection by itself.
                db.Open();
                // Every command inside the loop passes trx, which SqlClient requires for commands
                // on a connection with an active transaction.
                using (var trx = db.BeginTransaction())
                {
                    try
                    {
                        foreach (var req in reqs)
                        {
                            var yaExiste = await db.QueryFirstOrDefaultAsync<int?>(
                                "SELECT IdConciliacion FROM ECP_Conciliacion WHERE IdMovBanco = @id", new { id = req.IdMovBanco }, trx);
                            
                            // Movements already reconciled are skipped without error, so
                            // procesados counts only new rows; 5 requests with 2 already linked
                            // return procesados 3. A duplicate IdMovBanco within the list sees the
                            // earlier insert in the same transaction and is skipped. The request's
                            // Diferencia and Notas are replaced by fixed values.
                            if (!yaExiste.HasValue)
                            {
                                await db.ExecuteAsync(@"
                                INSERT INTO ECP_Conciliacion (IdMovBanco, IdPagoRecibido, FolioFinanciero, TipoMatch, Diferencia, Notas, UsuarioConcilia)
                                VALUES (@IdMovBanco, @IdPagoRecibido, @FolioFinanciero, @TipoMatch, @Diferencia, @Notas, @usuario)",
                                new { 
                                    req.IdMovBanco, 
                                    req.IdPagoRecibido, 
                                    req.FolioFinanciero, 
                                    TipoMatch = "AUTO-EXACTO",
                                    Diferencia = 0,
                                    Notas = "Conciliación masiva automática", 
                                    usuario
                                }, trx);
                                procesados++;
                            }
                        }
                        trx.Commit();
                    }
                    catch
                    {
                        // Any failure undoes every insert of this batch and rethrows to the outer
                        // handler, which answers 500 with the message and stack trace.
                        trx.Rollback();
                        throw;
                    }
                }

                return Ok(new { ok = true, procesados = procesados });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message + "\n" + ex.StackTrace }); }
        }

        /// <summary>
        /// Desvincula una conciliación (deshacer).
        /// </summary>
        [HttpDelete("/api/EnlaceComercialPro/conciliacion-deshacer/{id}")]
        public async Task<IActionResult> DeshacerConciliacion(int id)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Deletes by reconciliation id, not by movement id; 0 affected rows means the id
                // is unknown and gives 404.
                int rows = await db.ExecuteAsync("DELETE FROM ECP_Conciliacion WHERE IdConciliacion = @id", new { id });
                if (rows == 0) return NotFound(new { error = "Conciliación no encontrada." });
                return Ok(new { ok = true });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Lists customer payment operations from the payment-list view for a period, newest first,
        /// optionally filtered by part of the customer name; rfc is always an empty string.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/reps-britevex")]
        public async Task<IActionResult> GetRepsBritevex([FromQuery] string inicio, [FromQuery] string fin, [FromQuery] string? cliente)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Same period defaults and end-of-day adjustment as GetConciliacionDatos; a bad
                // date string surfaces as a 500.
                DateTime fechaIni = !string.IsNullOrEmpty(inicio) ? DateTime.Parse(inicio) : DateTime.Now.AddMonths(-1);
                DateTime fechaFin = !string.IsNullOrEmpty(fin) ? DateTime.Parse(fin).AddDays(1).AddSeconds(-1) : DateTime.Now;

                string filtroCliente = "";
                if (!string.IsNullOrEmpty(cliente))
                {
                    // Only this fixed fragment is spliced into the SQL; the name itself travels as
                    // @cliente, and the surrounding % signs turn it into a contains match.
                    filtroCliente = " AND BusinessEntityName LIKE '%' + @cliente + '%' ";
                }

                string sql = $@"
                    SELECT 
                        FinancialOperationID as id,
                        DocFolio AS folio,
                        DateOperation AS fecha,
                        BusinessEntityName AS cliente,
                        '' AS rfc,
                        Amount AS monto,
                        CFDIFolioFiscal AS uuid,
                        CFDStatusName AS estatus
                    FROM vwLBSDocFinancialCustomerPaymentList WITH(NOLOCK)
                    WHERE DateOperation >= @ini AND DateOperation <= @fin {filtroCliente}
                    ORDER BY DateOperation DESC";

                // cliente is passed even when null; the SQL references it only when the filter
                // fragment was added.
                var reps = await db.QueryAsync<dynamic>(sql, new { ini = fechaIni, fin = fechaFin, cliente });
                return Ok(reps.Select(x => (System.Collections.Generic.IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        // ══════════════════════════════════════════════════════════
        // 🏦 E X P E D I E N T E   F I S C A L   D E   P R O V E E D O R E S
        // ══════════════════════════════════════════════════════════

        [HttpGet("/api/EnlaceComercialPro/expediente-mensual/{id}/{anio}/{mes}")]
        public async Task<IActionResult> GetExpedienteMensual(int id, int anio, int mes)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Returns every document row of one supplier for a year and month, or an empty
                // list when there are none.
                var documentos = await db.QueryAsync<dynamic>(@"
                    SELECT IdExpediente, IdProvee, Anio, Mes, TipoDocumento, RutaArchivo, FechaCarga, Usuario, Estatus
                    FROM ExpedienteFiscal
                    WHERE IdProvee = @id AND Anio = @anio AND Mes = @mes", 
                    new { id = id, anio = anio, mes = mes });

                return Ok(documentos);
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }

        [HttpPost("/api/EnlaceComercialPro/subir-documento-fiscal")]
        public async Task<IActionResult> SubirDocumentoFiscal([FromForm] int idProvee, [FromForm] int anio, [FromForm] int mes, [FromForm] string tipo, IFormFile archivo)
        {
            // A missing or zero-length upload is rejected before any folder is created or any row
            // is touched.
            if (archivo == null || archivo.Length == 0)
            {
                return BadRequest(new { error = "No se recibió el archivo." });
            }

            try
            {
                // 1. Guardar archivo en disco
                string pathRaiz = Path.Combine(_rutaDocumentosXml, "..", "ExpedienteFiscal", anio.ToString(), mes.ToString());
                // The tax-file root sits beside the documents folder through .., split by year and
                // month, giving ExpedienteFiscal\<anio>\<mes> with the month not zero-padded.
                if (!Directory.Exists(pathRaiz))
                {
                    Directory.CreateDirectory(pathRaiz);
                }

                // Invalid file-name characters are stripped from tipo only for the file name; the
                // database row stores the raw tipo, which is what later lookups and deletes match.
                string tipoArchivo = string.Concat((tipo ?? string.Empty).Split(Path.GetInvalidFileNameChars()));
                // The timestamp has one-second resolution, and the extension is .pdf whatever was
                // uploaded; FileMode.Create overwrites a file that has the same name.
                string nombreArchivo = $"{idProvee}_{tipoArchivo}_{DateTime.Now:yyyyMMddHHmmss}.pdf";
                string fullPath = Path.Combine(pathRaiz, nombreArchivo);

                using (var stream = new FileStream(fullPath, FileMode.Create))
                {
                    await archivo.CopyToAsync(stream);
                }

                // 2. Guardar en Base de Datos
                using (var db = new SqlConnection(_connectionString))
                {
                    // Unlike the other actions, this uses only the identity name, not the
                    // GivenName claim.
                    string usuario = User.Identity?.Name ?? "Sistema";

                    // Limpiar documento anterior de la misma categoría en el mismo mes/año si existe
                    await db.ExecuteAsync(@"
                        DELETE FROM ExpedienteFiscal 
                        WHERE IdProvee = @idProvee AND Anio = @anio AND Mes = @mes AND TipoDocumento = @tipo",
                        new { idProvee = idProvee, anio = anio, mes = mes, tipo = tipo });

                    // Together with the preceding delete, this keeps one row per supplier, year,
                    // month and type as written here, and new uploads start as PENDIENTE. The file
                    // is already on disk before these statements run, so a database failure leaves
                    // it in place.
                    await db.ExecuteAsync(@"
                        INSERT INTO ExpedienteFiscal (IdProvee, Anio, Mes, TipoDocumento, RutaArchivo, Usuario, Estatus)
                        VALUES (@idProvee, @anio, @mes, @tipo, @fullPath, @usuario, 'PENDIENTE')",
                        new { idProvee = idProvee, anio = anio, mes = mes, tipo = tipo, fullPath = fullPath, usuario = usuario });

                    return Ok(new { ok = true, message = "Archivo cargado correctamente." });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/ver-archivo")]
        public IActionResult VerArchivo([FromQuery] string ruta)
        {
            if (string.IsNullOrEmpty(ruta))
            {
                return NotFound();
            }

            string rutaCompleta;
            try
            {
                // GetFullPath resolves .. segments and relative parts, so the folder check below
                // works on the real target; a path it cannot parse gives 404.
                rutaCompleta = Path.GetFullPath(ruta);
            }
            catch (Exception)
            {
                return NotFound();
            }

            // The allowed roots are the places this controller writes to or reads from: the
            // ExpedienteFiscal sibling, the documents root itself, and its Pagos folder with the
            // same space-to-underscore replacement used when receipts are saved.
            var carpetasPermitidas = new[]
            {
                Path.Combine(_rutaDocumentosXml, "..", "ExpedienteFiscal"),
                _rutaDocumentosXml,
                Path.Combine(_rutaDocumentosXml, "Pagos").Replace(" ", "_")
            };

            // A file outside the roots and a file that does not exist both return the same 404.
            if (!carpetasPermitidas.Any(c => EstaDentroDeCarpeta(rutaCompleta, c)) || !System.IO.File.Exists(rutaCompleta))
            {
                return NotFound();
            }

            // The FileStreamResult that File returns disposes the stream after the response is
            // written.
            var stream = new FileStream(rutaCompleta, FileMode.Open, FileAccess.Read);
            return File(stream, "application/pdf");
        }

        /// <summary>
        /// Prefix test on fully resolved paths, ignoring case. A trailing separator is appended so
        /// sibling folders that share a prefix do not match: base C:\Docs becomes C:\Docs\, which
        /// C:\Docs2\a.pdf does not start with. An empty folder resolves against the current
        /// directory.
        /// </summary>
        private static bool EstaDentroDeCarpeta(string rutaCompleta, string carpeta)
        {
            string baseCompleta = Path.GetFullPath(string.IsNullOrEmpty(carpeta) ? "." : carpeta);
            if (!baseCompleta.EndsWith(Path.DirectorySeparatorChar) && !baseCompleta.EndsWith(Path.AltDirectorySeparatorChar))
            {
                baseCompleta += Path.DirectorySeparatorChar;
            }
            return rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase);
        }

        [HttpDelete("/api/EnlaceComercialPro/eliminar-documento-fiscal")]
        public async Task<IActionResult> EliminarDocumentoFiscal(int idProvee, int anio, int mes, string tipo, string pin)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                var docInfo = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT RutaArchivo FROM ExpedienteFiscal 
                    WHERE IdProvee = @idProvee AND Anio = @anio AND Mes = @mes AND TipoDocumento = @tipo",
                    new { idProvee = idProvee, anio = anio, mes = mes, tipo = tipo });

                // When no row matches, nothing is deleted from disk or the table, and the action
                // still returns 200.
                if (docInfo != null && System.IO.File.Exists((string)docInfo.RutaArchivo))
                {
                    try
                    {
                        System.IO.File.Delete((string)docInfo.RutaArchivo);
                    }
                    catch { /* Colapso de permisos en ruta, se prosigue con el registro de DB */ }
                }

                // The row is removed even when the file could not be deleted, so the record and
                // the disk can diverge.
                await db.ExecuteAsync(@"
                    DELETE FROM ExpedienteFiscal 
                    WHERE IdProvee = @idProvee AND Anio = @anio AND Mes = @mes AND TipoDocumento = @tipo",
                    new { idProvee = idProvee, anio = anio, mes = mes, tipo = tipo });

                return Ok();
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }

        [HttpGet("/api/EnlaceComercialPro/cumplimiento-proveedores")]
        public async Task<IActionResult> GetCumplimientoProveedores()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                int anioActual = DateTime.Now.Year;

                // Obtenemos todos los proveedores de compac (orgSupplier)
                string sqlProvs = @"
                    SELECT 
                        c.BusinessEntityID as id,
                        b.OfficialName as proveedor,
                        i.OfficialNumber as rfc,
                        'PENDIENTE' as estatusSat,
                        NULL as fechaRevision,
                        CAST(0 AS BIT) as esEfos
                    FROM orgSupplier c WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN orgBusinessEntityMainInfo i WITH(NOLOCK) ON c.BusinessEntityID = i.BusinessEntityID
                    WHERE b.DeletedOn IS NULL
                    ORDER BY b.OfficialName";

                // Lists every supplier not marked deleted, ordered by name; estatusSat,
                // fechaRevision and esEfos are constants in the query, not stored status.
                var proveedores = await db.QueryAsync<dynamic>(sqlProvs, new { anio = anioActual });
                return Ok(proveedores);
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }

        // 1. Obtener columnas disponibles en la consulta para testing
        [HttpGet("/api/EnlaceComercialPro/facturas-columnas")]
        public async Task<IActionResult> GetFacturasColumnas()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Reads one row only to learn the view's column names, which are returned sorted
                // alphabetically; an empty view yields an empty list and a message.
                var row = await db.QueryFirstOrDefaultAsync<dynamic>("SELECT TOP 1 * FROM vwLBSDocCustomerInvoiceList WITH(NOLOCK)");
                if (row == null) return Ok(new { columns = new string[0], message = "La vista existe pero no tiene registros." });
                
                var dictionary = (IDictionary<string, object>)row;
                var keys = dictionary.Keys.OrderBy(k => k).ToList();
                return Ok(new { columns = keys });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/facturas-britevex")]
        public async Task<IActionResult> GetFacturasBritevex([FromQuery] string? inicio, [FromQuery] string? fin, [FromQuery] string? cliente)
        {
            try
            {
                // The verification table is created here if missing because the listing joins it;
                // VerificarFactura and QuitarVerificacion use the same table.
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    DateTime fechaIni = !string.IsNullOrEmpty(inicio) ? DateTime.Parse(inicio) : DateTime.Now.AddMonths(-1);
                    DateTime fechaFin = !string.IsNullOrEmpty(fin) ? DateTime.Parse(fin).AddDays(1).AddSeconds(-1) : DateTime.Now;

                    // Asegurarnos que la tabla de verificación exista primero
                    await db.ExecuteAsync(@"
                    IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ECP_FacturasVerificacion')
                    CREATE TABLE ECP_FacturasVerificacion (
                        IdVerificacion   INT IDENTITY(1,1) PRIMARY KEY,
                        IdDocumento      BIGINT NOT NULL,
                        Folio            NVARCHAR(50),
                        UsuarioVerifica  NVARCHAR(200),
                        FechaVerifica    DATETIME DEFAULT GETDATE(),
                        Notas            NVARCHAR(500)
                    )");

                    // The client filter fragment is added to the CTE only when cliente has text;
                    // the name stays a parameter and matches as a substring.
                    bool filtraCliente = !string.IsNullOrEmpty(cliente);

                    // Facturas del periodo + histórico de pagos + verificación + contra recibo
                    string sql = @"
                    WITH CTE_Invoices AS (
                        SELECT *
                        FROM vwLBSDocCustomerInvoiceList WITH(NOLOCK)
                        WHERE DateDocument >= @ini AND DateDocument <= @fin
                          AND ISNULL(Deleted, 0) = 0
                          " + (filtraCliente ? "AND BusinessEntityName LIKE '%' + @cliente + '%'" : "") + @"
                    )
                    SELECT 
                        v.DocumentID                AS id,
                        v.DocFolio                  AS folio,
                        CAST(v.DateDocument AS DATE) AS fecha,
                        v.BusinessEntityName        AS cliente,
                        v.BusinessEntityID          AS idCliente,
                        v.RFC                       AS rfcCliente,
                        ISNULL(v.SubTotal, 0)       AS subtotal,
                        ISNULL(v.TotalTax, 0)       AS iva,
                        ISNULL(v.Total, 0)          AS total,
                        ISNULL(v.Balance, 0)        AS saldo,
                        ISNULL(v.UUID, '')          AS uuid,
                        ISNULL(v.CFDStatusName, '') AS estatus,
                        ISNULL(v.Title, '')         AS concepto,
                        ISNULL(v.Cancelled, 0)      AS cancelada,
                        payments.AmountPaid         AS amountPaid,
                        payments.PaymentDate        AS paymentDate,
                        payments.RepFolio           AS repFolio,
                        payments.RepDocFolio        AS repDocFolio,
                        payments.RepTotalAmount     AS repTotalAmount,
                        fv.IdVerificacion           AS idVerificacion,
                        fv.UsuarioVerifica          AS usuarioVerifica,
                        fv.FechaVerifica            AS fechaVerifica,
                        fv.Notas                    AS notasVerifica,
                        cr.IdContraRecibo           AS idContraRecibo,
                        cr.FechaCR                  AS fechaContraRecibo,
                        cr.Planta                   AS plantaContraRecibo
                    FROM CTE_Invoices v
                    LEFT JOIN docDocument d_raw WITH(NOLOCK) ON v.DocumentID = d_raw.DocumentID
                    LEFT JOIN (
                        SELECT 
                            p.DocumentID,
                            SUM(p.AmountPaidCurrency) AS AmountPaid,
                            MAX(p.DateOperation)      AS PaymentDate,
                            MAX(p.CFDIFolioFiscal)    AS RepFolio,
                            MAX(f.DocFolio)           AS RepDocFolio,
                            MAX(f.Amount)             AS RepTotalAmount
                        FROM vwLBSDocumentPaymentHistory p WITH(NOLOCK)
                        LEFT JOIN vwLBSDocFinancialCustomerPaymentList f WITH(NOLOCK) 
                            ON p.FinancialOperationID = f.FinancialOperationID
                        GROUP BY p.DocumentID
                    ) payments ON payments.DocumentID = v.DocumentID
                    LEFT JOIN ECP_FacturasVerificacion fv WITH(NOLOCK) ON v.DocumentID = fv.IdDocumento
                    LEFT JOIN ECP_DetalleFacturas df WITH(NOLOCK) ON (CAST(v.DocFolio AS VARCHAR(50)) = CAST(df.Folio AS VARCHAR(50)) OR CAST(d_raw.Folio AS VARCHAR(50)) = CAST(df.Folio AS VARCHAR(50)))
                    LEFT JOIN ECP_ContraRecibos cr WITH(NOLOCK) ON df.IdContraRecibo = cr.IdContraRecibo AND v.BusinessEntityID = cr.BusinessEntityID
                    ORDER BY v.DateDocument DESC";

                    // Each invoice in the period that is not deleted is joined to its payment
                    // history, its verification mark, and contra recibo detail rows. The payment
                    // history gives total paid, latest date, and a MAX of each REP field taken
                    // separately, so those values need not come from the same payment. Detail rows
                    // match on either the view folio or the raw document folio and are limited to
                    // contra recibos of the same customer. Several verification or detail rows
                    // multiply an invoice's output rows. The timeout is 300 seconds.
                    var facturas = await db.QueryAsync<dynamic>(sql, new 
                    { 
                        ini = fechaIni, 
                        fin = fechaFin,
                        cliente
                    }, commandTimeout: 300);

                    return Ok(facturas.Select(x => (IDictionary<string, object>)x).ToList());
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Marca una factura como Verificada/Revisada por un usuario en el Dashboard.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/facturas-verificar")]
        public async Task<IActionResult> VerificarFactura([FromBody] FacturaVerificacionRequest req)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                string usuario = User?.Claims?.FirstOrDefault(c => c.Type == ClaimTypes.GivenName)?.Value
                                 ?? User?.Identity?.Name ?? "Sistema";

                // Each document id gets one verification; a second attempt returns 400 and leaves
                // the first mark unchanged.
                var yaExiste = await db.QueryFirstOrDefaultAsync<int?>(
                    "SELECT IdVerificacion FROM ECP_FacturasVerificacion WHERE IdDocumento = @id", new { id = req.IdDocumento });
                if (yaExiste.HasValue)
                    return BadRequest(new { error = "Esta factura ya está verificada." });

                // FechaVerifica is filled by the column default at insert time.
                await db.ExecuteAsync(@"
                    INSERT INTO ECP_FacturasVerificacion (IdDocumento, Folio, UsuarioVerifica, Notas)
                    VALUES (@IdDocumento, @Folio, @usuario, @Notas)",
                    new { req.IdDocumento, req.Folio, usuario, req.Notas });

                return Ok(new { ok = true });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [HttpDelete("/api/EnlaceComercialPro/facturas-verificar/{idDoc}")]
        public async Task<IActionResult> QuitarVerificacion(long idDoc)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Removes every verification row for the document; when none exist, the response
                // is 404.
                int rows = await db.ExecuteAsync("DELETE FROM ECP_FacturasVerificacion WHERE IdDocumento = @id", new { id = idDoc });
                if (rows == 0) return NotFound(new { error = "Verificación no encontrada." });
                return Ok(new { ok = true });
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Returns the best available rendering of an invoice or payment receipt by folio: a ready
        /// PDF, else an HTML file, else HTML rendered from the CFDI XML through a print template.
        /// Lookups go to the database first, then to folder scans, and each step writes to diag,
        /// which is returned in the error responses.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/factura-pdf/{folio}")]
        public async Task<IActionResult> GetFacturaPdf(string folio)
        {
            // An unauthenticated caller gets the authentication scheme's challenge before any
            // database or file work.
            if (!(User.Identity?.IsAuthenticated ?? false))
            {
                return Challenge();
            }

            // Recolectar TODAS las rutas CFDI conocidas: las declaradas por la empresa
            // (orgBusinessEntityCFD.CFDDocumentsPath) + la ruta de configuración.
            var rutasCFDI = new System.Collections.Generic.List<string>();
            string? rutaPdf  = null;
            string? rutaHtml = null;
            string? rutaXml  = null;
            var diag = new System.Collections.Generic.List<string>();

            try
            {
                using (var db = new Microsoft.Data.SqlClient.SqlConnection(_connectionString))
                {
                    // Every distinct CFDI documents folder declared in the company CFD table
                    // becomes a candidate for the fallback scan.
                    var rutasBd = await db.QueryAsync<string>(
                        "SELECT DISTINCT CFDDocumentsPath FROM orgBusinessEntityCFD " +
                        "WHERE CFDDocumentsPath IS NOT NULL AND CFDDocumentsPath <> ''");
                    rutasCFDI.AddRange(rutasBd.Where(r => !string.IsNullOrWhiteSpace(r)));
                    diag.Add($"BD orgBusinessEntityCFD: {rutasCFDI.Count} rutas declaradas");

                    // Path absoluto del XML en docDocumentCFD (por folio de documento o de REP).
                    // Si cae en ruta inaccesible, el flujo sigue con el escaneo de fallback.
                    string? sqlXml = @"
                    SELECT TOP 1 cfd.CFDFileXML
                    FROM docDocumentCFD cfd WITH(NOLOCK)
                    LEFT JOIN docDocument d WITH(NOLOCK) ON cfd.DocumentID = d.DocumentID
                    LEFT JOIN docFinancialOperation f WITH(NOLOCK) ON cfd.FinancialOperationID = f.FinancialOperationID
                    WHERE d.Folio = @folio OR 'REP' + CAST(f.DocumentNumber AS VARCHAR(50)) = @folio OR CAST(f.DocumentNumber AS VARCHAR(50)) = @folio
                ";
                    // The folio matches a document folio, REP plus a financial operation number,
                    // or the bare number. REP15 matches operation 15, while 15 can match both
                    // document folio 15 and operation 15, and TOP 1 keeps one of them.
                    var pathXml = await db.QueryFirstOrDefaultAsync<string>(sqlXml, new { folio });
                    diag.Add($"BD: pathXml='{pathXml ?? "(null)"}'");
                    // The stored path is used only if it exists on this machine. A PDF or HTML
                    // file with the same base name beside it is preferred over rendering: X.xml
                    // looks for X.pdf and X.html in its folder.
                    if (!string.IsNullOrEmpty(pathXml) && System.IO.File.Exists(pathXml))
                    {
                        rutaXml = pathXml;
                        var dirXml = System.IO.Path.GetDirectoryName(rutaXml) ?? "";
                        var baseName = System.IO.Path.GetFileNameWithoutExtension(rutaXml);
                        // PDF y HTML con el mismo nombre base junto al XML.
                        string pdfNameYYYYMMDD = System.IO.Path.Combine(dirXml, baseName + ".pdf");
                        string htmlNameYYYYMMDD = System.IO.Path.Combine(dirXml, baseName + ".html");

                        if (System.IO.File.Exists(pdfNameYYYYMMDD)) rutaPdf = pdfNameYYYYMMDD;
                        if (System.IO.File.Exists(htmlNameYYYYMMDD)) rutaHtml = htmlNameYYYYMMDD;

                        diag.Add($"XML local OK; PDF junto={rutaPdf != null}, HTML junto={rutaHtml != null}");
                    }
                    else if (!string.IsNullOrEmpty(pathXml))
                    {
                        diag.Add($"XML path en BD apunta a ruta inaccesible localmente: {pathXml}");
                    }
                }
            }
            catch (Exception exBd)
            {
                // A database failure is recorded and logged, and the request continues with the
                // configured folder as the only scan location.
                diag.Add($"BD error: {exBd.Message}");
                _logger.LogWarning(exBd, "[PDF/{folio}] BD lookup fail", folio);
            }

            // The configured documents root is added last, so folders declared in the database are
            // scanned first.
            if (!string.IsNullOrEmpty(_rutaDocumentosXml) && !rutasCFDI.Contains(_rutaDocumentosXml))
                rutasCFDI.Add(_rutaDocumentosXml);

            // Solo se escanean las carpetas si BD no resolvió nada.
            if (rutaPdf == null && rutaHtml == null && rutaXml == null)
            {
                // Scanning runs only when the database step found nothing. Each folder is searched
                // at top level only, first for the -folio_ pattern, then for any name containing
                // the folio, so folio 12 can fall back to names containing 112 or 1234. The loop
                // stops at the first folder that yields a PDF and keeps any HTML or XML found in
                // earlier folders.
                foreach (var ruta in rutasCFDI)
                {
                    if (!System.IO.Directory.Exists(ruta))
                    {
                        diag.Add($"Skip ruta inexistente: {ruta}");
                        continue;
                    }
                    try
                    {
                        if (rutaPdf == null)
                            rutaPdf = System.IO.Directory.EnumerateFiles(ruta, $"*-{folio}_*.pdf",  System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault()
                                   ?? System.IO.Directory.EnumerateFiles(ruta, $"*{folio}*.pdf",      System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault();
                        if (rutaHtml == null)
                            rutaHtml = System.IO.Directory.EnumerateFiles(ruta, $"*-{folio}_*.html", System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault()
                                   ?? System.IO.Directory.EnumerateFiles(ruta, $"*{folio}*.html",     System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault();
                        if (rutaXml == null)
                            rutaXml  = System.IO.Directory.EnumerateFiles(ruta, $"*-{folio}_*.xml",  System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault()
                                   ?? System.IO.Directory.EnumerateFiles(ruta, $"*{folio}*.xml",      System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault();
                    }
                    catch (UnauthorizedAccessException ex)
                    {
                        diag.Add($"ACCESO DENEGADO escaneando {ruta}: {ex.Message}");
                        _logger.LogWarning(ex, "[PDF/{folio}] scan denied", folio);
                    }
                    catch (Exception ex)
                    {
                        diag.Add($"Error escaneando {ruta}: {ex.Message}");
                    }
                    if (rutaPdf != null) break;
                }
            }

            // A found PDF is returned as is; if reading it fails, the action falls through to the
            // HTML and then the XML options.
            if (rutaPdf != null && System.IO.File.Exists(rutaPdf))
            {
                try
                {
                    var fileBytes = System.IO.File.ReadAllBytes(rutaPdf);
                    return File(fileBytes, "application/pdf");
                }
                catch (UnauthorizedAccessException ex)
                {
                    diag.Add($"ACCESO DENEGADO leyendo {rutaPdf}: {ex.Message}");
                    _logger.LogError(ex, "[PDF/{folio}] read pdf denied", folio);
                }
                catch (Exception ex)
                {
                    diag.Add($"Error leyendo {rutaPdf}: {ex.Message}");
                }
            }

            // HTML files are returned unchanged as text/html.
            if (rutaHtml != null && System.IO.File.Exists(rutaHtml))
            {
                try
                {
                    var fileBytes = System.IO.File.ReadAllBytes(rutaHtml);
                    return File(fileBytes, "text/html");
                }
                catch (Exception ex)
                {
                    diag.Add($"Error leyendo {rutaHtml}: {ex.Message}");
                }
            }

            string? xmlContent = null;
            if (rutaXml != null && System.IO.File.Exists(rutaXml))
            {
                try
                {
                    // The XML is read as UTF-8 text and used both for rendering and for finding
                    // the emisor RFC.
                    xmlContent = System.IO.File.ReadAllText(rutaXml, System.Text.Encoding.UTF8);
                    diag.Add($"XML cargado de disco ({xmlContent.Length} bytes)");
                }
                catch (UnauthorizedAccessException ex)
                {
                    diag.Add($"ACCESO DENEGADO leyendo XML {rutaXml}: {ex.Message}");
                    _logger.LogError(ex, "[PDF/{folio}] read xml denied", folio);
                }
                catch (Exception ex)
                {
                    diag.Add($"Error leyendo XML {rutaXml}: {ex.Message}");
                }
            }

            if (!string.IsNullOrEmpty(xmlContent))
            {
                try 
                {
                    // Document type for the template lookup: folios starting with REP, in any
                    // letter case, use 31; all others use 3.
                    int docType = folio.StartsWith("REP", System.StringComparison.OrdinalIgnoreCase) ? 31 : 3;
                    string? templatePath = null;

                    try
                    {
                        // Only non-empty file names qualify; templates flagged DefaultTemplate
                        // come first, then the highest TemplateID.
                        using (var db = new Microsoft.Data.SqlClient.SqlConnection(_connectionString))
                        {
                            // Prefiere DefaultTemplate=1 (empresa principal) cuando exista; si no, fallback al más reciente.
                            templatePath = await db.QueryFirstOrDefaultAsync<string>(
                                @"SELECT TOP 1 FileName FROM vwCPPrintFormat
                              WHERE DocumentType = @t AND FileName IS NOT NULL AND FileName <> ''
                              ORDER BY DefaultTemplate DESC, TemplateID DESC",
                                new { t = docType });
                            diag.Add($"BD vwCPPrintFormat[DocumentType={docType}]: {templatePath ?? "(null)"}");
                        }
                    }
                    catch (Exception exBd)
                    {
                        diag.Add($"BD template lookup falló: {exBd.Message}");
                    }

                    // A template path from the database is used only if it exists here; otherwise
                    // a fixed path, chosen by the same REP prefix, is tried.
                    if (string.IsNullOrEmpty(templatePath) || !System.IO.File.Exists(templatePath))
                    {
                        string fallback = folio.StartsWith("REP", System.StringComparison.OrdinalIgnoreCase)
                            ? @"C:\Compac\ComercialSP\Formatos\Modelo_CFDIComplementoRecepcionPagos.html"
                            : @"C:\Compac\ComercialSP\Formatos\Modelo_CFDI.html";
                        diag.Add($"Template de BD no usable, fallback a: {fallback}");
                        templatePath = System.IO.File.Exists(fallback) ? fallback : null;
                    }

                    // With neither template available, the response is 500 with the diagnostics
                    // attached.
                    if (templatePath == null || !System.IO.File.Exists(templatePath))
                        return StatusCode(500, new { error = "No se encontró ninguna plantilla HTML para generar el formato.", folio, diag });

                    diag.Add($"Plantilla final: {templatePath}");
                    // Each request builds its own generator for the chosen template, so the logo
                    // override set below affects only this rendering.
                    var pdfGen = new EnlaceComercialPro.Services.PdfGeneratorService(templatePath);

                    // Logo del emisor del CFDI: se resuelve por el RFC del emisor en el XML
                    // y se inyecta en la plantilla.
                    try
                    {
                        var xdoc = System.Xml.Linq.XDocument.Parse(xmlContent);
                        // The namespace depends on whether the text contains the version 4 CFDI
                        // namespace; any other document is read as version 3. If the Emisor
                        // element or its Rfc attribute is missing, no logo lookup happens.
                        System.Xml.Linq.XNamespace ns = xmlContent.Contains("http://www.sat.gob.mx/cfd/4") 
                            ? "http://www.sat.gob.mx/cfd/4" 
                            : "http://www.sat.gob.mx/cfd/3";
                        var rfcEmisor = xdoc.Root?.Element(ns + "Emisor")?.Attribute("Rfc")?.Value;
                        if (!string.IsNullOrEmpty(rfcEmisor))
                        {
                            // Emisores no registrados en BD se dejan sin logo.
                            using var db = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
                            // Looks for an owned business entity whose key equals the emisor RFC;
                            // the LEFT JOIN keeps entities that have no CFD row.
                            var rowLogo = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                                SELECT TOP 1
                                    cfd.LogoEmpresa AS LogoCfd,
                                    be.PathLogo,
                                    be.Picture
                                FROM orgBusinessEntity be WITH(NOLOCK)
                                LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = be.BusinessEntityID
                                WHERE be.BusinessEntityKey = @rfc AND be.IsOwned = 1",
                                new { rfc = rfcEmisor });
                            // Takes the first non-null string among the CFD logo, the entity logo
                            // path and the picture column; a value of another type reads as null.
                            // The chosen file is used only if it exists.
                            var logoPath  = ((object?)rowLogo?.LogoCfd)  as string
                                         ?? ((object?)rowLogo?.PathLogo) as string
                                         ?? ((object?)rowLogo?.Picture)  as string;
                            if (!string.IsNullOrEmpty(logoPath) && System.IO.File.Exists(logoPath))
                            {
                                pdfGen.SetLogoOverride(logoPath);
                                diag.Add($"Logo: {logoPath}");
                            }
                            else
                            {
                                diag.Add($"Logo: emisor {rfcEmisor} sin LogoEmpresa configurado en BD (se renderiza sin logo)");
                            }
                        }
                    }
                    catch (Exception exLogo) { diag.Add($"Logo lookup falló (no crítico): {exLogo.Message}"); }

                    // On this path the rendered HTML is returned directly as text/html, not
                    // converted to PDF.
                    string htmlRendered = await pdfGen.GenerarFacturaHtmlAsync(xmlContent);
                    diag.Add($"HTML generado ({htmlRendered.Length} bytes)");
                    return Content(htmlRendered, "text/html; charset=utf-8");
                }
                catch (UnauthorizedAccessException ex)
                {
                    _logger.LogError(ex, "[PDF/{folio}] ACCESO DENEGADO durante generación", folio);
                    // Access-denied errors map to 403; missing files and other failures map to
                    // 500, each with folio and diag attached.
                    return StatusCode(403, new { error = $"Acceso denegado generando formato: {ex.Message}", folio, diag });
                }
                catch (System.IO.FileNotFoundException ex)
                {
                    _logger.LogError(ex, "[PDF/{folio}] archivo no encontrado", folio);
                    return StatusCode(500, new { error = $"Archivo no encontrado: {ex.FileName}", folio, diag });
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "[PDF/{folio}] generación falló", folio);
                    return StatusCode(500, new { error = $"Error generando formato desde XML: {ex.Message}", folio, diag });
                }
            }
            else
            {
                // Reached when no PDF, HTML or readable XML was found; diag lists each folder and
                // lookup that was tried.
                return NotFound(new {
                    error = $"No se encontró el PDF para el folio {folio}.",
                    folio,
                    diag,
                    hint = "El XML no está en filesystem local. Verifica el path en docDocumentCFD.CFDFileXML."
                });
            }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/factura-xml/{folio}")]
        public async Task<IActionResult> GetFacturaXml(string folio)
        {
            // NonAction keeps MVC from exposing this method as an endpoint despite its HttpGet
            // route. The search builds the same folder list and uses the same two file patterns as
            // the PDF scan, returning the first match from the first folder that has one as a
            // download named after the folio.
            var rutasCFDI = new System.Collections.Generic.List<string>();
            try
            {
                using (var db = new Microsoft.Data.SqlClient.SqlConnection(_connectionString))
                {
                    var rutasBd = await db.QueryAsync<string>(
                        "SELECT DISTINCT CFDDocumentsPath FROM orgBusinessEntityCFD " +
                        "WHERE CFDDocumentsPath IS NOT NULL AND CFDDocumentsPath <> ''");
                    rutasCFDI.AddRange(rutasBd.Where(r => !string.IsNullOrWhiteSpace(r)));
                }
            }
            catch { /* BD no disponible, seguimos con la ruta de configuración abajo */ }

            if (!string.IsNullOrEmpty(_rutaDocumentosXml) && !rutasCFDI.Contains(_rutaDocumentosXml))
                rutasCFDI.Add(_rutaDocumentosXml);

            foreach (var ruta in rutasCFDI)
            {
                if (!System.IO.Directory.Exists(ruta)) continue;
                var archivo = System.IO.Directory.EnumerateFiles(ruta, $"*-{folio}_*.xml", System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault()
                           ?? System.IO.Directory.EnumerateFiles(ruta, $"*{folio}*.xml",      System.IO.SearchOption.TopDirectoryOnly).FirstOrDefault();
                if (archivo != null)
                {
                    var fileBytes = System.IO.File.ReadAllBytes(archivo);
                    return File(fileBytes, "application/xml", folio + ".xml");
                }
            }
            return NotFound(new { error = "No se encontró el XML para el folio " + folio + "." });
        }

        // FILTRO POR CLIENTE Y USUARIO LOGEADO
        [HttpGet("/api/EnlaceComercialPro/facturas-pendientes-all")]
        public async Task<IActionResult> GetFacturasPendientes([FromQuery] int? clienteId, [FromQuery] string? inicio, [FromQuery] string? fin)
        {
            try
            {
                // Only the first role claim is checked. For any role other than Admin or Staff, a
                // ClienteId claim replaces the requested clienteId, limiting results to that
                // customer; int.Parse throws on a non-numeric claim, which yields 500.
                string userRole = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";

                if (userRole != "Admin" && userRole != "Staff")
                {
                    string? claimClienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    if (!string.IsNullOrEmpty(claimClienteId))
                    {
                        clienteId = int.Parse(claimClienteId);
                    }
                }

                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // Same date-column discovery as ImprimirEstadoCuenta, with CreatedOn when
                    // nothing matches.
                    string colFecha = await db.QueryFirstOrDefaultAsync<string>(@"
                    SELECT TOP 1 name FROM sys.columns 
                    WHERE object_id = OBJECT_ID('docDocument') 
                    AND system_type_id IN (40, 42, 43, 58, 61) 
                    AND name NOT LIKE '%Cancel%' 
                    ORDER BY column_id");
                    if (string.IsNullOrEmpty(colFecha)) colFecha = "CreatedOn";

                    // Lists open invoices: not cancelled, balance above 1.00, present in
                    // vwCFDDocuments, and with no ECP_DetalleFacturas row, so not yet on any
                    // contra recibo. Style 23 formats the date as yyyy-mm-dd.
                    string sql = $@"
                    SELECT 
                        CAST(doc.Folio AS VARCHAR(50)) as folio,
                        CONVERT(varchar, doc.{colFecha}, 23) as fechaFactura,
                        c.OfficialName as cliente,
                        ISNULL(doc.Title, '') as planta,
                        ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as total,
                        ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2) as saldo
                    FROM docDocument doc WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON doc.BusinessEntityID = c.BusinessEntityID
                    INNER JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                    LEFT JOIN ECP_DetalleFacturas d ON doc.Folio = d.Folio
                    WHERE doc.CancelledOn IS NULL 
                      AND doc.Balance > 1.00 
                      AND d.IdFactura IS NULL";

                    // A clienteId of 0 or below, like an absent one, applies no customer filter.
                    if (clienteId.HasValue && clienteId > 0)
                    {
                        sql += " AND doc.BusinessEntityID = @clienteId";
                    }

                    if (!string.IsNullOrEmpty(inicio))
                    {
                        sql += $" AND doc.{colFecha} >= @inicio";
                    }

                    // When fin is given, the query runs and returns inside this branch, so the
                    // ORDER BY appended below is used only when fin is empty.
                    if (!string.IsNullOrEmpty(fin))
                    {
                        string finAjustado = fin + " 23:59:59";
                        sql += $" AND doc.{colFecha} <= @finAjustado";

                        var data = await db.QueryAsync<dynamic>(sql, new { clienteId = clienteId, inicio = inicio, finAjustado = finAjustado });
                        return Ok(data.Select(x => (IDictionary<string, object>)x).ToList());
                    }

                    sql += $" ORDER BY doc.{colFecha} DESC";

                    var dataFinal = await db.QueryAsync<dynamic>(sql, new { clienteId = clienteId, inicio = inicio });
                    return Ok(dataFinal.Select(x => (IDictionary<string, object>)x).ToList());
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        /// <summary>
        /// Builds a ZIP for one contra recibo holding each folio's PDF and XML plus a text report
        /// of folios and amounts. When a folio's XML is not on disk, it recovers the XML from the
        /// database and regenerates a PDF. Requests pass through the HeavyDownloadPolicy rate
        /// limiter.
        /// </summary>
        [EnableRateLimiting("HeavyDownloadPolicy")]
        [HttpGet("/api/EnlaceComercialPro/descargar-paquete/{id}")]
        public async Task<IActionResult> DescargarPaquete(int id)
        {
            try
            {
                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // Obtenemos los datos del cliente primero
                    var infoCliente = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT m.FechaCR, b.OfficialName as Cliente, ISNULL((SELECT TOP 1 RFC FROM vwLBSDocCustomerInvoiceList WHERE BusinessEntityID = b.BusinessEntityID), 'XAXX010101000') as RFC
                    FROM ECP_ContraRecibos m
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
                    WHERE m.IdContraRecibo = @id", new { id = id });

                    // An unknown contra recibo id returns 404 before any file work.
                    if (infoCliente == null) return NotFound("Contra Recibo no encontrado.");

                    var infoDict = (System.Collections.Generic.IDictionary<string, object>)infoCliente;
                    // The RFC comes from the customer's first invoice-list row, or from the
                    // query's literal fallback, and names the download, for example
                    // CFDI_xml_y_pdf_<RFC>.zip.
                    string rfcLimpio = infoDict["RFC"].ToString().Trim();
                    string nombreZip = "CFDI_xml_y_pdf_" + rfcLimpio + ".zip";

                    // Buscamos los folios en la tabla de detalles
                    var detalles = await db.QueryAsync<dynamic>(@"
                    SELECT df.Folio, ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as Monto
                    FROM ECP_DetalleFacturas df
                    LEFT JOIN docDocument doc WITH(NOLOCK) ON df.Folio = doc.Folio
                    WHERE df.IdContraRecibo = @id", new { id = id });

                    // Amounts come from docDocument; a folio missing there has its null total
                    // turned into 0 by ISNULL.
                    var listaFoliosReales = detalles.Select(x => (IDictionary<string, object>)x).ToList();

                    using (var ms = new MemoryStream())
                    {
                        // Leaving stream open so it can be read by the framework
                        using (var archive = new ZipArchive(ms, ZipArchiveMode.Create, true))
                        {
                            var sbInforme = new System.Text.StringBuilder();
                            sbInforme.AppendLine("=================================================");
                            sbInforme.AppendLine($"   REPORTE DE FACTURAS - CONTRA RECIBO #{id}   ");
                            sbInforme.AppendLine("=================================================");
                            sbInforme.AppendLine($"CLIENTE: {infoDict["Cliente"]}");
                            sbInforme.AppendLine($"RFC: {rfcLimpio}");
                            sbInforme.AppendLine($"FECHA DE GENERACION: {DateTime.Now:dd/MM/yyyy HH:mm}");
                            sbInforme.AppendLine("-------------------------------------------------");

                            decimal sumaTotal = 0;

                            foreach (var fac in listaFoliosReales)
                            {
                                string folioStr = fac["Folio"]?.ToString() ?? "N/A";
                                decimal montoDoc = 0;
                                // TryParse leaves an unparseable amount at 0, so it adds nothing
                                // to the total; amounts 100.00 and 250.50 give a package total of
                                // 350.50.
                                if (fac["Monto"] != null)
                                {
                                    decimal.TryParse(fac["Monto"].ToString(), out montoDoc);
                                }
                                sumaTotal += montoDoc;
                                
                                sbInforme.AppendLine($"-> Folio: {folioStr,-15} | Monto: ${montoDoc:N2}");

                                bool xmlRecuperado = false;
                                // Files are searched only at the top level of the configured root,
                                // by any name containing the folio, and only the first PDF and the
                                // first XML are packed; folio 12 also matches names containing
                                // 112.
                                if (folioStr != "N/A" && Directory.Exists(_rutaDocumentosXml))
                                {
                                    var pdfs = Directory.GetFiles(_rutaDocumentosXml, "*" + folioStr + "*.pdf");
                                    var xmls = Directory.GetFiles(_rutaDocumentosXml, "*" + folioStr + "*.xml");

                                    if (pdfs != null && pdfs.Length > 0)
                                    {
                                        archive.CreateEntryFromFile(pdfs[0], Path.GetFileName(pdfs[0]));
                                    }

                                    if (xmls != null && xmls.Length > 0)
                                    {
                                        archive.CreateEntryFromFile(xmls[0], Path.GetFileName(xmls[0]));
                                        xmlRecuperado = true;
                                    }
                                }

                                // PLAN B: Si no está en los discos, buscar el XML en la Base de Datos
                                if (!xmlRecuperado && folioStr != "N/A")
                                {
                                    // Runs only when no XML was packed from disk; the database XML
                                    // is used only if it contains <cfdi, and it is written as
                                    // <folio>_RecuperadoBD.xml.
                                    string xmlContent = await db.QueryFirstOrDefaultAsync<string>(@"
                                    SELECT CAST(cfd.CFDFileXML AS NVARCHAR(MAX))
                                    FROM docDocument d WITH(NOLOCK)
                                    INNER JOIN docDocumentCFD cfd WITH(NOLOCK) ON d.DocumentID = cfd.DocumentID
                                    WHERE d.Folio = @folio AND cfd.CFDFileXML LIKE '%<cfdi%'
                                ", new { folio = folioStr });

                                    if (!string.IsNullOrEmpty(xmlContent))
                                    {
                                        var xmlEntry = archive.CreateEntry(folioStr + "_RecuperadoBD.xml");
                                        using (var stream = xmlEntry.Open())
                                        using (var writer = new StreamWriter(stream, Encoding.UTF8))
                                        {
                                            writer.Write(xmlContent);
                                        }

                                        // Leer la ruta de la plantilla base HTML
                                        try
                                        {
                                            // The template is looked up under Models beside the
                                            // application binaries, then under the current working
                                            // directory; if neither exists, the generator gets the
                                            // second path.
                                            string plantillaPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Models", "PlantillaFactura.html");
                                            if (!System.IO.File.Exists(plantillaPath))
                                            {
                                                plantillaPath = Path.Combine(Directory.GetCurrentDirectory(), "Models", "PlantillaFactura.html");
                                            }

                                            // Generar el PDF en memoria usando el servicio
                                            var pdfService = new EnlaceComercialPro.Services.PdfGeneratorService(plantillaPath);
                                            // Rendering failures are noted in the report and do
                                            // not stop the package, and the recovered XML stays in
                                            // the ZIP.
                                            byte[] pdfBytes = await pdfService.GenerarFacturaPdfAsync(xmlContent);

                                            // Agregarlo al ZIP final
                                            var pdfEntry = archive.CreateEntry(folioStr + "_RecuperadoBD.pdf");
                                            using (var streamPdf = pdfEntry.Open())
                                            using (var memoryStreamPdf = new MemoryStream(pdfBytes))
                                            {
                                                memoryStreamPdf.CopyTo(streamPdf);
                                            }
                                            sbInforme.AppendLine($"   [!] El PDF del folio {folioStr} fue re-generado (Playwright).");
                                        }
                                        catch (Exception ex)
                                        {
                                            sbInforme.AppendLine($"   [X] Error al generar PDF desde la base para folio {folioStr}: {ex.Message}");
                                        }

                                        // This note is written after the PDF note whether or not
                                        // rendering succeeded.
                                        sbInforme.AppendLine($"   [!] El XML del folio {folioStr} fue recuperado exitosamente desde la base de datos.");
                                    }
                                }
                            }

                            sbInforme.AppendLine("-------------------------------------------------");
                            sbInforme.AppendLine($"TOTAL DEL PAQUETE: ${sumaTotal:N2}");
                            sbInforme.AppendLine("=================================================");

                            // The report entry is written after all folios, so it carries the
                            // final total.
                            var informeEntry = archive.CreateEntry("00_Informe_Facturas_Descargadas.txt");
                            using (var stream = informeEntry.Open())
                            using (var writer = new StreamWriter(stream, System.Text.Encoding.UTF8))
                            {
                                writer.Write(sbInforme.ToString());
                            }
                        }

                        // The archive's using block has ended by this point, which writes the ZIP
                        // directory into ms; ToArray then copies the complete archive bytes.
                        ms.Position = 0;
                        return File(ms.ToArray(), "application/zip", nombreZip);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors return 500 with the exception message as a plain body.
                return StatusCode(500, ex.Message);
            }
        }
    }
}
