/*
 * Serves an ASP.NET Core API, limited by role and module, that reads and edits product master data
 * in SQL Server through Dapper. It covers SAT key lookups, soft deletion, Excel import, extra
 * taxes, lots and serial numbers, kits, listing and detail, bulk edits of characteristics and
 * prices, matrix variants and price tiers. Most endpoints open their own SqlConnection from the
 * accessor's connection string, run one or more queries against orgProduct tables and vwLBS views,
 * and answer through a try/catch that returns a JSON envelope with success and message. Endpoints
 * that replace a set of child rows or update many products run inside a transaction and roll back
 * on any exception. The Excel import is a preview over the uploaded file followed by an execute
 * step that takes rows from the request body, and the bulk edits share BuildWhereMasivo and the
 * CamposCaract whitelist between their preview and execute endpoints.
 */
using System.Data;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using MiniExcelLibs;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Gestión de productos del catálogo BriteVex via vw views de IBC.
/// Soporta: filtrar por categoría/tipo/stock, kardex, proveedores, edición precios.
/// </summary>
[ApiController]
[Route("api/productos-sdk")]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[RequiresModule("MOD_PRODUCTOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
public partial class ProductosSDKController : ControllerBase
{
    /// <summary>
    /// Source of the database connection string, read only through the _connectionString property
    /// below.
    /// </summary>
    private readonly IConnectionStringAccessor _csAccessor;
    /// <summary>
    /// Logger for the endpoints; many catch blocks record the exception here before returning their
    /// error response.
    /// </summary>
    private readonly ILogger<ProductosSDKController> _logger;

    // ============================================================================
    // CLAVES SAT — catalogo engRefClaveProdServ (~53k) y engRefClaveUnidad (~1.7k)
    // ============================================================================

    /// <summary>
    /// Busca claves de productos y servicios SAT.
    /// Filtros: Nivel (5=clave final, 4=grupo, 3=categoria, 2=division) y DeletedOn IS NULL.
    /// Devuelve Clave, Descripcion, AplicaIVA8 y CartaPorte para que el usuario vea efectos fiscales.
    /// </summary>
    [HttpGet("sat/clave-prod-serv")]
    public async Task<IActionResult> BuscarClaveProdServ([FromQuery] string? q = null, [FromQuery] int limit = 30)
    {
        // Out-of-range limits fall back to the default rather than being clamped: limit 0 or 500
        // becomes 30, while 150 is kept.
        if (limit <= 0 || limit > 200) limit = 30;
        try
        {
            // Each request opens and disposes its own connection; Dapper opens it on demand for
            // the single query.
            using var db = new SqlConnection(_connectionString);

            // sql and args are chosen by the branch below, so one QueryAsync call serves both the
            // browse case and the search case.
            string sql;
            object args;

            // Blank input or a single character takes the browse branch, so "5" returns the
            // generic list; two or more characters trigger LIKE matching.
            if (string.IsNullOrWhiteSpace(q) || q.Length < 2)
            {
                // Sin busqueda: top generico (hojas, nivel 5 = clave final de producto)
                sql = @"
                        SELECT TOP (@lim)
                            CAST(Clave AS NVARCHAR(20)) AS clave,
                            Descripcion AS descripcion,
                            Nivel AS nivel,
                            ISNULL(AplicaIVA8, 0) AS aplicaIVA8,
                            ISNULL(CartaPorte, 0) AS cartaPorte
                        FROM engRefClaveProdServ WITH(NOLOCK)
                        WHERE DeletedOn IS NULL AND Nivel >= 4
                        ORDER BY Clave";
                // Browse mode only needs the row cap; it lists levels 4 and 5 in key order, while
                // search mode below also admits level 3.
                args = new { lim = limit };
            }
            else
            {
                // Escapes LIKE metacharacters so the user text matches literally; the bracket is
                // escaped first, otherwise the brackets added for % and _ would be escaped a
                // second time. Example: "10%_a" becomes "%10[%][_]a%".
                var qLike = "%" + q.Trim().Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
                // con busqueda: clave LIKE o descripcion LIKE. Ordena por relevancia: clave prefijo primero, luego nivel desc
                sql = @"
                        SELECT TOP (@lim)
                            CAST(Clave AS NVARCHAR(20)) AS clave,
                            Descripcion AS descripcion,
                            Nivel AS nivel,
                            ISNULL(AplicaIVA8, 0) AS aplicaIVA8,
                            ISNULL(CartaPorte, 0) AS cartaPorte
                        FROM engRefClaveProdServ WITH(NOLOCK)
                        WHERE DeletedOn IS NULL
                          AND Nivel >= 3
                          AND (CAST(Clave AS NVARCHAR(20)) LIKE @qLike
                               OR Descripcion LIKE @qLike)
                        ORDER BY
                            CASE WHEN CAST(Clave AS NVARCHAR(20)) LIKE @qStart THEN 0 ELSE 1 END,
                            Nivel DESC,
                            Clave";
                // qStart is used only for ranking: with q "5013", keys that begin with 5013 sort
                // ahead of keys or descriptions that merely contain it, and within each group
                // deeper levels (higher Nivel) come first.
                args = new { lim = limit, qLike, qStart = q.Trim() + "%" };
            }

            // total is the number of rows returned, so it is capped by limit and is not the number
            // of catalog matches.
            var rows = (await db.QueryAsync<dynamic>(sql, args)).ToList();
            return Ok(new { success = true, items = rows, total = rows.Count });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Productos/sat/clave-prod-serv] error");
            // Errors reuse the success envelope with success false and the exception text as
            // message.
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Busca unidades SAT (h87 = Pieza, kgm = Kilogramo, lts = Litros, etc.)
    /// </summary>
    [HttpGet("sat/clave-unidad")]
    public async Task<IActionResult> BuscarClaveUnidad([FromQuery] string? q = null, [FromQuery] int limit = 30)
    {
        // Same fallback rule as the product-key search: limits outside 1..200 become 30.
        if (limit <= 0 || limit > 200) limit = 30;
        try
        {
            using var db = new SqlConnection(_connectionString);

            string sql;
            object args;

            // Here any non-blank text, even a single character, searches, unlike the product-key
            // lookup that needs two.
            if (string.IsNullOrWhiteSpace(q) || q.Length < 1)
            {
                // Browse mode puts H87, KGM, LTR, MTR and TNE first, in that order, and sorts
                // every other unit by key after them.
                sql = @"
                        SELECT TOP (@lim) Clave AS clave, Nombre AS nombre, ISNULL(Simbolo, '') AS simbolo
                        FROM engRefClaveUnidad WITH(NOLOCK)
                        WHERE DeletedOn IS NULL
                        ORDER BY
                            CASE Clave WHEN 'H87' THEN 1 WHEN 'KGM' THEN 2 WHEN 'LTR' THEN 3
                                       WHEN 'MTR' THEN 4 WHEN 'TNE' THEN 5 ELSE 99 END,
                            Clave";
                args = new { lim = limit };
            }
            else
            {
                // Same LIKE escaping as the product-key search; the pattern is matched against
                // key, name and symbol.
                var qLike = "%" + q.Trim().Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
                sql = @"
                        SELECT TOP (@lim) Clave AS clave, Nombre AS nombre, ISNULL(Simbolo, '') AS simbolo
                        FROM engRefClaveUnidad WITH(NOLOCK)
                        WHERE DeletedOn IS NULL
                          AND (Clave LIKE @qLike OR Nombre LIKE @qLike OR Simbolo LIKE @qLike)
                        ORDER BY
                            CASE WHEN Clave LIKE @qStart THEN 0 ELSE 1 END,
                            Clave";
                // Key-prefix matches rank first: q "kg" puts keys starting with KG ahead of units
                // whose name or symbol only contains the text.
                args = new { lim = limit, qLike, qStart = q.Trim() + "%" };
            }

            // Same response shape as BuscarClaveProdServ: the returned rows plus their count.
            var rows = (await db.QueryAsync<dynamic>(sql, args)).ToList();
            return Ok(new { success = true, items = rows, total = rows.Count });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Productos/sat/clave-unidad] error");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Expression-bodied property, so GetConexionIBC runs again on every access and each endpoint
    /// reads the current string when it builds its connection.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();

    public ProductosSDKController(IConnectionStringAccessor csAccessor, ILogger<ProductosSDKController> logger)
    {
        // Both dependencies arrive through dependency injection and are stored without null
        // checks.
        _csAccessor = csAccessor;
        _logger = logger;
    }

    // Helpers locales (mismos que en DocumentosController, ligero)
    private static decimal ToDec(object? v)
    {
        // Null and DBNull both read as zero, so a missing stock figure compares as 0m in the
        // in-memory filters.
        if (v == null || v == DBNull.Value) return 0m;
        // Any value Convert.ToDecimal cannot convert, such as non-numeric text, also yields 0
        // instead of throwing.
        try { return Convert.ToDecimal(v); } catch { return 0m; }
    }

    private static DateTime? TryDate(string? s)
    {
        // Blank or null input means no date; callers such as ActualizarPrecioGeneral then store
        // NULL.
        if (string.IsNullOrWhiteSpace(s)) return null;
        // The ISO yyyy-MM-dd form is tried first with the invariant culture, so such values read
        // the same whatever the server culture is.
        if (DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var d)) return d;
        // The fallback parse uses the current culture, so other layouts are read as that culture
        // reads them; text that fails both parses returns null.
        if (DateTime.TryParse(s, out d)) return d;
        return null;
    }

    // ============================================================================
    // ELIMINAR producto (soft delete con validaciones)
    // ============================================================================
    //
    // Patron soft delete coherente con Vendedores / CondicionesPago / Clientes / Proveedores:
    //   UPDATE orgProduct SET DeletedOn = GETDATE() WHERE ProductID = @id
    //
    // NO hacemos DELETE fisico porque rompe FK en docDocumentItem, orgProductKardex,
    // engProductPriceList y rompe la integridad fiscal (CFDIs timbrados).
    //
    // Validaciones de negocio antes del borrado:
    //   1) El producto debe NO estar ya eliminado.
    //   2) No debe estar referenciado en docDocumentItem de documentos activos
    //      (no cancelados Y no eliminados).
    //   3) No debe tener compromisos pendientes en orgProductKardex
    //      (QuantityToBeDelivered <> 0 Y Cancelled = 0).
    //
    // Si falla alguna validacion, devuelve 409 Conflict con {success:false, message, code?, refCount?}
    // La UI puede usar `code` para mostrar mensajes mas amigables o sugerir alternativas.
    // ----------------------------------------------------------------------------

    // ============================================================================
    // BORRAR PRODUCTO
    // ============================================================================
    [HttpDelete("{id:long}")]
    public async Task<IActionResult> Eliminar(long id)
    {
        // One try covers every step, so any database error becomes a 500 carrying the exception
        // message.
        try
        {
            // One connection serves every check and the final UPDATE; the checks run outside a
            // transaction with NOLOCK reads.
            using var db = new SqlConnection(_connectionString);

            // 1) Verificar que existe y leer datos basicos para mensajes utiles
            var existe = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT ProductID, ProductKey, ProductName, DeletedOn
                    FROM orgProduct WITH(NOLOCK)
                    WHERE ProductID = @id", new { id });
            // An unknown ID gives 404 before any further query runs.
            if (existe == null)
                return NotFound(new { success = false, message = "Producto no encontrado" });

            // 2) Ya eliminado?
            DateTime? deletedOn = existe.DeletedOn;
            // Only a DeletedOn later than the year-1900 sentinel counts as deleted; NULL or an
            // earlier value is treated as live, the same convention the document checks below use.
            if (deletedOn.HasValue && deletedOn.Value > new DateTime(1900, 1, 1))
                return Conflict(new
                {
                    success = false,
                    message = $"El producto '{existe.ProductKey}' ya esta eliminado desde {deletedOn.Value:yyyy-MM-dd}"
                });

            // 3) Referencias en documentos activos (no cancelados, no borrados)
            var refCount = await db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT_BIG(*)
                    FROM docDocumentItem di WITH(NOLOCK)
                    INNER JOIN docDocument d WITH(NOLOCK) ON d.DocumentID = di.DocumentID
                    WHERE di.ProductID = @id
                      AND ISNULL(d.CancelledOn, '1900-01-01') < '1901-01-01'
                      AND ISNULL(d.DeletedOn,   '1900-01-01') < '1901-01-01'", new { id });
            // The count above takes documents whose CancelledOn and DeletedOn are NULL or before
            // the year-1901 cutoff, and counts item lines, so a document that carries the product
            // on two lines adds 2.
            if (refCount > 0)
            {
                // Up to five of the newest blocking documents go back as samples with their folio,
                // date, type and module; the filter repeats the count query exactly.
                var sample = await db.QueryAsync<dynamic>(@"
                        SELECT TOP 5 d.DocumentID, d.FolioPrefix, d.Folio, d.DateDocument, d.DocumentTypeID, d.ModuleID
                        FROM docDocumentItem di WITH(NOLOCK)
                        INNER JOIN docDocument d WITH(NOLOCK) ON d.DocumentID = di.DocumentID
                        WHERE di.ProductID = @id
                          AND ISNULL(d.CancelledOn, '1900-01-01') < '1901-01-01'
                          AND ISNULL(d.DeletedOn,   '1900-01-01') < '1901-01-01'
                        ORDER BY d.DateDocument DESC", new { id });
                // 409 with code REFERENCED; refCount carries the line count computed above.
                return Conflict(new
                {
                    success = false,
                    code = "REFERENCED",
                    message = $"No se puede eliminar '{existe.ProductKey}' ({existe.ProductName}): esta referenciado en {refCount} documento(s) activo(s). Cancele o reasigne primero.",
                    refCount,
                    samples = sample
                });
            }

            // 4) Compromisos de entrega pendientes en kardex
            var pendientes = await db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT_BIG(*) FROM orgProductKardex WITH(NOLOCK)
                    WHERE ProductID = @id AND QuantityToBeDelivered <> 0 AND Cancelled = 0", new { id });
            // A kardex row blocks deletion when it is not cancelled and QuantityToBeDelivered is
            // nonzero in either direction, so negative pending quantities block too.
            if (pendientes > 0)
                return Conflict(new
                {
                    success = false,
                    code = "PENDING_DELIVERY",
                    message = $"No se puede eliminar '{existe.ProductKey}': tiene {pendientes} compromiso(s) de entrega pendiente(s) en pedidos. Cancele los pedidos primero.",
                    refCount = pendientes
                });

            // 5) Soft delete
            var rows = await db.ExecuteAsync(@"
                    UPDATE orgProduct
                    SET DeletedOn = GETDATE()
                    WHERE ProductID = @id AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')", new { id });
            // The UPDATE repeats the not-deleted condition, so if another request soft-deleted the
            // product after the checks above, no row changes and this branch answers 500 instead
            // of overwriting the first DeletedOn.
            if (rows == 0)
                return StatusCode(500, new { success = false, message = "El UPDATE no afecto filas. Estado inesperado." });

            // The cast to string is required: a dynamic argument would make the call dynamically
            // dispatched, which extension methods such as LogInformation do not support.
            _logger.LogInformation("[ProductosSDK/eliminar] ProductID={id} ProductKey={key} marcado DeletedOn", id, (string)existe.ProductKey);
            // The response echoes the ID and key so the caller can remove the row from its list;
            // the message interpolates the dynamic key directly.
            return Ok(new
            {
                success = true,
                message = $"Producto '{existe.ProductKey}' eliminado correctamente.",
                productId = id,
                productKey = (string)existe.ProductKey
            });
        }
        catch (Exception ex)
        {
            // The ID is logged as a structured property alongside the exception.
            _logger.LogError(ex, "[ProductosSDK/eliminar] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>Borrado masivo de productos.</summary>
    [HttpPost("eliminar-masivo")]
    public async Task<IActionResult> EliminarMasivo([FromBody] EliminarMasivoReq req)
    {
        // A null body, a null Ids array or an empty one all give 400; the DTO's empty-array
        // default sends an omitted Ids property here as well.
        if (req?.Ids == null || req.Ids.Length == 0)
            return BadRequest(new { success = false, message = "Lista de IDs vacía" });
        // The 500 cap counts the raw array, duplicates included, because Distinct runs only later.
        if (req.Ids.Length > 500)
            return BadRequest(new { success = false, message = "Máximo 500 productos por lote" });

        // Three result buckets: borrados holds deleted products, bloqueados every product refused
        // for a reason (per-item errors included), and noEncontrados the IDs with no orgProduct
        // row.
        var borrados = new List<object>();
        var bloqueados = new List<object>();
        var noEncontrados = new List<long>();

        // The outer try handles failures outside the loop, such as opening the connection;
        // failures for one product are caught inside the loop.
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Opened once explicitly so the same open connection serves every query for every
            // product in the batch.
            await db.OpenAsync();

            // Duplicate IDs are collapsed, so an ID sent twice is processed once; there is no
            // transaction, so each successful UPDATE stays committed even if later items fail.
            foreach (var id in req.Ids.Distinct())
            {
                // Per-item try: an exception for one product is recorded as ERROR in bloqueados
                // and the loop moves on to the next ID.
                try
                {
                    // Inline minimo (sin llamar al endpoint por simplicidad)
                    var prod = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                            SELECT ProductID, ProductKey, ProductName, DeletedOn
                            FROM orgProduct WITH(NOLOCK)
                            WHERE ProductID = @id", new { id });
                    // Unknown IDs go to their own list and are not counted as blocked.
                    if (prod == null) { noEncontrados.Add(id); continue; }
                    DateTime? alreadyDel = prod.DeletedOn;
                    // Same deleted test as the single-item endpoint; an already deleted product is
                    // reported as ALREADY_DELETED rather than deleted again.
                    if (alreadyDel.HasValue && alreadyDel.Value > new DateTime(1900, 1, 1))
                    {
                        // The key and name are cast to string because anonymous-type members typed
                        // from dynamic would otherwise stay dynamic in the JSON response.
                        bloqueados.Add(new { productId = id, productKey = (string)prod.ProductKey, productName = (string)prod.ProductName, code = "ALREADY_DELETED", reason = "Ya estaba eliminado" });
                        continue;
                    }

                    // Same active-document rule and line count as Eliminar, but a referenced
                    // product only blocks itself instead of answering 409 for the whole batch.
                    var refCount = await db.ExecuteScalarAsync<int>(@"
                            SELECT COUNT_BIG(*)
                            FROM docDocumentItem di WITH(NOLOCK)
                            INNER JOIN docDocument d WITH(NOLOCK) ON d.DocumentID = di.DocumentID
                            WHERE di.ProductID = @id
                              AND ISNULL(d.CancelledOn, '1900-01-01') < '1901-01-01'
                              AND ISNULL(d.DeletedOn,   '1900-01-01') < '1901-01-01'", new { id });
                    if (refCount > 0)
                    {
                        bloqueados.Add(new { productId = id, productKey = (string)prod.ProductKey, productName = (string)prod.ProductName, code = "REFERENCED", reason = $"Referenciado en {refCount} documento(s) activo(s)", refCount });
                        continue;
                    }
                    var pend = await db.ExecuteScalarAsync<int>(@"
                            SELECT COUNT_BIG(*) FROM orgProductKardex WITH(NOLOCK)
                            WHERE ProductID = @id AND QuantityToBeDelivered <> 0 AND Cancelled = 0", new { id });
                    // Pending, uncancelled kardex deliveries block the product with
                    // PENDING_DELIVERY, mirroring Eliminar.
                    if (pend > 0)
                    {
                        bloqueados.Add(new { productId = id, productKey = (string)prod.ProductKey, productName = (string)prod.ProductName, code = "PENDING_DELIVERY", reason = $"{pend} compromiso(s) de entrega pendiente(s)", refCount = pend });
                        continue;
                    }

                    var rows = await db.ExecuteAsync(@"
                            UPDATE orgProduct SET DeletedOn = GETDATE()
                            WHERE ProductID = @id AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')", new { id });
                    // rows is 0 when the row no longer matches the not-deleted condition at UPDATE
                    // time; that product is reported as UPDATE_NOOP.
                    if (rows > 0)
                        borrados.Add(new { productId = id, productKey = (string)prod.ProductKey, productName = (string)prod.ProductName });
                    else
                        bloqueados.Add(new { productId = id, productKey = (string)prod.ProductKey, productName = (string)prod.ProductName, code = "UPDATE_NOOP", reason = "UPDATE no afecto filas" });
                }
                catch (Exception exItem)
                {
                    _logger.LogWarning(exItem, "[ProductosSDK/eliminar-masivo] id={id} fallo individual", id);
                    // Error entries carry only id, code and reason, because prod may not have been
                    // read when the exception happened.
                    bloqueados.Add(new { productId = id, code = "ERROR", reason = exItem.Message });
                }
            }

            // The logged and returned total is the raw request length, so with duplicates it can
            // exceed the recorded outcomes: Ids 5, 5 and 7 give total 3 with at most two outcomes.
            _logger.LogInformation("[ProductosSDK/eliminar-masivo] total={total} borrados={ok} bloqueados={blk} noEncontrados={ne}",
                req.Ids.Length, borrados.Count, bloqueados.Count, noEncontrados.Count);
            // success is true whenever the loop finishes, even if nothing was deleted; the counts
            // and detail lists tell the caller what happened to each product.
            return Ok(new
            {
                success = true,
                total = req.Ids.Length,
                borrados = borrados.Count,
                bloqueados = bloqueados.Count,
                noEncontrados = noEncontrados.Count,
                detalleBorrados = borrados,
                detalleBloqueados = bloqueados,
                idsNoEncontrados = noEncontrados
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/eliminar-masivo] error general");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // =======================================================================
    // IMPORTAR/EXPORTAR EXCEL
    // =======================================================================

    private static readonly string[] PlantillaColumnas =
    {
        "ProductKey", "ProductName", "ProductDescription", "Category1", "BarCode", "Unit", "ProductTypeID",
        "PriceList", "CostPrice", "PricePromo", "ClaveProdServ", "ClaveUnidad", "AvailableForSale", "CanSaleNegative"
    };

    /// <summary>
    /// Generates the template file without touching the database.
    /// </summary>
    [HttpGet("import-excel/plantilla")]
    public IActionResult DescargarPlantilla()
    {
        try
        {
            // One example row; MiniExcel takes the column headers from the anonymous object's
            // property names, which are the same names ParseExcel looks up.
            var ejemplo = new List<dynamic>
                {
                    new
                    {
                        // The example values show the expected shapes: ProductTypeID 1 (2 becomes
                        // ProductIsService on import), decimal prices, and booleans that GetBool
                        // reads.
                        ProductKey = "EJEMPLO-001",
                        ProductName = "Producto de ejemplo",
                        ProductDescription = "Descripción larga opcional",
                        Category1 = "MiCategoria",
                        BarCode = "7501234567890",
                        Unit = "PZA",
                        ProductTypeID = 1,
                        PriceList = 100.00m,
                        CostPrice = 60.00m,
                        PricePromo = 0m,
                        ClaveProdServ = "50131600",
                        ClaveUnidad = "h87",
                        AvailableForSale = true,
                        CanSaleNegative = false
                    }
                };
            // The whole workbook is built in memory and returned as a byte array with the xlsx
            // content type.
            using var mem = new MemoryStream();
            MiniExcel.SaveAs(mem, ejemplo, sheetName: "Sheet1");
            mem.Position = 0;
            return File(mem.ToArray(),
                "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                "PlantillaProductos.xlsx");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ImportExcel/plantilla] error");
            // This endpoint's error body carries only message, without the success flag the other
            // import endpoints return.
            return StatusCode(500, new { message = ex.Message });
        }
    }

    /// <summary>
    /// Reads the upload and classifies each row without writing anything; the attribute below caps
    /// the request at 20 MB.
    /// </summary>
    [HttpPost("import-excel/preview")]
    [RequestSizeLimit(20 * 1024 * 1024)]
    public async Task<IActionResult> ImportExcelPreview(IFormFile archivo)
    {
        // Missing or zero-length uploads get 400 before any parsing.
        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { success = false, message = "Falta el archivo" });
        // Only the file name extension is checked here; unreadable content fails inside ParseExcel
        // and ends in the 500 branch.
        if (!archivo.FileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { success = false, message = "Solo se aceptan archivos .xlsx" });

        try
        {
            var rows = await ParseExcel(archivo);
            // A sheet with no data rows yields 400.
            if (rows.Count == 0)
                return BadRequest(new { success = false, message = "Excel vacío o sin columnas válidas" });

            using var db = new SqlConnection(_connectionString);
            // Blank keys are left out of the lookup; the loop below reports those rows as errors
            // anyway.
            var keysExcel = rows.Select(r => r.ProductKey)
                               .Where(k => !string.IsNullOrWhiteSpace(k))
                               .Distinct().ToList();
            // Existing keys are limited to live products (DeletedOn NULL or before the year-1900
            // sentinel), and the set compares case-insensitively, so "abc-1" in the file matches
            // "ABC-1" in the table.
            var keysExistentes = (await db.QueryAsync<string>(@"
                    SELECT ProductKey FROM orgProduct
                    WHERE ProductKey IN @keys AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",
                new { keys = keysExcel }))
                .ToHashSet(StringComparer.OrdinalIgnoreCase);

            // Summary counters; each row falls into exactly one of them.
            int ok = 0, dup = 0, err = 0;
            // fila starts at 1 and is incremented before use, so the first data row reports 2, its
            // row number in the sheet beneath the header.
            int fila = 1;
            var results = new List<ImportRowResult>();
            foreach (var r in rows)
            {
                fila++;
                // Every parsed field is echoed back with the verdict, so the response carries
                // complete rows.
                var rr = new ImportRowResult
                {
                    Fila = fila,
                    ProductKey = r.ProductKey ?? "",
                    ProductName = r.ProductName ?? "",
                    ProductDescription = r.ProductDescription,
                    Category1 = r.Category1,
                    BarCode = r.BarCode,
                    Unit = r.Unit,
                    ProductTypeID = r.ProductTypeID,
                    PriceList = r.PriceList,
                    CostPrice = r.CostPrice,
                    PricePromo = r.PricePromo,
                    ClaveProdServ = r.ClaveProdServ,
                    ClaveUnidad = r.ClaveUnidad,
                    AvailableForSale = r.AvailableForSale,
                    CanSaleNegative = r.CanSaleNegative
                };

                // Checks run in order and the first failure wins: a row with neither key nor name
                // is reported only as "ProductKey vacío".
                if (string.IsNullOrWhiteSpace(r.ProductKey))
                {
                    rr.Estado = "error"; rr.Mensaje = "ProductKey vacío";
                    err++;
                }
                else if (string.IsNullOrWhiteSpace(r.ProductName))
                {
                    rr.Estado = "error"; rr.Mensaje = "ProductName vacío";
                    err++;
                }
                else if (keysExistentes.Contains(r.ProductKey!))
                {
                    // Duplicates are checked against the database only, so two rows with the same
                    // new key in one file are both marked ok here.
                    rr.Estado = "duplicado"; rr.Mensaje = "Ya existe en BriteVex";
                    dup++;
                }
                else
                {
                    // ok means the execute endpoint would insert the row, subject to the checks it
                    // repeats there.
                    rr.Estado = "ok";
                    ok++;
                }
                results.Add(rr);
            }

            // total counts every parsed row, and ok + dup + err always equals it.
            return Ok(new
            {
                success = true,
                total = rows.Count,
                ok, dup, err,
                rows = results
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ImportExcel/preview] error");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Takes rows from the request body rather than re-reading the file and inserts them in one
    /// transaction: either every accepted row is inserted or none is.
    /// </summary>
    [HttpPost("import-excel/ejecutar")]
    public async Task<IActionResult> ImportExcelEjecutar([FromBody] ImportEjecutarReq req)
    {
        // A null body, null Rows or an empty list is rejected with 400.
        if (req?.Rows == null || req.Rows.Count == 0)
            return BadRequest(new { success = false, message = "Sin filas a insertar" });
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            // The transaction covers the key lookup and all inserts; nothing is committed until
            // the loop finishes.
            using var tx = await db.BeginTransactionAsync();

            try
            {
                // Unlike the preview, this lookup has no DeletedOn filter, so a key that belongs
                // to a soft-deleted product also counts as existing here.
                var keysExcel = req.Rows.Select(r => r.ProductKey).Distinct().ToList();
                var keysExistentes = (await db.QueryAsync<string>(
                    "SELECT ProductKey FROM orgProduct WHERE ProductKey IN @keys",
                    new { keys = keysExcel }, tx))
                    .ToHashSet(StringComparer.OrdinalIgnoreCase);

                // saltados counts rows skipped for missing data and, when SaltarDuplicados allows
                // it, duplicate keys.
                int insertados = 0, saltados = 0;
                foreach (var r in req.Rows)
                {
                    // Rows without key or name are skipped without failing the batch.
                    if (string.IsNullOrWhiteSpace(r.ProductKey) || string.IsNullOrWhiteSpace(r.ProductName))
                    { saltados++; continue; }
                    // With SaltarDuplicados false, the first duplicate throws; the catch below
                    // rolls back every insert already made in this call and answers 500.
                    if (keysExistentes.Contains(r.ProductKey))
                    {
                        if (req.SaltarDuplicados) { saltados++; continue; }
                        throw new Exception("Duplicado no permitido: " + r.ProductKey);
                    }

                    // Defaults fill nullable text: empty strings for description, category,
                    // barcode and SAT product key, "PZA" for unit and "h87" for the SAT unit key;
                    // ProductIsService is true only when ProductTypeID is 2.
                    await db.ExecuteAsync(@"
                            INSERT INTO orgProduct (
                                ProductKey, ProductName, ProductDescription,
                                Category1, BarCode, Unit, ProductTypeID,
                                PriceList, CostPrice, PricePromo,
                                ClaveProdServ, ClaveUnidad,
                                AvailableForSale, CanSaleNegative, ProductIsService,
                                CreatedOn
                            ) VALUES (
                                @ProductKey, @ProductName, @ProductDescription,
                                @Category1, @BarCode, @Unit, @ProductTypeID,
                                @PriceList, @CostPrice, @PricePromo,
                                @ClaveProdServ, @ClaveUnidad,
                                @AvailableForSale, @CanSaleNegative, @ProductIsService,
                                GETDATE()
                            )", new
                    {
                        r.ProductKey, r.ProductName,
                        ProductDescription = r.ProductDescription ?? "",
                        Category1 = r.Category1 ?? "",
                        BarCode = r.BarCode ?? "",
                        Unit = r.Unit ?? "PZA",
                        r.ProductTypeID,
                        r.PriceList, r.CostPrice, r.PricePromo,
                        ClaveProdServ = r.ClaveProdServ ?? "",
                        ClaveUnidad = r.ClaveUnidad ?? "h87",
                        r.AvailableForSale,
                        r.CanSaleNegative,
                        ProductIsService = r.ProductTypeID == 2
                    }, tx);

                    // Adding each inserted key makes a repeat later in the same batch behave like
                    // an existing key: with keys A, B, A and SaltarDuplicados true, two rows are
                    // inserted and one is skipped.
                    keysExistentes.Add(r.ProductKey);
                    insertados++;
                }

                // The commit happens only after the last row, so an exception anywhere before it
                // leaves nothing written.
                await tx.CommitAsync();
                return Ok(new
                {
                    success = true,
                    insertados,
                    saltados,
                    message = $"{insertados} productos importados, {saltados} saltados"
                });
            }
            catch (Exception ex)
            {
                // The rollback undoes every insert of this call before the 500 response.
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ImportExcel/ejecutar] rollback");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            // Failures before the transaction exists, such as opening the connection, answer 400
            // rather than 500.
            return BadRequest(new { success = false, message = ex.Message });
        }
    }

    // -------- Helpers Excel --------
    private async Task<List<ImportRow>> ParseExcel(IFormFile archivo)
    {
        // The upload is copied into a MemoryStream and rewound, so MiniExcel reads a seekable
        // stream from its start.
        using var stream = archivo.OpenReadStream();
        using var ms = new MemoryStream();
        await stream.CopyToAsync(ms);
        ms.Position = 0;
        // useHeaderRow makes each row a dictionary keyed by the first row's header text, so
        // columns are found by name, their order in the sheet does not matter, and columns not
        // listed below are ignored.
        var rows = ms.Query(useHeaderRow: true).ToList();
        var list = new List<ImportRow>();
        // Each row is consumed as IDictionary<string, object>; a header absent from the sheet
        // gives the helper's default.
        foreach (IDictionary<string, object> d in rows)
        {
            // Missing or empty cells become empty strings, 0 for prices, 1 for ProductTypeID, true
            // for AvailableForSale and false for CanSaleNegative.
            list.Add(new ImportRow
            {
                ProductKey = GetStr(d, "ProductKey"),
                ProductName = GetStr(d, "ProductName"),
                ProductDescription = GetStr(d, "ProductDescription"),
                Category1 = GetStr(d, "Category1"),
                BarCode = GetStr(d, "BarCode"),
                Unit = GetStr(d, "Unit"),
                ProductTypeID = GetInt(d, "ProductTypeID", 1),
                PriceList = GetDec(d, "PriceList"),
                CostPrice = GetDec(d, "CostPrice"),
                PricePromo = GetDec(d, "PricePromo"),
                ClaveProdServ = GetStr(d, "ClaveProdServ"),
                ClaveUnidad = GetStr(d, "ClaveUnidad"),
                AvailableForSale = GetBool(d, "AvailableForSale", true),
                CanSaleNegative = GetBool(d, "CanSaleNegative", false)
            });
        }
        return list;
    }

    private static string GetStr(IDictionary<string, object> d, string k)
    {
        // A missing column or a null cell gives "" and never null, so callers test with
        // IsNullOrWhiteSpace; values are trimmed.
        if (!d.TryGetValue(k, out var v) || v == null) return "";
        return v.ToString()?.Trim() ?? "";
    }

    private static int GetInt(IDictionary<string, object> d, string k, int def = 0)
    {
        if (!d.TryGetValue(k, out var v) || v == null) return def;
        // Parses the cell's text form: "2" gives 2, while "2.5" or "abc" fall back to def.
        return int.TryParse(v.ToString(), out var n) ? n : def;
    }

    private static decimal GetDec(IDictionary<string, object> d, string k)
    {
        // A missing column or a null cell reads as 0.
        if (!d.TryGetValue(k, out var v) || v == null) return 0m;
        // Invariant culture with NumberStyles.Any: "1,234.50" reads as 1234.50, a lone comma not
        // followed by exactly three digits is the decimal point ("1,5" reads as 1.5), and anything
        // unparseable becomes 0.
        var s = v.ToString() ?? "";
        // ComaEsDecimal decides when the comma is the decimal separator; only then are commas
        // rewritten as points before parsing.
        if (EnlaceComercialPro.Modulos.Inventarios.Servicios.ImportExcelCeldas.ComaEsDecimal(s))
            s = s.Replace(',', '.');
        return decimal.TryParse(s,
            System.Globalization.NumberStyles.Any,
            System.Globalization.CultureInfo.InvariantCulture,
            out var n) ? n : 0m;
    }

    private static bool GetBool(IDictionary<string, object> d, string k, bool def = false)
    {
        // A missing column or a null cell returns the caller's default.
        if (!d.TryGetValue(k, out var v) || v == null) return def;
        var s = (v.ToString() ?? "").Trim().ToLowerInvariant();
        // Accepts English and Spanish spellings after trimming and lower-casing: "SI", " Yes " and
        // "1" all read as true.
        if (s == "true" || s == "1" || s == "si" || s == "sí" || s == "yes" || s == "verdadero") return true;
        if (s == "false" || s == "0" || s == "no" || s == "falso") return false;
        // Any other text, such as "x" or "2", falls back to def instead of failing the row.
        return def;
    }

    // ============================================================================
    // IMPUESTOS BASE — `orgProduct.TaxTypeID`, `TaxPerc`, `CustomTaxPerc`,
    //   `CustomFee`, `RetentionTypeID`, `RetentionPerc`, `ObjetoImpuesto`,
    //   `Cuota`, `CuotaIVAsIEPS`
    // + impuestos adicionales en orgProductTax / orgProductRetention.
    // Catalogos: engTaxType (IVA, IEPS, ISR, etc.) y engRetentionType (IVA, ISR, etc.)
    // ============================================================================

    [HttpGet("catalogo-tax-types")]
    public async Task<IActionResult> CatalogoTaxTypes()
    {
        // Unfiltered catalog read, returned as a bare array without the success envelope.
        try
        {
            using var db = new SqlConnection(_connectionString);
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT TaxTypeID, TaxTypeName, DefaultTax
                    FROM engTaxType
                    ORDER BY TaxTypeName");
            return Ok(rows);
        }
        catch (Exception ex)
        {
            // This catch returns only message and writes nothing to the log.
            return StatusCode(500, new { message = ex.Message });
        }
    }

    [HttpGet("catalogo-retention-types")]
    public async Task<IActionResult> CatalogoRetentionTypes()
    {
        // Same pattern as the tax-type catalog, over engRetentionType.
        try
        {
            using var db = new SqlConnection(_connectionString);
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT RetentionTypeID, RetentionName, DefaultRetention
                    FROM engRetentionType
                    ORDER BY RetentionName");
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    /// <summary>
    /// Returns both lists for one product ordered by their row IDs; the Codigo and Perc aliases
    /// match the fields of ImpuestoExtraItem that the save endpoint accepts.
    /// </summary>
    [HttpGet("impuestos-adicionales/{id:long}")]
    public async Task<IActionResult> GetImpuestosAdicionales(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var imps = await db.QueryAsync<dynamic>(@"
                    SELECT Tax AS Codigo, TaxPerc AS Perc
                    FROM orgProductTax WHERE ProductID = @id
                    ORDER BY ProductTaxID", new { id });
            var rets = await db.QueryAsync<dynamic>(@"
                    SELECT Retention AS Codigo, RetentionPerc AS Perc
                    FROM orgProductRetention WHERE ProductID = @id
                    ORDER BY ProductRetentionID", new { id });

            // An unknown product yields two empty lists rather than 404.
            return Ok(new { success = true, impuestos = imps, retenciones = rets });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Replace-all save: the product's extra taxes and retentions are deleted and the posted lists
    /// inserted, all in one transaction.
    /// </summary>
    [HttpPost("impuestos-adicionales/{id:long}")]
    public async Task<IActionResult> GuardarImpuestosAdicionales(long id, [FromBody] ImpuestosAdicionalesReq req)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = await db.BeginTransactionAsync();
            try
            {
                // Deleting first makes the posted lists the complete new state, so any entry left
                // out of the request is removed.
                await db.ExecuteAsync("DELETE FROM orgProductTax WHERE ProductID = @id",
                    new { id }, transaction: tx);
                await db.ExecuteAsync("DELETE FROM orgProductRetention WHERE ProductID = @id",
                    new { id }, transaction: tx);

                // A null list leaves that kind empty after the delete; keeping existing entries
                // requires sending them again.
                if (req.Impuestos != null)
                {
                    foreach (var it in req.Impuestos)
                    {
                        // Items with a blank code are dropped; percentages are stored as sent.
                        if (string.IsNullOrWhiteSpace(it.Codigo)) continue;
                        await db.ExecuteAsync(@"
                                INSERT INTO orgProductTax (ProductID, Tax, TaxPerc)
                                VALUES (@id, @code, @perc)",
                            new { id, code = it.Codigo, perc = it.Perc }, transaction: tx);
                    }
                }
                // Retentions follow the same blank-code rule as taxes and go to their own table.
                if (req.Retenciones != null)
                {
                    foreach (var it in req.Retenciones)
                    {
                        if (string.IsNullOrWhiteSpace(it.Codigo)) continue;
                        await db.ExecuteAsync(@"
                                INSERT INTO orgProductRetention (ProductID, Retention, RetentionPerc)
                                VALUES (@id, @code, @perc)",
                            new { id, code = it.Codigo, perc = it.Perc }, transaction: tx);
                    }
                }

                // The commit publishes the delete and the inserts together.
                await tx.CommitAsync();
                return Ok(new
                {
                    success = true,
                    message = $"Adicionales: {req.Impuestos?.Count ?? 0} impuestos, {req.Retenciones?.Count ?? 0} retenciones"
                });
            }
            catch (Exception ex)
            {
                // With a null body, the first read of req throws after the deletes, and this
                // rollback restores the previous rows before answering 500.
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ProductosSDK/impuestos-adicionales POST] id={id}", id);
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            // Reached when opening the connection or starting the transaction fails.
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // ============================================================================
    // INVENTARIO — flags UseLot, UseSerialNumber, UseProductImport
    // + lotes/series (vista LBS) + mapa kardex LBS por producto
    // ============================================================================

    [HttpPost("flags-inventario/{id:long}")]
    public async Task<IActionResult> ActualizarFlagsInventario(long id, [FromBody] FlagsInventarioReq req)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // All three flags are written together; a flag omitted from the JSON body binds as
            // false and is stored as false.
            var rows = await db.ExecuteAsync(@"
                    UPDATE orgProduct
                    SET UseLot = @ul, UseSerialNumber = @us, UseProductImport = @upi
                    WHERE ProductID = @id",
                new { id, ul = req.UseLot, us = req.UseSerialNumber, upi = req.UseProductImport });
            // No matching ProductID gives 404; the UPDATE does not filter on DeletedOn, so
            // soft-deleted products are updated too.
            if (rows == 0)
                return NotFound(new { success = false, message = "Producto no encontrado" });

            return Ok(new { success = true, message = "Flags actualizadas" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/flags-inventario] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("lotes/{id:long}")]
    public async Task<IActionResult> Lotes(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Available lots per depot come from one view and accumulated lot totals from another;
            // both are sorted by depot, expiration date and lot.
            var disponibles = await db.QueryAsync<dynamic>(@"
                    SELECT Lot, DepotName, DepotID, Quantity, ExpirationDate, BaseUnit, ProductImportNumber
                    FROM vwLBSProductLotAvailable
                    WHERE ProductID = @id
                    ORDER BY DepotName, ExpirationDate, Lot", new { id });

            var total = await db.QueryAsync<dynamic>(@"
                    SELECT Lot, DepotName, Quantity, ExpirationDate, Unit
                    FROM vwLBSProductLotTotal
                    WHERE ProductID = @id
                    ORDER BY DepotName, ExpirationDate, Lot", new { id });

            // The second result set goes out under the name acumulado.
            return Ok(new { success = true, disponibles, acumulado = total });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("lotes-kardex/{id:long}")]
    public async Task<IActionResult> LotesKardex(long id, int limit = 100)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Clamped rather than reset: limit 5 becomes 10 and 900 becomes 500.
            limit = Math.Clamp(limit, 10, 500);
            // Movements come newest first by DocumentID.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT TOP (@limit)
                           Folio, ModuleName, DepotName, Lot, ExpirationDate,
                           Quantity, Unit, ProjectName
                    FROM vwLBSProductLotKardex
                    WHERE ProductID = @id
                    ORDER BY DocumentID DESC", new { id, limit });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("series/{id:long}")]
    public async Task<IActionResult> Series(long id, bool disponibles = true)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // disponibles picks between the current serial numbers in stock, returned in full, and
            // the movement history, capped at the 200 newest documents.
            if (disponibles)
            {
                var rows = await db.QueryAsync<dynamic>(@"
                        SELECT SerialNumber, DepotName, DepotID, Quantity, LotNumber, ExpirationDate, ProductImportNumber
                        FROM vwLBSProductSerialNumberAvailable
                        WHERE ProductID = @id
                        ORDER BY DepotName, SerialNumber", new { id });
                return Ok(new { success = true, items = rows });
            }
            else
            {
                var rows = await db.QueryAsync<dynamic>(@"
                        SELECT TOP 200
                               SerialNumber, DateDocument, ModuleName, DepotName, Quantity, LotNumber,
                               ExpirationDate, RackPosition, Comment, Folio
                        FROM vwLBSProductSerialNumber
                        WHERE ProductID = @id
                        ORDER BY DateDocument DESC", new { id });
                return Ok(new { success = true, items = rows });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // ============================================================================
    // KIT COMPONERS — productos compuestos
    // ============================================================================

    [HttpGet("kit/{id:long}")]
    public async Task<IActionResult> GetKit(long id)
    {
        try
        {
            // The component query uses a LEFT JOIN, so a component whose product row no longer
            // exists still appears, with null Actual fields.
            using var db = new SqlConnection(_connectionString);
            // Kit guarda sus componentes en orgProductComponent (fuente de verdad) con snapshots
            // (Description, UnitPrice, Total, ProductKey, Unit) capturados al agregar la linea.
            // Si el componente fue renombrado o cambio de precio despues, los campos cache reflejan el momento del alta;
            // los campos "Actual" muestran el valor actual del maestro como referencia.
            var componentes = await db.QueryAsync<dynamic>(@"
                    SELECT c.ProductComponentID, c.ComponentProductID, c.Quantity,
                           c.Description AS DescripcionCache,
                           c.UnitPrice AS UnitPriceCache,
                           c.Total AS TotalCache,
                           c.ProductKey AS ProductKeyCache,
                           c.Unit AS UnitCache,
                           p.ProductName AS ProductNameActual,
                           p.ProductKey  AS ProductKeyActual,
                           p.CostPrice   AS CostPriceActual,
                           p.PriceList   AS PriceListActual,
                           p.Unit        AS UnitActual
                    FROM orgProductComponent c WITH(NOLOCK)
                    LEFT JOIN orgProduct p WITH(NOLOCK) ON c.ComponentProductID = p.ProductID
                    WHERE c.ProductID = @id
                    ORDER BY c.ProductComponentID", new { id });

            // esKit se determina si tiene al menos un componente (independiente de ProductIsAssembly
            // que algunos productos antiguos no tienen marcado pero aun asi tienen componentes)
            var esKit = false;
            // The component count from the view decides esKit; if that query throws, the error is
            // swallowed, esKit stays false and componentes is still returned.
            try
            {
                var totalComp = await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM vwLBSProductComponents WHERE ProductID = @id", new { id });
                esKit = totalComp > 0;
            }
            catch { /* vista opcional */ }

            return Ok(new { success = true, esKit, componentes });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Replace-all save of the kit's component list inside a transaction; posting an empty list
    /// removes every component.
    /// </summary>
    [HttpPost("kit/{id:long}")]
    public async Task<IActionResult> GuardarKit(long id, [FromBody] List<ComponenteKitItem> componentes)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = await db.BeginTransactionAsync();
            // The self-reference check runs before the delete, and its exception triggers the
            // rollback, so a rejected list leaves the existing components in place.
            try
            {
                // Validar que no se incluya a si mismo
                if (componentes != null)
                    foreach (var c in componentes)
                        if (c.ComponentProductID == id)
                            throw new Exception("Un producto no puede ser componente de sí mismo");

                // Existing components are deleted before the posted list is inserted, so the list
                // sent becomes the whole kit.
                await db.ExecuteAsync("DELETE FROM orgProductComponent WHERE ProductID = @id",
                    new { id }, transaction: tx);

                // A null body is treated like an empty list: the delete stands and the message
                // reports the kit as removed.
                if (componentes != null && componentes.Count > 0)
                {
                    foreach (var c in componentes)
                    {
                        // Total is computed on the server from the posted values: quantity 3 at
                        // unit price 12.50 stores 37.50.
                        var total = c.Quantity * c.UnitPrice;
                        await db.ExecuteAsync(@"
                                INSERT INTO orgProductComponent
                                    (ProductID, ComponentProductID, Quantity, Description, UnitPrice, Total, ProductKey, Unit)
                                VALUES (@id, @cid, @qty, @desc, @up, @tot, @pk, @unit)",
                            new
                            {
                                id,
                                cid = c.ComponentProductID,
                                qty = c.Quantity,
                                desc = c.Description ?? "",
                                up = c.UnitPrice,
                                tot = total,
                                pk = c.ProductKey ?? "",
                                unit = c.Unit ?? ""
                            }, transaction: tx);
                    }
                }

                await tx.CommitAsync();
                // n is the posted count; zero selects the "Kit eliminado" message.
                var n = componentes?.Count ?? 0;
                return Ok(new
                {
                    success = true,
                    message = n == 0
                        ? "Kit eliminado (sin componentes)"
                        : $"Kit guardado: {n} componentes"
                });
            }
            catch (Exception ex)
            {
                // The rollback restores the previous components whenever validation or any insert
                // fails.
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ProductosSDK/kit POST] id={id}", id);
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Product picker: up to 50 live products matched by name or key, optionally leaving out one
    /// ID.
    /// </summary>
    [HttpGet("buscar-componentes")]
    public async Task<IActionResult> BuscarComponentes(string q, long? exclude = null)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // The exclusion applies only to a positive ID; the clause text is chosen in C# while
            // the value travels as parameter @ex.
            var excludeClause = exclude.HasValue && exclude.Value > 0
                ? "AND p.ProductID <> @ex"
                : "";

            // With q empty, the @q = '' test matches every live product; otherwise q is matched as
            // a substring of name or key, sorted by name.
            var sql = $@"
                    SELECT TOP 50
                           p.ProductID, p.ProductKey, p.ProductName, p.Unit, p.CostPrice, p.PriceList
                    FROM orgProduct p WITH(NOLOCK)
                    WHERE (p.DeletedOn IS NULL OR p.DeletedOn < '1900-01-01')
                      AND (@q = '' OR p.ProductName LIKE '%' + @q + '%' OR p.ProductKey LIKE '%' + @q + '%')
                      {excludeClause}
                    ORDER BY p.ProductName";
            // A null q is sent as "", so the empty test above applies.
            var rows = await db.QueryAsync<dynamic>(sql,
                new { q = q ?? "", ex = exclude ?? 0L });
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    // ============================================================================
    // LISTADO, DETALLE, KARDEX, PROVEEDORES, CATEGORIAS
    // ============================================================================

    [HttpGet("listar")]
    public async Task<IActionResult> Listar(int page = 1, int size = 50, string? q = null, string? categoria = null,
        string? tipo = null, bool conStock = false, string? sortBy = null, string? sortDir = null)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Page 3 with size 50 skips 100 rows; page 0 or a negative page gives offset 0.
            var offset = Math.Max(0, (page - 1) * size);
            // The page length is clamped to 10..200, and the response reports this clamped value
            // as size.
            var limit = Math.Clamp(size, 10, 200);

            // Unused filters become empty strings, so WHERE 1=1 lets any combination be appended
            // with AND; only fixed text is concatenated and the values travel as parameters.
            var qClause = string.IsNullOrWhiteSpace(q)
                ? ""
                : "AND (p.ProductName LIKE '%' + @q + '%' OR p.ProductKey LIKE '%' + @q + '%' OR p.BarCode LIKE '%' + @q + '%')";
            var catClause = string.IsNullOrWhiteSpace(categoria) ? "" : "AND p.Category1 = @categoria";
            var tipoClause = string.IsNullOrWhiteSpace(tipo) ? "" : "AND p.ProductTypeName = @tipo";
            // The stock filter sums QtyPresent across depots and keeps nonzero totals, negative
            // totals included.
            var stockClause = conStock
                ? "AND ISNULL((SELECT SUM(QtyPresent) FROM vwLBSProductQtyPresentPerDepot WHERE ProductID = p.ProductID), 0) <> 0"
                : "";

            // Whitelist de columnas ordenables
            var columnasOrden = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
            {
                ["ProductName"] = "p.ProductName",
                ["ProductKey"] = "p.ProductKey",
                ["ProductTypeName"] = "p.ProductTypeName",
                ["Category1"] = "p.Category1",
                ["BarCode"] = "p.BarCode",
                ["Unit"] = "p.Unit",
                ["CostPrice"] = "p.CostPrice",
                ["PriceList"] = "p.PriceList",
                ["TaxTypeName"] = "p.TaxTypeName",
                ["ExistenciaTotal"] = "ExistenciaTotal",
                ["ProductID"] = "p.ProductID"
            };
            // A missing or unknown sortBy falls back to product name, and only whitelisted column
            // expressions reach the SQL text; the lookup ignores case.
            var sortCol = sortBy != null && columnasOrden.ContainsKey(sortBy) ? columnasOrden[sortBy] : "p.ProductName";
            // Anything other than "desc", in any case, sorts ascending.
            var dir = string.Equals(sortDir, "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
            // The CASE term keeps NULLs last in both directions: sortBy "costprice" with sortDir
            // "desc" gives ORDER BY CASE WHEN p.CostPrice IS NULL THEN 1 ELSE 0 END, p.CostPrice
            // DESC.
            var orderBy = $"ORDER BY CASE WHEN {sortCol} IS NULL THEN 1 ELSE 0 END, {sortCol} {dir}";

            // Two statements in one batch: the page of rows, then the total count under the same
            // filters.
            var sql = $@"
                    SELECT p.ProductID, p.ProductKey, p.ProductName, p.ProductTypeName,
                           p.Category1, p.Category2, p.BarCode, p.Unit,
                           p.CostPrice, p.PriceList, p.PricePromo,
                           p.PricePromoValidFrom, p.PricePromoValidUntil,
                           p.CommissionPerc, p.TaxTypeName, p.CustomTaxPerc,
                           p.ClaveProdServ, p.ClaveProdServDescripcion,
                           p.ClaveUnidad, p.ClaveUnidadDescripcion,
                           p.ForSale, p.SaleNegative, p.MainProductPicture,
                           ISNULL((SELECT SUM(QtyPresent) FROM vwLBSProductQtyPresentPerDepot WHERE ProductID = p.ProductID), 0) AS ExistenciaTotal
                    FROM vwLBSProductList p
                    WHERE 1=1 {qClause} {catClause} {tipoClause} {stockClause}
                    {orderBy}
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*)
                    FROM vwLBSProductList p
                    WHERE 1=1 {qClause} {catClause} {tipoClause} {stockClause};";

            // Every filter value is always passed, defaulting to an empty string, and only those
            // named in the SQL text are used.
            using var multi = await db.QueryMultipleAsync(sql,
                new { offset, limit, q = q ?? "", categoria = categoria ?? "", tipo = tipo ?? "" });
            // Results must be read in statement order: the page rows first, then the single count.
            var items = (await multi.ReadAsync<dynamic>()).ToList();
            var total = await multi.ReadSingleAsync<int>();

            // The page is filtered again in memory on the computed ExistenciaTotal; total still
            // comes from the SQL count.
            if (conStock)
                items = items.Where(i => ToDec(i.ExistenciaTotal) != 0m).ToList();

            // page is echoed as requested, while size reports the clamped page length.
            return Ok(new { success = true, total, page, size = limit, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/listar] error");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // The header joins the list view with orgProduct to add columns only the table holds
            // (flags, dimensions, tax and logistics fields); a product missing from either side
            // gives no row.
            var header = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT p.ProductID, p.ProductKey, p.ProductName, p.ProductDescription,
                           p.ProductTypeName, p.Category1, p.Category2, p.Category3, p.Category4,
                           p.BarCode, p.Unit, p.CostPrice, p.PriceList, p.PricePromo,
                           p.PricePromoValidFrom, p.PricePromoValidUntil,
                           p.CommissionPerc, p.TaxTypeID, p.TaxTypeName, p.CustomTaxPerc,
                           p.ClaveProdServ, p.ClaveProdServDescripcion,
                           p.ClaveUnidad, p.ClaveUnidadDescripcion,
                           p.ForSale, p.SaleNegative, p.MainProductPicture,
                           p.QtyMinimum, p.QtyMax,
                           op.AltID, op.ProductIsService, op.UseLot, op.UseSerialNumber, op.UseProductImport, op.ProductIsMatrix,
                           op.ProductWeight, op.ProductWidth, op.ProductHeight, op.ProductLength,
                           op.QtyPerBox, op.BoxesPerPallet, op.WeeksToDeliver, op.ReorderEveryXDays,
                           op.CreatedOn, op.SKUCode, op.GTIN, op.MaterialPeligroso,
                           op.ObjetoImpuesto, op.RackName,
                           op.TaxPerc, op.RetentionTypeID, op.RetentionPerc, op.CustomFee,
                           op.Cuota, op.CuotaIVAsIEPS,
                           op.ProductVolume, op.Packaging, op.UseShipping,
                           op.CveMaterialPeligroso, op.Embalaje, op.DescripEmbalaje,
                           ISNULL((SELECT SUM(QtyPresent) FROM vwLBSProductQtyPresentPerDepot WHERE ProductID = p.ProductID), 0) AS ExistenciaTotal
                    FROM vwLBSProductList p
                    INNER JOIN orgProduct op WITH(NOLOCK) ON op.ProductID = p.ProductID
                    WHERE p.ProductID = @id", new { id });
            // No header row gives 404 before the stock query runs.
            if (header == null)
                return NotFound(new { success = false, message = "Producto no encontrado" });

            // Per-depot stock lines sorted by depot name, read from the same view the header's
            // ExistenciaTotal sums.
            var existencias = (await db.QueryAsync<dynamic>(@"
                    SELECT DepotID, DepotName, QtyPresent
                    FROM vwLBSProductQtyPresentPerDepot
                    WHERE ProductID = @id
                    ORDER BY DepotName", new { id })).ToList();

            return Ok(new { success = true, producto = header, existencias });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/detalle] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("kardex/{id:long}")]
    public async Task<IActionResult> Kardex(long id, int limit = 100)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Same clamp as the lot kardex: 10..500.
            limit = Math.Clamp(limit, 10, 500);
            // Ties on DateTransaction are broken by DocumentID, newest first.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT TOP (@limit)
                           DateTransaction, ModuleName, Folio, DepotName,
                           Quantity, QuantityToBeDelivered, Unit, BaseUnit, QuantityDoc
                    FROM vwLBSProductKardex
                    WHERE ProductID = @id
                    ORDER BY DateTransaction DESC, DocumentID DESC", new { id, limit });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/kardex] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("proveedores/{id:long}")]
    public async Task<IActionResult> Proveedores(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Suppliers for the product with their own product code, unit and cost, sorted by
            // supplier name.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT OfficialName AS Proveedor, RefSupplier AS CodigoProveedor, Unit, CostPrice
                    FROM vwLBSProductSupplierList
                    WHERE ProductID = @id
                    ORDER BY OfficialName", new { id });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/proveedores] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("categorias")]
    public async Task<IActionResult> Categorias()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Distinct, non-empty first-level categories, returned as a bare array of strings.
            var rows = await db.QueryAsync<string>(@"
                    SELECT DISTINCT Category1
                    FROM vwLBSProductList
                    WHERE Category1 IS NOT NULL AND LEN(Category1) > 0
                    ORDER BY Category1");
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    /// <summary>
    /// Returns every matching product ID, with the same q, categoria and tipo filters as Listar but
    /// without its paging.
    /// </summary>
    [HttpGet("ids-filtrados")]
    public async Task<IActionResult> IdsFiltrados(string? q = null, string? categoria = null, string? tipo = null, bool conStock = false)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var qClause = string.IsNullOrWhiteSpace(q)
                ? ""
                : "AND (p.ProductName LIKE '%' + @q + '%' OR p.ProductKey LIKE '%' + @q + '%' OR p.BarCode LIKE '%' + @q + '%')";
            var catClause = string.IsNullOrWhiteSpace(categoria) ? "" : "AND p.Category1 = @categoria";
            var tipoClause = string.IsNullOrWhiteSpace(tipo) ? "" : "AND p.ProductTypeName = @tipo";
            // Stock filtering here uses a grouped join instead of Listar's correlated subquery;
            // both keep products whose depot total is nonzero.
            var stockJoin = conStock
                ? " INNER JOIN (SELECT ProductID, SUM(QtyPresent) AS Stk FROM vwLBSProductQtyPresentPerDepot GROUP BY ProductID HAVING SUM(QtyPresent) <> 0) s ON s.ProductID = p.ProductID"
                : "";

            // Sorted by name, like Listar's default order.
            var sql = $@"
                    SELECT p.ProductID
                    FROM vwLBSProductList p {stockJoin}
                    WHERE 1=1 {qClause} {catClause} {tipoClause}
                    ORDER BY p.ProductName";
            // A null filter is sent as an empty string, as in Listar.
            var ids = await db.QueryAsync<long>(sql,
                new { q = q ?? "", categoria = categoria ?? "", tipo = tipo ?? "" });
            return Ok(new { success = true, ids });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/ids-filtrados] error");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // ============================================================================
    // MASIVO DE CARACTERISTICAS (categorias, flags, claves, segmentos, impuestos base)
    // ============================================================================

    // Whitelist de campos modificables. NO se acepta SQL arbitrario.
    private static readonly System.Collections.Generic.Dictionary<string, string> CamposCaract = new()
    {
        ["Category1"] = "string",
        ["Category2"] = "string",
        ["Category3"] = "string",
        ["Category4"] = "string",
        ["Custom1"] = "string",
        ["Custom2"] = "string",
        ["SegmentoCAT1"] = "string",
        ["SegmentoCAT2"] = "string",
        ["SegmentoPROD"] = "string",
        ["ClaveProdServ"] = "string",
        ["ClaveUnidad"] = "string",
        ["Unit"] = "string",
        ["ObjetoImpuesto"] = "string",
        ["AvailableForSale"] = "bool",
        ["CanSaleNegative"] = "bool",
        ["ProductIsService"] = "bool",
        ["NewProduct"] = "bool",
        ["ProductIsDemo"] = "bool",
        ["UseLot"] = "bool",
        ["UseSerialNumber"] = "bool",
        ["ProductTypeID"] = "int",
        ["CommissionPerc"] = "decimal",
        ["DiscountPerLineNotAllowed"] = "bool",
        ["ApplyGlobalDiscount"] = "bool",
        ["ApplyCustomerDiscount"] = "bool"
    };

    /// <summary>
    /// Lists the CamposCaract whitelist with its type tags, which are the only field names the bulk
    /// endpoints accept.
    /// </summary>
    [HttpGet("masivo-caracteristicas/campos-disponibles")]
    public IActionResult MasivoCaractCampos()
    {
        return Ok(CamposCaract.Select(kv => new { campo = kv.Key, tipo = kv.Value }));
    }

    [HttpPost("masivo-caracteristicas/preview")]
    public async Task<IActionResult> MasivoCaractPreview([FromBody] MasivoCaractReq req)
    {
        try
        {
            // BuildSetCambios throws on any field outside the whitelist, which the catch turns
            // into 400; an empty SET means no usable change was sent.
            var (setSql, args) = BuildSetCambios(req);
            if (string.IsNullOrEmpty(setSql))
                return BadRequest(new { success = false, message = "Debes incluir al menos 1 cambio" });

            using var db = new SqlConnection(_connectionString);
            // Same filter builder as the price bulk edit, so both features select products the
            // same way.
            var (whereSql, whereArgs) = BuildWhereMasivo(req.Filtro);
            var allParams = new DynamicParameters();
            foreach (var p in args.ParameterNames)
                allParams.Add(p, args.Get<object>(p));
            allParams.AddDynamicParams(whereArgs);

            // The count is the number of products the execute call would update with the same
            // request.
            var total = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM orgProduct WHERE " + whereSql, whereArgs);

            // Requested fields are added to the preview SELECT so current values can be compared
            // with the new ones: changes to Category1 and UseLot select ProductID, ProductKey,
            // ProductName, Category1, UseLot.
            var camposDisplay = string.Join(", ",
                req.Cambios.Where(c => CamposCaract.ContainsKey(c.Campo)).Select(c => c.Campo));
            // LimitePreview is clamped to 1..100 before it becomes the TOP value.
            var items = await db.QueryAsync<dynamic>($@"
                    SELECT TOP (@limit) ProductID, ProductKey, ProductName{(string.IsNullOrEmpty(camposDisplay) ? "" : ", " + camposDisplay)}
                    FROM orgProduct
                    WHERE {whereSql}
                    ORDER BY ProductID",
                MergeArgs(whereArgs, new { limit = Math.Clamp(req.LimitePreview, 1, 100) }));

            return Ok(new
            {
                success = true,
                count = total,
                cambiosAplicados = req.Cambios.Count,
                cambios = req.Cambios,
                items
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/masivo-caracteristicas/preview]");
            // Errors, rejected fields included, come back as 400 with the message.
            return BadRequest(new { success = false, message = ex.Message });
        }
    }

    [HttpPost("masivo-caracteristicas/ejecutar")]
    public async Task<IActionResult> MasivoCaractEjecutar([FromBody] MasivoCaractReq req)
    {
        try
        {
            // The SET list is built and validated before any connection opens.
            var (setSql, args) = BuildSetCambios(req);
            if (string.IsNullOrEmpty(setSql))
                return BadRequest(new { success = false, message = "Sin cambios" });

            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = await db.BeginTransactionAsync();
            try
            {
                var (whereSql, whereArgs) = BuildWhereMasivo(req.Filtro);
                // SET values (v0, v1 and so on) and filter values (categoria, tipo) are merged
                // into one parameter set; their names never collide.
                var allParams = new DynamicParameters();
                foreach (var p in args.ParameterNames)
                    allParams.Add(p, args.Get<object>(p));
                allParams.AddDynamicParams(whereArgs);

                // Example: Category1 "Ropa" and UseLot "si" with a category filter and
                // SoloDisponibles left at its default give UPDATE orgProduct SET Category1 = @v0,
                // UseLot = @v1 WHERE the not-deleted test AND AvailableForSale = 1 AND Category1 =
                // @categoria.
                var sql = "UPDATE orgProduct SET " + setSql + " WHERE " + whereSql;
                var afectados = await db.ExecuteAsync(sql, allParams, transaction: tx);

                await tx.CommitAsync();
                // Bulk updates are logged at warning level with the affected row count and the
                // number of changes.
                _logger.LogWarning("[MasivoCaract] {n} filas / cambios={c}", afectados, req.Cambios.Count);
                return Ok(new { success = true, message = $"Actualizados {afectados} productos", afectados });
            }
            catch (Exception ex)
            {
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ProductosSDK/masivo-caracteristicas/ejecutar]");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            // Reached when opening the connection or starting the transaction fails, answered as
            // 400.
            return BadRequest(new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Turns the requested changes into a SET list with numbered parameters.
    /// </summary>
    private static (string setSql, DynamicParameters args) BuildSetCambios(MasivoCaractReq req)
    {
        var sets = new List<string>();
        var args = new DynamicParameters();
        var i = 0;
        // A null Cambios list yields an empty SET, which both callers reject with 400.
        foreach (var c in req.Cambios ?? new List<CaractCambio>())
        {
            // A blank field name is skipped without using up a parameter number.
            if (string.IsNullOrWhiteSpace(c.Campo)) continue;
            // The lookup uses the dictionary's default comparer, which is case-sensitive:
            // "Category1" is accepted, "category1" is rejected, and one bad field fails the whole
            // request.
            if (!CamposCaract.TryGetValue(c.Campo, out var tipo))
                throw new ArgumentException("Campo no permitido: " + c.Campo);

            // Parameters are named v0, v1 and so on, in the order of the accepted changes.
            var pname = "v" + i;
            object? val = ParseValor(c.ValorTexto, tipo);
            // The field name enters the SQL text only after the whitelist lookup; the value always
            // travels as a parameter.
            sets.Add($"{c.Campo} = @{pname}");
            args.Add(pname, val);
            i++;
        }
        return (string.Join(", ", sets), args);
    }

    /// <summary>
    /// Converts text according to the type tag and never throws.
    /// </summary>
    private static object? ParseValor(string? texto, string tipo)
    {
        texto ??= "";
        // Examples: bool "Sí" gives true, " si" (untrimmed), "no" or "" give false, and
        // "verdadero", which GetBool accepts, is false here; int "7" gives 7 and "abc" gives 0;
        // decimal "12.5" parses with the invariant culture; strings are stored as sent, ""
        // included.
        return tipo switch
        {
            "string" => texto,
            "bool" => texto.ToLowerInvariant() is "true" or "1" or "si" or "sí" or "yes",
            "int" => int.TryParse(texto, out var iv) ? iv : 0,
            "decimal" => decimal.TryParse(texto, System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, out var dv) ? dv : 0m,
            _ => texto
        };
    }

    /// <summary>
    /// Combines the filter parameters with extra values such as limit or valor into one
    /// DynamicParameters.
    /// </summary>
    private static DynamicParameters MergeArgs(object whereArgs, object extra)
    {
        var merged = new DynamicParameters();
        merged.AddDynamicParams(whereArgs);
        merged.AddDynamicParams(extra);
        return merged;
    }

    // ============================================================================
    // MASIVO DE PRECIOS — ajustar PriceList/PricePromo/CostPrice por categoria/tipo
    // ============================================================================
    [HttpPost("masivo-precios/preview")]
    public async Task<IActionResult> MasivoPreciosPreview([FromBody] MasivoPreciosReq req)
    {
        try
        {
            // Validation runs first; its ArgumentException reaches the catch and becomes 400.
            ValidarMasivo(req);
            using var db = new SqlConnection(_connectionString);

            var (whereSql, args) = BuildWhereMasivo(req.Filtro);
            // The same expression computes NuevoValor here and is written by the execute endpoint,
            // so the preview shows what would be stored, within the decimal(18,4) conversion.
            var precioNuevo = BuildExprNuevoPrecio(req);
            // BuildExprNuevoPrecio has already rejected an invalid field; campo is kept for the
            // response.
            var campo = ValidarCampo(req.Campo);

            // The count carries no row limit, unlike the preview list below.
            var total = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM orgProduct WHERE " + whereSql, args);

            // The parameters are passed explicitly here rather than through MergeArgs; they must
            // include valor because the expression can reference @valor.
            var items = await db.QueryAsync<dynamic>($@"
                    SELECT TOP (@limit) ProductID, ProductKey, ProductName,
                           CostPrice, PriceList, PricePromo,
                           CONVERT(decimal(18,4), {precioNuevo}) AS NuevoValor
                    FROM orgProduct
                    WHERE {whereSql}
                    ORDER BY ProductID",
                new { limit = Math.Clamp(req.LimitePreview, 1, 100), categoria = req.Filtro.Categoria ?? "", tipo = req.Filtro.Tipo ?? "", valor = req.Valor });

            return Ok(new
            {
                success = true,
                count = total,
                campo,
                operacion = req.Operacion,
                valor = req.Valor,
                items
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/masivo-precios/preview]");
            return BadRequest(new { success = false, message = ex.Message });
        }
    }

    [HttpPost("masivo-precios/ejecutar")]
    public async Task<IActionResult> MasivoPreciosEjecutar([FromBody] MasivoPreciosReq req)
    {
        try
        {
            ValidarMasivo(req);
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = await db.BeginTransactionAsync();
            try
            {
                var (whereSql, args) = BuildWhereMasivo(req.Filtro);
                var precioNuevo = BuildExprNuevoPrecio(req);
                var campo = ValidarCampo(req.Campo);

                // Example: Campo PriceList, Operacion porcentaje and Valor 10 give SET PriceList =
                // PriceList * (1 + (@valor / 100.0)), raising 200.00 to 220.00.
                var sql = $@"
                        UPDATE orgProduct
                        SET {campo} = {precioNuevo}
                        WHERE {whereSql}";
                // valor is merged into the filter parameters so the expression can read @valor.
                var afectados = await db.ExecuteAsync(sql, MergeArgs(args, new { valor = req.Valor }), transaction: tx);

                await tx.CommitAsync();
                // Bulk price changes are logged at warning level with field, operation, value and
                // affected rows.
                _logger.LogWarning("[MasivoPrecios] Campo={campo} Op={op} Valor={val} → {n} filas",
                    campo, req.Operacion, req.Valor, afectados);
                return Ok(new
                {
                    success = true,
                    message = $"Actualizados {afectados} productos",
                    afectados
                });
            }
            catch (Exception ex)
            {
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ProductosSDK/masivo-precios/ejecutar] rollback");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            return BadRequest(new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Rejects a null body, a missing filter and unknown operations; operation names compare
    /// case-insensitively.
    /// </summary>
    private static void ValidarMasivo(MasivoPreciosReq req)
    {
        if (req == null) throw new ArgumentException("Body vacío");
        if (req.Filtro == null) throw new ArgumentException("Filtro requerido");
        var op = (req.Operacion ?? "").ToLowerInvariant();
        if (op != "porcentaje" && op != "fijo" && op != "margen_costo"
            && op != "copiar_promo" && op != "copiar_precio")
            throw new ArgumentException("Operación no soportada: " + req.Operacion);
        // Percentage operations accept -100..1000: -100 sets the price to 0 and 1000 makes it
        // eleven times its base.
        if (op == "porcentaje" || op == "margen_costo")
        {
            if (req.Valor < -100 || req.Valor > 1000)
                throw new ArgumentException("Porcentaje fuera de rango (-100 .. 1000)");
        }
        // Fixed values must not be negative; the copy operations ignore Valor.
        if (op == "fijo" && req.Valor < 0)
            throw new ArgumentException("Valor fijo no puede ser negativo");
    }

    /// <summary>
    /// The name is trimmed and compared case-sensitively, so "pricelist" is rejected.
    /// </summary>
    private static string ValidarCampo(string campo) => (campo ?? "").Trim() switch
    {
        "PriceList" => "PriceList",
        "PricePromo" => "PricePromo",
        "CostPrice" => "CostPrice",
        _ => throw new ArgumentException("Campo no permitido (usar PriceList/PricePromo/CostPrice)")
    };

    /// <summary>
    /// Construye la expresión SQL que calcula el NUEVO valor del campo a partir del existente.
    /// El parámetro @valor se inyecta como decimal.
    /// </summary>
    private static string BuildExprNuevoPrecio(MasivoPreciosReq req)
    {
        var campo = ValidarCampo(req.Campo);
        // Example: margen_costo 25 with CostPrice 80 writes 100 to whichever field is chosen;
        // copiar_promo uses PricePromo unless it is 0 or NULL, then PriceList; copiar_precio
        // copies PriceList; fijo writes Valor itself.
        return (req.Operacion.ToLowerInvariant()) switch
        {
            "porcentaje" => $"{campo} * (1 + (@valor / 100.0))",
            "fijo" => "@valor",
            "margen_costo" => $"CostPrice * (1 + (@valor / 100.0))",
            "copiar_promo" => "ISNULL(NULLIF(PricePromo, 0), PriceList)",
            "copiar_precio" => "PriceList",
            _ => throw new ArgumentException("Operación no soportada")
        };
    }

    /// <summary>
    /// Construye el WHERE segun filtros. Incluye categoria/tipo/IDs.
    /// Siempre excluye productos soft-deleted (DeletedOn desde 1900-01-01).
    /// </summary>
    private static (string whereSql, object parameters) BuildWhereMasivo(MasivoPreciosFiltro f)
    {
        // Clauses are joined with AND, and the first one always excludes soft-deleted rows.
        var clauses = new List<string>();
        clauses.Add("(DeletedOn IS NULL OR DeletedOn < '1900-01-01')");
        // SoloDisponibles defaults to true in the DTO, so this clause applies unless the caller
        // sends false.
        if (f.SoloDisponibles) clauses.Add("AvailableForSale = 1");
        if (!string.IsNullOrWhiteSpace(f.Categoria)) clauses.Add("Category1 = @categoria");
        if (!string.IsNullOrWhiteSpace(f.Tipo))
        {
            // servicio and producto are matched case-insensitively; any other text adds 1=1 and
            // does not filter.
            clauses.Add(f.Tipo.Trim().ToLowerInvariant() switch
            {
                "servicio" => "ProductTypeID = 2",
                "producto" => "ProductTypeID = 1",
                _ => "1=1"
            });
        }
        if (f.IDs != null && f.IDs.Count > 0)
        {
            // IDs are written into the SQL as numbers after dropping non-positive ones: 12, 0 and
            // 40 give ProductID IN (12,40); if none remain, no ID clause is added and the other
            // filters alone decide.
            var ids = string.Join(",", f.IDs.Where(i => i > 0));
            if (!string.IsNullOrEmpty(ids))
                clauses.Add("ProductID IN (" + ids + ")");
        }
        var whereSql = string.Join(" AND ", clauses);
        // categoria and tipo are always returned as parameters; tipo never appears in the SQL
        // because the type filter is written as a literal.
        return (whereSql, new { categoria = f.Categoria ?? "", tipo = f.Tipo ?? "" });
    }

    // ============================================================================
    // MATRIX (activos) — variantes predefinidas (talla, color) en engMatrix
    // ============================================================================

    [HttpGet("matrix-catalogos")]
    public async Task<IActionResult> MatrixCatalogos()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Live matrix definitions, sorted by name.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT MatrixID, MatrixKey, MatrixName
                    FROM engMatrix
                    WHERE DeletedOn IS NULL OR DeletedOn < '1900-01-01'
                    ORDER BY MatrixName");
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    [HttpGet("matrix-items/{matrixId:long}")]
    public async Task<IActionResult> MatrixItems(long matrixId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Items of one matrix sorted by OrderNbr, then key.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT MatrixItemID, MatrixKey, OrderNbr
                    FROM engMatrixItem
                    WHERE MatrixID = @matrixId
                    ORDER BY OrderNbr, MatrixKey", new { matrixId });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpPost("matrix-config/{id:long}")]
    public async Task<IActionResult> ConfigurarMatrix(long id, [FromBody] MatrixConfigReq req)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // When ProductIsMatrix is false, both criteria are reset to 0 whatever the request
            // sent.
            var rows = await db.ExecuteAsync(@"
                    UPDATE orgProduct
                    SET ProductIsMatrix = @im,
                        MatrixCriteria1 = @c1,
                        MatrixCriteria2 = @c2
                    WHERE ProductID = @id",
                new
                {
                    id,
                    im = req.ProductIsMatrix,
                    c1 = req.ProductIsMatrix ? req.MatrixCriteria1 : 0L,
                    c2 = req.ProductIsMatrix ? req.MatrixCriteria2 : 0L
                });
            // No matching ProductID gives 404.
            if (rows == 0)
                return NotFound(new { success = false, message = "Producto no encontrado" });

            return Ok(new { success = true, message = req.ProductIsMatrix
                ? "Producto configurado como matriz padre"
                : "Producto ya no es matriz" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/matrix-config] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("matrix-variantes/{id:long}")]
    public async Task<IActionResult> MatrixVariantes(long id)
    {
        try
        {
            // padre is null for an unknown ID, and the endpoint still answers 200; the two
            // criteria names are looked up in engMatrix by the stored criteria IDs.
            using var db = new SqlConnection(_connectionString);
            // Datos del padre
            var padre = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT ProductIsMatrix, MatrixCriteria1, MatrixCriteria2,
                           (SELECT MatrixName FROM engMatrix WHERE MatrixID = orgProduct.MatrixCriteria1) AS Criteria1Name,
                           (SELECT MatrixName FROM engMatrix WHERE MatrixID = orgProduct.MatrixCriteria2) AS Criteria2Name
                    FROM orgProduct WHERE ProductID = @id", new { id });

            // Variantes hijas
            var variantes = await db.QueryAsync<dynamic>(@"
                    SELECT p.ProductID, p.ProductKey, p.ProductName, p.PriceList, p.CostPrice,
                           p.AvailableForSale,
                           p.MatrixID1, p.MatrixID2,
                           (SELECT MatrixKey FROM engMatrixItem WHERE MatrixItemID = p.MatrixID1) AS Valor1,
                           (SELECT MatrixKey FROM engMatrixItem WHERE MatrixItemID = p.MatrixID2) AS Valor2,
                           ISNULL((SELECT SUM(QtyPresent) FROM vwLBSProductQtyPresentPerDepot WHERE ProductID = p.ProductID), 0) AS Stock
                    FROM orgProduct p WITH(NOLOCK)
                    WHERE p.MatrixParentProductID = @id
                      AND (p.DeletedOn IS NULL OR p.DeletedOn < '1900-01-01')
                    ORDER BY p.MatrixID1, p.MatrixID2", new { id });

            // Variants are live products whose MatrixParentProductID is this product; Valor1 and
            // Valor2 turn MatrixID1 and MatrixID2 into item keys, and Stock sums every depot.
            return Ok(new { success = true, padre, variantes });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // =============================================================
    //  PESTAÑA · PRECIOS
    // =============================================================
    [HttpPost("precio-general/{id:long}")]
    public async Task<IActionResult> ActualizarPrecioGeneral(long id, [FromBody] PrecioGeneralReq req)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Blank or unparseable dates become NULL, clearing that end of the promo window
            // instead of failing the request.
            DateTime? validFrom = TryDate(req.ValidFrom);
            DateTime? validUntil = TryDate(req.ValidUntil);

            // All four price fields are written together; numbers omitted from the JSON bind as 0.
            var rows = await db.ExecuteAsync(@"
                    UPDATE orgProduct
                    SET PriceList = @price,
                        PricePromo = @promo,
                        PricePromoValidFrom = @from,
                        PricePromoValidUntil = @until
                    WHERE ProductID = @id",
                new { id, price = req.PriceList, promo = req.PricePromo, from = validFrom, until = validUntil });
            // No matching ProductID gives 404.
            if (rows == 0)
                return NotFound(new { success = false, message = "Producto no encontrado" });

            return Ok(new { success = true, message = "Precio actualizado" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/precio-general] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("precios-volumen/{id:long}")]
    public async Task<IActionResult> GetPreciosVolumen(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Tiers sorted by their upper quantity bound.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT ID, VolumeUntil, Price, CostPerc, SalePricePercent
                    FROM orgProductPriceVolume
                    WHERE ProductID = @id
                    ORDER BY VolumeUntil", new { id });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpPost("precios-volumen/{id:long}")]
    public async Task<IActionResult> GuardarPreciosVolumen(long id, [FromBody] List<EscalaVolumenItem> escalas)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = await db.BeginTransactionAsync();
            try
            {
                // Replace-all save: existing tiers are deleted first, so a null or empty list
                // leaves the product with none.
                await db.ExecuteAsync("DELETE FROM orgProductPriceVolume WHERE ProductID = @id",
                    new { id }, transaction: tx);
                if (escalas != null && escalas.Count > 0)
                {
                    foreach (var e in escalas)
                    {
                        // Tiers are inserted in the order sent; the GET endpoint sorts them by
                        // VolumeUntil.
                        await db.ExecuteAsync(@"
                                INSERT INTO orgProductPriceVolume (ProductID, VolumeUntil, Price, CostPerc, SalePricePercent)
                                VALUES (@id, @vu, @price, @cp, @spp)",
                            new { id, vu = e.VolumeUntil, price = e.Price, cp = e.CostPerc, spp = e.SalePricePercent }, transaction: tx);
                    }
                }
                await tx.CommitAsync();
                return Ok(new { success = true, message = $"Escalas guardadas: {escalas?.Count ?? 0}" });
            }
            catch (Exception ex)
            {
                await tx.RollbackAsync();
                _logger.LogError(ex, "[ProductosSDK/precios-volumen POST] id={id}", id);
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("customer-types")]
    public async Task<IActionResult> CustomerTypes()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Live customer types, sorted by name.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT CustomerTypeID, CustomerTypeName
                    FROM orgCustomerType
                    WHERE DeletedOn IS NULL OR DeletedOn < '1900-01-01'
                    ORDER BY CustomerTypeName");
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    [HttpGet("precios-tipo-cliente/{id:long}")]
    public async Task<IActionResult> GetPreciosTipoCliente(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // The INNER JOIN returns only the customer types that have a price for this product.
            var rows = await db.QueryAsync<dynamic>(@"
                    SELECT t.CustomerTypeID, t.CustomerTypeName, p.SalePrice,
                           p.SalePriceCostPercent, p.SalePricePercent
                    FROM orgProductCustomerTypeSalePrice p
                    INNER JOIN orgCustomerType t ON t.CustomerTypeID = p.CustomerTypeID
                    WHERE p.ProductID = @id
                    ORDER BY t.CustomerTypeName", new { id });
            return Ok(new { success = true, items = rows });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpPost("precios-tipo-cliente/{id:long}")]
    public async Task<IActionResult> GuardarPrecioTipoCliente(long id, [FromBody] PrecioTipoClienteReq req)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Upsert keyed by product and customer type: updates the existing row or inserts a new
            // one in a single batch.
            await db.ExecuteAsync(@"
                    IF EXISTS (SELECT 1 FROM orgProductCustomerTypeSalePrice WHERE ProductID = @id AND CustomerTypeID = @ct)
                        UPDATE orgProductCustomerTypeSalePrice
                        SET SalePrice = @sp, SalePriceCostPercent = @cp, SalePricePercent = @pct
                        WHERE ProductID = @id AND CustomerTypeID = @ct
                    ELSE
                        INSERT INTO orgProductCustomerTypeSalePrice (ProductID, CustomerTypeID, SalePrice, SalePriceCostPercent, SalePricePercent)
                        VALUES (@id, @ct, @sp, @cp, @pct)",
                new
                {
                    id,
                    ct = req.CustomerTypeID,
                    sp = req.SalePrice,
                    cp = req.SalePriceCostPercent,
                    pct = req.SalePricePercent
                });
            return Ok(new { success = true, message = "Precio por tipo de cliente guardado" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/precios-tipo-cliente POST] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpDelete("precios-tipo-cliente/{id:long}/{customerTypeId:long}")]
    public async Task<IActionResult> EliminarPrecioTipoCliente(long id, long customerTypeId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Deleting a pair that does not exist still answers 200, with deleted 0.
            var rows = await db.ExecuteAsync(@"
                    DELETE FROM orgProductCustomerTypeSalePrice
                    WHERE ProductID = @id AND CustomerTypeID = @ct",
                new { id, ct = customerTypeId });
            return Ok(new { success = true, deleted = rows });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // USOS · donde se usa el producto en documentos
    [HttpGet("usos/{id:long}")]
    public async Task<IActionResult> Usos(long id, int limit = 100)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // limit is clamped to 10..1000.
            limit = Math.Clamp(limit, 10, 1000);

            // Joins a BusinessEntity (cliente/proveedor) y limitar a N
            var sql = @"
                    SELECT TOP (@limit)
                        d.DocumentID,
                        d.DocumentTypeID,
                        d.ModuleID,
                        d.FolioPrefix,
                        d.Folio,
                        d.DateDocument,
                        d.BusinessEntityID,
                        ISNULL(be.OfficialName, '') AS ClienteName,
                        di.DocumentItemID,
                        di.Quantity,
                        di.UnitPrice,
                        di.Total AS LineTotal,
                        d.Total AS DocTotal,
                        d.CancelledOn,
                        d.DeletedOn,
                        CASE
                            WHEN ISNULL(d.DeletedOn, '1900-01-01') > '1901-01-01' THEN 'BORRADO'
                            WHEN ISNULL(d.CancelledOn, '1900-01-01') > '1901-01-01' THEN 'CANCELADO'
                            ELSE 'VIVO'
                        END AS Status
                    FROM docDocumentItem di WITH(NOLOCK)
                    INNER JOIN docDocument d WITH(NOLOCK) ON d.DocumentID = di.DocumentID
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = d.BusinessEntityID
                    WHERE di.ProductID = @id
                    ORDER BY d.DateDocument DESC, d.DocumentID DESC";

            // Status marks a date after the year-1901 cutoff as set, and deletion is tested first,
            // so a document both deleted and cancelled counts as BORRADO.
            var rows = (await db.QueryAsync<dynamic>(sql, new { id, limit })).ToList();

            // Mini resumen por estado
            int vivos = rows.Count(r => (r.Status as string) == "VIVO");
            // The per-status counts cover only the returned rows, so when there are more lines
            // than limit they describe the newest ones.
            int cancelados = rows.Count(r => (r.Status as string) == "CANCELADO");
            int borrados = rows.Count(r => (r.Status as string) == "BORRADO");

            return Ok(new
            {
                success = true,
                productId = id,
                total = rows.Count,
                vivos, cancelados, borrados,
                items = rows
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[ProductosSDK/usos] id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // Carried from the module's copy (Modulos/Inventarios/Controllers/ProductosSDKController.ListaExistencias.cs).
    [HttpGet("{id:long}/bitacora")]
    public async Task<IActionResult> Bitacora(long id, [FromQuery] int limit = 50)
    {
        try
        {
            // limit is clamped to 1..500 and applied with Take after BitacoraAsync returns; a null
            // result is treated as empty.
            limit = Math.Clamp(limit, 1, 500);
            var items = await EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosConsultasDatos.BitacoraAsync(_connectionString, id);
            return Ok(new { ok = true, items = (items ?? Enumerable.Empty<object>()).Take(limit) });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo bitacora producto SDK {Id}", id);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al consultar la bitacora del producto." });
        }
    }

    // Carried from the module's copy (Modulos/Inventarios/Controllers/ProductosSDKController.MasivoCaractAplicar.cs).
    [HttpPost("masivo-caract/undo/{idLote:int}")]
    public async Task<IActionResult> UndoMasivoCaractAsync(int idLote)
    {
        // Non-positive lot IDs are rejected before any database work.
        if (idLote <= 0) return BadRequest(new { ok = false, error = "IdLote inválido." });

        try
        {
            // The caller's identity name, or "desconocido" when there is none, is passed as the
            // user behind the undo.
            var usuario = User.Identity?.Name ?? "desconocido";
            // The predicate hands the same CamposCaract whitelist to the undo routine, which
            // returns a result code plus the restored and total counts.
            var (resultado, restaurados, total) = await EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosMasivosDatos.DeshacerCaractAsync(
                _connectionString, idLote, usuario, campo => CamposCaract.ContainsKey(campo));

            // Ocupado, YaDeshecho and CampoNoReconocido answer 409 and NoEncontrado 404; any other
            // result continues as a success.
            if (resultado == SynoBex.Modulos.Inventarios.Modelos.ResultadoDeshacer.Ocupado)
                return StatusCode(StatusCodes.Status409Conflict, new { ok = false, error = "Hay un cambio masivo en curso; intenta de nuevo en unos momentos." });
            if (resultado == SynoBex.Modulos.Inventarios.Modelos.ResultadoDeshacer.NoEncontrado)
                return NotFound(new { ok = false, error = "El lote no existe." });
            if (resultado == SynoBex.Modulos.Inventarios.Modelos.ResultadoDeshacer.YaDeshecho)
                return StatusCode(StatusCodes.Status409Conflict, new { ok = false, error = "El lote ya fue deshecho." });
            if (resultado == SynoBex.Modulos.Inventarios.Modelos.ResultadoDeshacer.CampoNoReconocido)
                return StatusCode(StatusCodes.Status409Conflict, new { ok = false, error = "El lote contiene campos no reconocidos y no se deshizo (no se modifico informacion)." });

            _logger.LogInformation(
                "Lote {IdLote} de características deshecho por {Usuario}: {Restaurados} de {Total} productos restaurados",
                idLote, usuario, restaurados, total);
            // Products not restored are reported as omitted: total 40 with 37 restored gives
            // omitidos 3 and the longer message, and Math.Max keeps the figure from going
            // negative.
            var omitidos = Math.Max(0, total - restaurados);
            var mensaje = omitidos <= 0
                ? $"Se restauraron {restaurados} productos."
                : $"Se restauraron {restaurados} productos; {omitidos} se omitieron porque cambiaron después del lote.";
            return Ok(new { ok = true, restaurados, omitidos, mensaje });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al deshacer el lote {IdLote}", idLote);
            // The response carries a generic message; the details go only to the log.
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error interno." });
        }
    }

    // ============================================================================
    // DTOs
    // ============================================================================

    public class EliminarMasivoReq
    {
        /// <summary>
        /// Defaults to an empty array, so a body without Ids reaches the empty-list check with
        /// length 0 rather than null.
        /// </summary>
        public long[] Ids { get; set; } = new long[0];
    }

    public class GeneralReq
    {
        public string? ProductName { get; set; }
        public string? ProductKey { get; set; }
        public string? ProductDescription { get; set; }
        public string? BarCode { get; set; }
        public string? Category1 { get; set; }
        public string? Category2 { get; set; }
        public string? Category3 { get; set; }
        public string? Category4 { get; set; }
        public bool ProductIsService { get; set; }
        public bool CanSaleNegative { get; set; }
        public string? ClaveProdServ { get; set; }
        public string? ClaveUnidad { get; set; }
        public string? Unit { get; set; }
        public string? SKUCode { get; set; }
        public string? GTIN { get; set; }
        /// <summary>
        /// ProductTypeID defaults to 1 and AvailableForSale to true when the JSON omits them.
        /// </summary>
        public long ProductTypeID { get; set; } = 1L;
        public bool AvailableForSale { get; set; } = true;
    }

    // ImportRow, ImportRowResult and ImportEjecutarReq stand in Modulos/Inventarios/Modelos/ImportSqlRow.cs (the fuller copies).

    public class ImpuestoBaseReq
    {
        /// <summary>
        /// TaxTypeID and RetentionTypeID use the same ID columns that the tax-type and
        /// retention-type catalog endpoints return.
        /// </summary>
        public long TaxTypeID { get; set; }
        public decimal TaxPerc { get; set; }
        public decimal CustomTaxPerc { get; set; }
        public decimal CustomFee { get; set; }
        public long RetentionTypeID { get; set; }
        public decimal RetentionPerc { get; set; }
        public string? ObjetoImpuesto { get; set; }
        public decimal Cuota { get; set; }
        public bool CuotaIVAsIEPS { get; set; }
    }

    public class ImpuestoExtraItem
    {
        public decimal Perc { get; set; }
        /// <summary>
        /// Codigo defaults to "", and blank codes are skipped on save; Perc is stored as sent.
        /// </summary>
        public string Codigo { get; set; } = "";
    }

    public class ImpuestosAdicionalesReq
    {
        /// <summary>
        /// A null list clears that kind, because the save deletes before inserting.
        /// </summary>
        public List<ImpuestoExtraItem>? Impuestos { get; set; }
        public List<ImpuestoExtraItem>? Retenciones { get; set; }
    }

    public class FlagsInventarioReq
    {
        /// <summary>
        /// Flags omitted from the JSON bind as false and are written as false.
        /// </summary>
        public bool UseLot { get; set; }
        public bool UseSerialNumber { get; set; }
        public bool UseProductImport { get; set; }
    }

    public class ComponenteKitItem
    {
        /// <summary>
        /// Must differ from the kit's own ID; Quantity times UnitPrice becomes the stored Total.
        /// </summary>
        public long ComponentProductID { get; set; }
        public decimal Quantity { get; set; }
        public string? Description { get; set; }
        public decimal UnitPrice { get; set; }
        public string? ProductKey { get; set; }
        public string? Unit { get; set; }
    }

    public class LogisticaReq
    {
        /// <summary>
        /// The field names match logistics columns that Detalle returns.
        /// </summary>
        public decimal ProductWeight { get; set; }
        public decimal ProductWidth { get; set; }
        public decimal ProductHeight { get; set; }
        public decimal ProductLength { get; set; }
        public decimal ProductVolume { get; set; }
        public long Packaging { get; set; }
        public long QtyPerBox { get; set; }
        public long BoxesPerPallet { get; set; }
        public bool UseShipping { get; set; }
        public decimal WeeksToDeliver { get; set; }
        public int ReorderEveryXDays { get; set; }
        public decimal QtyMinimum { get; set; }
        public decimal QtyMax { get; set; }
        public string? MaterialPeligroso { get; set; }
        public string? CveMaterialPeligroso { get; set; }
        public string? Embalaje { get; set; }
        public string? DescripEmbalaje { get; set; }
    }

    public class CaractCambio
    {
        /// <summary>
        /// Converted by ParseValor according to the field's type tag; null becomes "" first.
        /// </summary>
        public string? ValorTexto { get; set; }
        /// <summary>
        /// Must equal a CamposCaract key exactly, case included.
        /// </summary>
        public string Campo { get; set; } = "";
    }

    public class MasivoPreciosFiltro
    {
        public string? Categoria { get; set; }
        public string? Tipo { get; set; }
        /// <summary>
        /// Only positive IDs are used; a null, empty or all non-positive list adds no ID
        /// restriction.
        /// </summary>
        public List<long>? IDs { get; set; }
        /// <summary>
        /// Defaults to true, so bulk edits touch only products available for sale unless the client
        /// sends false.
        /// </summary>
        public bool SoloDisponibles { get; set; } = true;
    }

    public class MatrixConfigReq
    {
        public bool ProductIsMatrix { get; set; }
        /// <summary>
        /// Both criteria are engMatrix IDs and are stored only while ProductIsMatrix is true.
        /// </summary>
        public long MatrixCriteria1 { get; set; }
        public long MatrixCriteria2 { get; set; }
    }

    public class PrecioGeneralReq
    {
        public decimal PriceList { get; set; }
        public decimal PricePromo { get; set; }
        /// <summary>
        /// Parsed by TryDate; blank or unparseable text clears the date.
        /// </summary>
        public string? ValidFrom { get; set; }
        public string? ValidUntil { get; set; }
    }

    public class EscalaVolumenItem
    {
        /// <summary>
        /// Upper quantity bound of the tier; tiers are listed by ascending VolumeUntil.
        /// </summary>
        public long VolumeUntil { get; set; }
        public decimal Price { get; set; }
        public decimal CostPerc { get; set; }
        public decimal SalePricePercent { get; set; }
    }

    public class PrecioTipoClienteReq
    {
        /// <summary>
        /// Together with the product ID, the key that GuardarPrecioTipoCliente uses to decide
        /// between update and insert.
        /// </summary>
        public long CustomerTypeID { get; set; }
        public decimal SalePrice { get; set; }
        public decimal SalePriceCostPercent { get; set; }
        public decimal SalePricePercent { get; set; }
    }
}
