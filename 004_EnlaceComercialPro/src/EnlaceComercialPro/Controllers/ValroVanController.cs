/*
 * Lets a user keep one stored pair of ValroVan credentials, pull a purchase order's product lines
 * through the scraper service, and map each customer product code to a local product. SaveConfig
 * writes the RFC in plain text and the encrypted password into ECP_Configuracion, and
 * ImportarOrden reads both rows back, so import only works after credentials are saved. Each
 * scraped line is looked up in cfgHomologacionProductos, whose rows GuardarHomologacion writes,
 * and is flagged with correspondencia. Errors are caught per action and returned as JSON with
 * success=false.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/valrovan")]
    [ApiController]
    [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
    public class ValroVanController : ControllerBase
    {
        /// <summary>
        /// Both keys are the Clave values of rows in ECP_Configuracion; GetConfig, SaveConfig and
        /// ImportarOrden must use the same constants or the stored credentials will not be found.
        /// </summary>
        private const string KEY_RFC  = "ValroVan_Rfc";
        private const string KEY_PASS = "ValroVan_PasswordEnc";

        private readonly IConnectionStringAccessor _csAccessor;
        private readonly ILogger<ValroVanController> _logger;

        /// <summary>
        /// Read on every access, so each action uses whatever connection string the accessor
        /// returns at that moment rather than one captured at construction.
        /// </summary>
        private string _connectionString => _csAccessor.GetConexionIBC();

        public ValroVanController(IConnectionStringAccessor cs, ILogger<ValroVanController> log)
        {
            _csAccessor = cs;
            _logger     = log;
        }

        // ── GET /api/valrovan/config ──────────────────────────────────────────
        [HttpGet("config")]
        public async Task<IActionResult> GetConfig()
        {
            try
            {
                // The connection is never opened here; Dapper opens a closed connection for each
                // query and closes it afterwards.
                using var db = new SqlConnection(_connectionString);
                var rfc  = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT Valor FROM ECP_Configuracion WHERE Clave = @k", new { k = KEY_RFC });
                // Only the presence of the encrypted password is reported; it is not decrypted, so
                // a stored value that no longer decrypts still shows tienePassword=true.
                var pass = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT Valor FROM ECP_Configuracion WHERE Clave = @k", new { k = KEY_PASS });
                // Solo retornar si Password existe (no el valor, solo booleano para UI)
                return Ok(new { success = true, rfc = rfc ?? "", tienePassword = !string.IsNullOrEmpty(pass) });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[valrovan/config GET]");
                return StatusCode(500, new { success = false, error = "Error al leer configuracion" });
            }
        }

        // ── POST /api/valrovan/config ─────────────────────────────────────────
        [HttpPost("config")]
        public async Task<IActionResult> SaveConfig([FromBody] SaveConfigRequest req)
        {
            if (req == null || string.IsNullOrWhiteSpace(req.Rfc))
                return BadRequest(new { success = false, error = "RFC obligatorio." });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Opened explicitly so both upserts run on one open connection instead of Dapper
                // reopening it per call.
                await db.OpenAsync();

                // RFC en claro
                await UpsertConfig(db, KEY_RFC, req.Rfc.Trim(), "RFC/Correo ValroVan", false);

                // Password solo si viene y no está vacío
                if (!string.IsNullOrEmpty(req.Password))
                {
                    // Encrypted here, which is why UpsertConfig is called with encrypt=false;
                    // passing true would encrypt the value twice.
                    string encrypted = SecureConfigService.Encrypt(req.Password);
                    await UpsertConfig(db, KEY_PASS, encrypted,
                        "Password ValroVan (cifrado DPAPI)", false);
                }

                _logger.LogInformation("[valrovan/config] Credenciales actualizadas (RFC presentado)");
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[valrovan/config POST]");
                return StatusCode(500, new { success = false, error = "Error al guardar configuracion" });
            }
        }

        // ── POST /api/valrovan/importar-orden ─────────────────────────────────
        [HttpPost("importar-orden")]
        public async Task<IActionResult> ImportarOrden([FromServices] IValroVanScraperService scraperService, [FromBody] ImportarRequest req)
        {

            if (req == null || string.IsNullOrWhiteSpace(req.OrdenId))
                return BadRequest(new { success = false, error = "Folio de orden obligatorio." });

            try
            {
                using var db = new SqlConnection(_connectionString);

                // Leer y descifrar credenciales
                string? rfc = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT Valor FROM ECP_Configuracion WHERE Clave = @k", new { k = KEY_RFC });
                string? passRaw = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT Valor FROM ECP_Configuracion WHERE Clave = @k", new { k = KEY_PASS });

                // A missing row and an empty value both end here with 400 before the scraper is
                // called.
                if (string.IsNullOrEmpty(rfc) || string.IsNullOrEmpty(passRaw))
                    return BadRequest(new { success = false,
                        error = "Credenciales ValroVan no configuradas. Configuralas en la seccion Configuracion." });

                // An empty result from Decrypt is treated as unusable credentials and answered
                // with 400, not passed to the scraper.
                string password = SecureConfigService.Decrypt(passRaw);
                if (string.IsNullOrEmpty(password))
                    return BadRequest(new { success = false,
                        error = "Password descifrado vacio. Reconfigura credenciales." });

                // Ejecutar scraper
                var productos = await scraperService.ExtraerOrdenAsync(rfc, password, req.OrdenId);

                // Mapear con homologación e incluir info del producto encontrado
                var productosMapeados = new List<object>();
                // One lookup query runs per scraped line, so an order with 20 lines makes 20 round
                // trips; an empty list returns success with an empty productos array.
                foreach (var p in productos)
                {
                    // Matches only Cliente 'ValroVan', the same default GuardarHomologacion
                    // applies. Because of the inner join, a mapping whose local product is missing
                    // from orgProduct counts as unmapped.
                    var mapeo = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                        SELECT h.LocalProductID, org.ProductName, org.ProductKey
                        FROM cfgHomologacionProductos h
                        INNER JOIN orgProduct org WITH(NOLOCK) ON h.LocalProductID = org.ProductID
                        WHERE h.Cliente = 'ValroVan' AND h.CodigoCliente = @codigo",
                        new { codigo = p.Codigo });

                    // Matched lines carry productID, productName and productKey; unmatched lines
                    // omit those fields entirely rather than sending nulls, so the client must
                    // check correspondencia.
                    if (mapeo != null)
                    {
                        productosMapeados.Add(new
                        {
                            codigo           = p.Codigo,
                            descripcion      = p.Descripcion,
                            cantidad         = p.Cantidad,
                            precio           = p.Precio,
                            correspondencia  = true,
                            productID        = (long)mapeo.LocalProductID,
                            productName      = (string)mapeo.ProductName,
                            productKey       = (string)mapeo.ProductKey
                        });
                    }
                    else
                    {
                        productosMapeados.Add(new
                        {
                            codigo          = p.Codigo,
                            descripcion     = p.Descripcion,
                            cantidad        = p.Cantidad,
                            precio          = p.Precio,
                            correspondencia = false
                        });
                    }
                }

                return Ok(new { success = true, productos = productosMapeados });
            }
            catch (Exception ex)
            {
                // The first 8 of the 32 hex characters of a new Guid serve as a short reference,
                // for example "3f9a1c07", written to the log with the exception and returned to
                // the client so the two can be matched without exposing exception details.
                string cid = Guid.NewGuid().ToString("N").Substring(0, 8);
                _logger.LogError(ex, "[valrovan/importar-orden cid={Cid}] Folio={F}", cid, req.OrdenId);
                return StatusCode(500, new { success = false, error = "Error al importar orden. Codigo de referencia: " + cid });
            }
        }

        // ── POST /api/valrovan/guardar-homologacion ───────────────────────────
        [HttpPost("guardar-homologacion")]
        public async Task<IActionResult> GuardarHomologacion([FromBody] HomologarRequest req)
        {
            // LocalProductID must be positive. Cliente is optional and defaults to "ValroVan".
            if (req == null || string.IsNullOrWhiteSpace(req.CodigoCliente) || req.LocalProductID <= 0)
                return BadRequest(new { success = false, error = "Datos invalidos." });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Only null falls back to "ValroVan"; an empty or whitespace Cliente is stored as
                // given and will not be found by ImportarOrden's lookup.
                string cliente = req.Cliente ?? "ValroVan";
                // Cliente plus CodigoCliente identify a mapping: an existing pair has its local
                // product and description overwritten, otherwise a new row is inserted.
                await db.ExecuteAsync(@"
                    IF EXISTS (SELECT 1 FROM cfgHomologacionProductos WHERE Cliente=@c AND CodigoCliente=@cod)
                        UPDATE cfgHomologacionProductos SET LocalProductID=@pid, DescripcionCliente=@desc
                        WHERE Cliente=@c AND CodigoCliente=@cod
                    ELSE
                        INSERT INTO cfgHomologacionProductos (Cliente, CodigoCliente, DescripcionCliente, LocalProductID)
                        VALUES (@c, @cod, @desc, @pid)",
                    new {
                        c    = cliente,
                        cod  = req.CodigoCliente.Trim(),
                        desc = req.DescripcionCliente ?? "",
                        pid  = req.LocalProductID
                    });
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Same short reference scheme as in ImportarOrden, returned under "Ref:".
                string cid = Guid.NewGuid().ToString("N").Substring(0, 8);
                _logger.LogError(ex, "[valrovan/guardar-homologacion cid={Cid}]", cid);
                return StatusCode(500, new { success = false, error = "Error al guardar mapeo. Ref: " + cid });
            }
        }

        // ── Helpers ──────────────────────────────────────────────────────────────
        private static async Task UpsertConfig(SqlConnection db, string key, string value,
            string descripcion, bool encrypt)
        {
            // Both current callers pass encrypt=false, so the value is stored exactly as received.
            string stored = encrypt ? SecureConfigService.Encrypt(value) : value;
            // New rows are inserted with RequierePin = 0; an existing row keeps its RequierePin
            // and only Valor and Nombre change.
            await db.ExecuteAsync(@"
                IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave=@k)
                    UPDATE ECP_Configuracion SET Valor=@v, Nombre=@n
                    WHERE Clave=@k
                ELSE
                    INSERT INTO ECP_Configuracion (Clave, Valor, Nombre, RequierePin)
                    VALUES (@k, @v, @n, 0)",
                new { k = key, v = stored, n = descripcion });
        }

        // ── DTOs ─────────────────────────────────────────────────────────────────
        public class SaveConfigRequest
        {
            public string? Rfc      { get; set; }
            /// <summary>
            /// Optional on save: null or empty keeps the previously stored password.
            /// </summary>
            public string? Password { get; set; }
        }

        public class ImportarRequest
        {
            /// <summary>
            /// Passed unchanged to the scraper as the order folio; whitespace-only values are
            /// rejected before any database access.
            /// </summary>
            public string? OrdenId { get; set; }
        }

        public class HomologarRequest
        {
            public string? Cliente             { get; set; }
            public string? CodigoCliente       { get; set; }
            public string? DescripcionCliente  { get; set; }
            /// <summary>
            /// Not nullable, so an omitted value binds as 0 and is rejected by the positive check
            /// in GuardarHomologacion.
            /// </summary>
            public long    LocalProductID      { get; set; }
        }
    }
}
