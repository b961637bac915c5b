/*
 * Serves the product-catalog JSON endpoints of a partial ASP.NET Core controller, opening a new
 * SqlConnection per request and querying with Dapper. Every query is scoped by the company id
 * stored in session under SDKValueTable, and the stock reads also narrow to the user's authorized
 * warehouses, which ScopeDepotsAsync resolves before any SQL runs. Writes validate first and touch
 * the database second: kit component lists pass ValidarComponentesKit before a transaction
 * replaces them, logistics updates check ownership first, and bulk characteristic edits go through
 * ValidarMasivoCaract, a canonical JSON form for confirmation, and BuildSetCambios, which turns
 * requested fields into SET clauses and typed parameters through ParseValor.
 */
using System.Security.Cryptography;
using EnlaceComercialPro.Filters;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        // Valida el JSON recibido ANTES de tocar la BD: prohíbe el componente = producto
        // padre, componentes duplicados, cantidades <= 0, precio/cantidad negativos y
        // bombas (precios > 5000 o cantidades > 999 son típicamente errores).
        private static string ValidarComponentesKit(long id, List<ComponenteKitItem> componentes)
        {
            // Null entries are rejected first because every later check dereferences each item.
            // The checks return the first failing message, and null means the whole list passed.
            if (componentes.Any(c => c == null))
                return "Componente nulo en la lista.";

            // Rejects a component whose id equals the route id of the kit being saved, for example
            // saving kit 15 with a component 15.
            foreach (var c in componentes)
            {
                if (c.ComponentProductID == id)
                    return "Un producto no puede ser componente de sí mismo.";
            }

            // Duplicates are found by grouping on ComponentProductID, so two rows for product 8
            // with quantities 1 and 2 fail here instead of being summed.
            if (componentes.GroupBy(c => c.ComponentProductID).Any(g => g.Count() > 1))
                return "Componentes repetidos — cada insumo debe aparecer una sola vez.";

            // Non-positive ids are checked together with non-positive quantities, so a row with id
            // 0 gets the quantity message.
            if (componentes.Any(c => c.ComponentProductID <= 0 || c.Quantity <= 0))
                return "Cantidades inválidas (cero o negativas).";

            // The allowed unit price range is 0 to 5000 inclusive: 0 passes and 5000.01 fails.
            if (componentes.Any(c => c.UnitPrice < 0 || c.UnitPrice > 5000m))
                return "Precio unitario fuera de rango — verifica el valor.";

            // The upper bound is inclusive. Together with the earlier check, a valid quantity lies
            // above 0 and at most 999, so 999 passes and 1000 fails.
            if (componentes.Any(c => c.Quantity > 999m))
                return "Cantidad fuera de rango — verifica el valor.";

            if (componentes.Any() && componentes.Select(c => c.ComponentProductID).Where(x => x > 0).Distinct().Count() < 2)
                return "Un kit debe tener al menos 2 productos distintos.";

            return null;
        }

        // Guarda toda la red de ingredientes (BOM) en una transacción: borra y re-inserta.
        // Antes lo hacía JS directo contra el SDK → ahora queda auditado y en transacción.
        [HttpPost("kit/{id:long}")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarKit(long id, [FromBody] List<ComponenteKitItem> componentes)
        {
            // A body that fails to bind to the list arrives as null and gets a 400 before any
            // validation or session check.
            if (componentes == null)
                return Problem("Lista de componentes inválida.", null, 400);
            // Validar ANTES de abrir conexión/transacción (ver guardián abajo).
            var errorValidacion = ValidarComponentesKit(id, componentes);
            // Only the first validation message is returned in the 400 problem body, so the client
            // sees one reason at a time.
            if (errorValidacion != null)
                return Problem(errorValidacion, null, 400);

            // The company id is read from the session as text. If it is missing or not an integer,
            // the request stops with 401 before any connection is opened.
            var idSdkStr = HttpContext.Session.GetString("SDKValueTable");
            if (!int.TryParse(idSdkStr, out var idSdkActual))
                return Unauthorized(new { message = "IDSDK inválido o no autenticado." });

            // user is the identity name and is used for the audit entry. nombre is the name
            // stamped on the database rows.
            var user = User.Identity.Name;
            // The row name falls back in order: session full name, then the name claim, then the
            // identity name. Each step trims its value and moves on only when the result is empty.
            var nombre = (HttpContext.Session.GetString("SDKNombreCompleto") ?? "").Trim();
            if (string.IsNullOrEmpty(nombre)) nombre = (User.FindFirst("name")?.Value ?? "").Trim();
            if (string.IsNullOrEmpty(nombre)) nombre = user;

            try
            {
                // One connection carries both the kit-flag update and the component replacement,
                // so they share the transaction below.
                using var db = new SqlConnection(_connectionString);
                await db.OpenAsync();

                using var txProducto = await db.BeginTransactionAsync();
                try
                {
                    // BLINDAJE (capa de negocio, no confiar en el navegador): antes de tocar la BOM,
                    // asegurar que EL PRODUCTO ES KIT según la definicion operativa (como en Prestashop):
                    //   ID_TYPOTRANS = 1 (KIT), SURTIDO = 1 (expandir la BOM), KARDEX = 0 (la BOM no descuenta stock).
                    // Así un componente nunca queda expandiéndose por un inventario con TYPOTRANS=0 o KARDEX=20.
                    var filasProducto = await db.ExecuteAsync(
                        @"UPDATE MAEDTO SET ID_TYPOTRANS = '1', SURTIDO = 1, KARDEX = 0, FECHAMODIFICACION = GETDATE(), USUARIO_MODIFICACION = @nombre
                          WHERE VALUETABLE = @id AND IDSDK = @idsdk", new { id, nombre, idsdk = idSdkActual.ToString() }, txProducto);
                    // The kit-flag UPDATE filters on both id and IDSDK, so zero affected rows
                    // means the product does not exist for this company. The transaction is rolled
                    // back and 404 returned before any component row changes.
                    if (filasProducto == 0)
                    {
                        await txProducto.RollbackAsync();
                        return NotFound(new { message = "Producto no encontrado." });
                    }

                    // With an empty list nothing is deleted or inserted. Only the kit flags above
                    // are written, and any existing component rows stay in place.
                    if (componentes.Any())
                    {
                        // Existing rows for this kit are removed first, so the insert below
                        // replaces the whole list instead of merging into it.
                        await db.ExecuteAsync(
                            "DELETE FROM MAEDTO_GROUPPRICEDTO WHERE PRODUCTID = @id", new { id }, txProducto);

                        // All components go in with one statement: the list is serialized to JSON,
                        // and OPENJSON expands it back into rows inside SQL Server. Default
                        // JsonSerializer options keep the C# property names, which the WITH paths
                        // read. Values are cast to the column precisions, so a quantity of 2.5 is
                        // stored as 2.5000.
                        await db.ExecuteAsync(
                            @"INSERT INTO MAEDTO_GROUPPRICEDTO
                                (PRODUCTID, COMPONENT_PRODUCTID, QUANTITY, UNIT_PRICE, FECHAREGISTRO, USUARIOCREACION)
                              SELECT @pid, CAST(Item AS BIGINT), CAST(Qty AS NUMERIC(20,4)), CAST(Price AS NUMERIC(18,4)),
                                     GETDATE(), @nombre
                              FROM (SELECT @j AS j) AS t
                              CROSS APPLY OPENJSON(t.j)
                                  WITH (Item BIGINT '$.ComponentProductID',
                                        Qty  DECIMAL(20,4) '$.Quantity',
                                        Price DECIMAL(18,4) '$.UnitPrice') AS x",
                            new
                            {
                                pid = id,
                                j = System.Text.Json.JsonSerializer.Serialize(componentes),
                                nombre
                            }, txProducto);
                    }

                    // Commit happens only after both the delete and the insert succeed. Any
                    // exception in between reaches the catch, which rolls back and rethrows to the
                    // outer handler.
                    await txProducto.CommitAsync();
                }
                catch
                {
                    // Rollback runs before the rethrow, so the connection does not carry an open
                    // transaction into the outer catch that builds the 500.
                    await txProducto.RollbackAsync();
                    throw;
                }

                // The audit entry is written after commit on the same open connection, outside the
                // transaction. It records the component count, for example 3 for a three-item
                // list.
                AuditLogger.Registrar(db, user, "Eliminar", "Productos",
                    $"Guardó la BOM del kit {id}: {componentes.Count} componentes", productoId: id);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Any failure, including the rethrown database error, becomes a 500 problem whose
                // detail carries the exception message.
                return Problem($"Error guardando kit: {ex.Message}", null, 500);
            }
        }

        // Búsqueda rápida de productos por código o descripción (para agregar componentes a un kit).
        // El JS (Productomaestro) construía la consulta en el cliente y pasaba el IdSDK literal del
        // servidor; ahora lo resuelve el backend (parámetros + whitelist de tipo, sin riesgo de malformar).
        [HttpGet("buscar-componentes")]
        public async Task<IActionResult> BuscarComponentes(string q, long? exclude = null)
        {
            // A term shorter than two characters after trimming returns an empty array without
            // querying, so q = " a " yields [].
            if (string.IsNullOrWhiteSpace(q) || q.Trim().Length < 2)
                return Ok(Array.Empty<object>());
            // The term is upper-cased once and reused for two patterns: contains (%TERM%) for
            // filtering and starts-with (TERM%) for ranking.
            var termino = q.Trim().ToUpperInvariant();

            try
            {
                using var db = new SqlConnection(_connectionString);
                // Results are capped at 20 and ranked by where the term matches: code prefix
                // first, then description prefix, then any other match, with description breaking
                // ties. For q = "tor", code TOR-01 ranks 1, description TORNILLO ranks 2 and
                // DESTORNILLADOR ranks 3. When exclude is given, that product is left out.
                var sql = $@"
                    SELECT TOP 20
                        m.VALUETABLE AS value,
                        m.CODDTO AS code,
                        m.DESCRIPTION AS label,
                        ISNULL(m.TAXABLE_BASE, 0) AS grossPrice,
                        ISNULL(m.IVA_BASE, 0) AS taxRate,
                        m.TYPETAX AS TypeTax,
                        CAST(TYPESERV AS int) AS TypeServ
                    FROM MAEDTO m
                    WHERE m.STATE = 'ALTA'
                      AND m.TYPE = 'PRODUCTO'
                      AND m.IDSDK = @idsdk
                      AND TYPESERV != 10
                      AND (m.DESCRIPTION LIKE @termino OR m.CODDTO LIKE @termino)
                      AND (@exclude IS NULL OR m.VALUETABLE <> @exclude)
                    ORDER BY CASE
                        WHEN m.CODDTO LIKE @inicio THEN 1
                        WHEN m.DESCRIPTION LIKE @inicio THEN 2
                        ELSE 3
                    END, m.DESCRIPTION;";

                // The company id for this query comes from GetIdSdkActual and is sent as text, as
                // in the kit update.
                var resultados = (await db.QueryAsync(sql, new
                {
                    idsdk  = GetIdSdkActual().ToString(),
                    termino = $"%{termino}%",
                    inicio  = $"{termino}%",
                    exclude
                })).ToList();

                return Ok(resultados);
            }
            catch (Exception ex)
            {
                return Problem($"Error buscando componentes: {ex.Message}", null, 500);
            }
        }

        // Lista productos: búsqueda paginada con filtros por categoría, tipo y stock.
        // El ordenamiento se resuelve del lado SQL (lista blanca) para que funcione
        // igual sobre todo el universo filtrado.
        [HttpGet("listar")]
        public async Task<IActionResult> Listar(
            int page = 1, int size = 50, string q = null, string categoria = null,
            string tipo = null, bool conStock = false,
            string sortBy = null, string sortDir = null)
        {
            // Pages below 1 are clamped to 1, so the OFFSET below never goes negative.
            if (page < 1) page = 1;
            // Page size is limited to 12, 25, 50 or 100. Any other value, such as 30 or 0, falls
            // back to 50.
            if (size != 12 && size != 25 && size != 50 && size != 100) size = 50;

            try
            {
                // Company and authorized warehouses are resolved inside the try, so a missing
                // session or an empty warehouse list ends as a 500 problem from this action.
                var (idSdkActual, scopedIds) = await ScopeDepotsAsync();
                using var db = new SqlConnection(_connectionString);

                // Sort columns come only from this switch, so the sortBy text never reaches the
                // SQL string. TotalStock and UbicacionPrincipal are column aliases of the SELECT
                // below, which ORDER BY can reference.
                string campoOrden = sortBy switch
                {
                    "code"        => "m.CODDTO",
                    "grossPrice"  => "m.TAXABLE_BASE",
                    "stock"       => "TotalStock",
                    "categoria"   => "m.ID_KARDEX",
                    "stockMin"    => "m.STOCKMIN",
                    "stockMax"    => "m.STOCKMAX",
                    "ubicacion"   => "UbicacionPrincipal",
                    "tipo"        => "m.TYPESERV",
                    "fecha"       => "m.FECHAREGISTRO",
                    "estado"      => "m.STATE",
                    _             => "m.DESCRIPTION" // name y cualquier valor no reconocido
                };
                // Only the exact lowercase "desc" gives DESC. "DESC" or any other value sorts
                // ascending.
                string direccion = sortDir == "desc" ? "DESC" : "ASC";

                // Filtros DENTRO de la consulta (los KPI se siguen calculando sobre el
                // universo completo en JS con datos sembrados).
                string whereBase = @"
                    WHERE m.STATE = 'ALTA'
                      AND m.TYPE = 'PRODUCTO'
                      AND m.IDSDK = @idsdk
                      AND m.TYPESERV != 10
                      AND (@q IS NULL OR m.DESCRIPTION LIKE @q OR m.CODDTO LIKE @q)
                      AND (@categoria IS NULL OR m.ID_KARDEX = @categoria)
                      AND (@tipo IS NULL OR m.TYPESERV = @tipo)
                      AND (@conStock = 0 OR i.Active > 0)";

                // The count query and the page query receive this same object, so total and items
                // reflect the same filters. Blank q, categoria and tipo become null, which
                // switches their conditions off through the IS NULL checks. The @ on categoria and
                // conStock is a C# verbatim identifier, so Dapper binds them as categoria and
                // conStock. Dapper expands scopedIds into the IN lists.
                object parametros = new
                {
                    idsdk = idSdkActual.ToString(), scopedIds,
                    page, size,
                    q = string.IsNullOrWhiteSpace(q) ? null : $"%{q.Trim().ToUpperInvariant()}%",
                    @categoria = string.IsNullOrWhiteSpace(categoria) ? null : categoria.Trim(),
                    tipo = TipoParaFiltro(tipo),
                    @conStock = conStock ? 1 : 0
                };

                // Con filtro de stock → EXISTS por producto (devuelve TODAS las sucursales
                // donde está activo, no solo la principal).
                string filtroStock = conStock
                    ? @" AND EXISTS (SELECT 1 FROM MAEDTO_DEPOSIT dd
                                     WHERE dd.IDSDK = m.IDSDK AND dd.IDDTO = m.VALUETABLE
                                       AND dd.DEPOTID IN @scopedIds AND dd.Active = 1)"
                    : "";

                // The count repeats the FROM, APPLY and filter parts of the page query, so total
                // counts exactly the rows that the paging walks through.
                int total = await db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(*)
                    FROM MAEDTO m
                    OUTER APPLY (
                        SELECT SUM(mk.QUANTITY_TOTAL_INVENTORY) AS Active
                        FROM MAESTROKARDEX mk
                        WHERE mk.IDSDK = m.IDSDK AND mk.IDDTO = m.VALUETABLE
                          AND mk.DEPOTID IN @scopedIds
                    ) i
                    OUTER APPLY (
                        SELECT (SELECT TOP 1 Descripcion FROM InventarioSDK
                                 WHERE IdDto = m.VALUETABLE) AS Descripcion
                    ) inv" + whereBase + filtroStock, parametros);

                // i sums QUANTITY_TOTAL_INVENTORY over the authorized warehouses only, giving
                // TotalStock, or 0 when there are no kardex rows. inv takes one InventarioSDK
                // description as UbicacionPrincipal. OFFSET skips (page - 1) * size rows, so page
                // 3 with size 25 skips 50 and returns rows 51 to 75.
                var items = await db.QueryAsync(@"
                    SELECT
                        m.VALUETABLE AS value,
                        m.CODDTO AS code,
                        m.DESCRIPTION AS label,
                        ISNULL(m.TAXABLE_BASE, 0) AS grossPrice,
                        ISNULL(m.STOCKMIN, 0) AS StockMin,
                        ISNULL(m.STOCKMAX, 0) AS StockMax,
                        ISNULL(i.Active, 0) AS TotalStock,
                        inv.Descripcion AS UbicacionPrincipal,
                        ISNULL(m.TYPESERV, 0) AS TypeServ,
                        ISNULL(m.SURTIDO, 0) AS Surtido,
                        ISNULL(m.ID_KARDEX, '20') AS IdKardex,
                        m.TYPETAX AS TypeTax,
                        ISNULL(m.IMAGE_SITE, '') AS Imagen,
                        ISNULL(m.USUARIO_MODIFICACION, '') AS UsuarioModificacion,
                        m.FECHAMODIFICACION AS FechaModificacion
                    FROM MAEDTO m
                    OUTER APPLY (
                        SELECT SUM(mk.QUANTITY_TOTAL_INVENTORY) AS Active
                        FROM MAESTROKARDEX mk
                        WHERE mk.IDSDK = m.IDSDK AND mk.IDDTO = m.VALUETABLE
                          AND mk.DEPOTID IN @scopedIds
                    ) i
                    OUTER APPLY (
                        SELECT (SELECT TOP 1 Descripcion FROM InventarioSDK
                                 WHERE IdDto = m.VALUETABLE) AS Descripcion
                    ) inv" + whereBase + filtroStock + $@"
                    ORDER BY {campoOrden} {direccion}
                    OFFSET (@page - 1) * @size ROWS FETCH NEXT @size ROWS ONLY;", parametros);

                // page and size are returned after clamping, so the client sees the values
                // actually used.
                return Ok(new { items, total, page, size });
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo productos: {ex.Message}", null, 500);
            }
        }

        /// <summary>Filtro del front (tipo=1..5) → TYPESERV. "Todos" = sin filtro.</summary>
        private static int? TipoParaFiltro(string tipo) =>
            string.Equals(tipo, "1", StringComparison.Ordinal) ? 4
          : string.IsNullOrWhiteSpace(tipo) ? null  // Todos → sin filtro
          : -1; // valor no reconocido → no devolver nada era el comportamiento previo

        // Detalle de UN producto en JSON (el modal se arma en JS sin recargar la página).
        // Reemplaza el GET productosdetallepartialview que devolvía HTML para inyectar en #content.
        [HttpGet("detalle/{id:long}")]
        public async Task<IActionResult> Detalle(long id)
        {
            // ScopeDepotsAsync runs before the try, so a missing session or no authorized
            // warehouses throws out of this action instead of producing the 500 response below.
            var (idSdkActual, scopedIds) = await ScopeDepotsAsync();
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Returns null when the id does not belong to this company, and the action still
                // answers 200 with producto null. When columns are empty, the ISNULL defaults give
                // 0 for numbers, '' for texts, 2 for EsLineal and '20' for IdKardex.
                var producto = await db.QueryFirstOrDefaultAsync(@"
                    SELECT
                        m.VALUETABLE AS value,
                        m.CODDTO AS code,
                        m.DESCRIPTION AS label,
                        ISNULL(m.TYPESERV, 0) AS TypeServ,
                        ISNULL(m.SURTIDO, 0) AS Surtido,
                        ISNULL(m.TAXABLE_BASE, 0) AS GrossPrice,
                        ISNULL(m.NET_WEIGHT, 0) AS NetWeight,
                        ISNULL(m.TAXABLE_AMOUNT, 0) AS NetPrice,
                        ISNULL(m.COST_PRICE, 0) AS CostPrice,
                        ISNULL(m.PRICE_D, 0) AS PriceD,
                        ISNULL(m.IVA_BASE, 0) AS TaxRate,
                        ISNULL(m.STOCKMIN, 0) AS StockMin,
                        ISNULL(m.STOCKMAX, 0) AS StockMax,
                        ISNULL(m.ID_SITE, 0) AS PrestashopId,
                        ISNULL(m.ESLINEAL, 2) AS EsLineal,
                        ISNULL(m.TYPETAX, '') AS TypeTax,
                        ISNULL(m.IMAGE_SITE, '') AS Imagen,
                        ISNULL(m.ID_KARDEX, '20') AS IdKardex,
                        ISNULL(m.FECHA_VENCIMIENTO_PRODUCTO, '') AS FechaVencimiento,
                        ISNULL(m.SOLO_VENTA_SITE, 0) AS SoloVentaSite,
                        ISNULL(m.USUARIO_MODIFICACION, '') AS UsuarioModificacion,
                        m.FECHAMODIFICACION AS FechaModificacion
                    FROM MAEDTO m
                    WHERE m.VALUETABLE = @id AND m.IDSDK = @idsdk", new { id, idsdk = idSdkActual });

                // These stay null or empty when their queries find nothing or fail, and are
                // returned as they are.
                object stockPrincipal = null;
                var stocksDepositos = new List<object>();
                // Resumen del catálogo de caracteristicas (StringCharacteristic): define
                // qué planilla renderiza el modal (Farmacia / Aceites / Paquetes).
                object caractResumen = null;

                // Logística (editable): Imagen ya viene en el producto; agregamos el link web
                // (MAEDTOSITE.LNK) y el largo del paquete (MAEDTO_COMPLEMENTARYDATA).
                string linkWeb = null;
                // The link read and the package-length read each sit in an empty catch, so a
                // failure in either leaves null and does not stop the detail. MAX yields a single
                // value even when several rows exist.
                long? largoPaquete = null;
                try { linkWeb = await db.ExecuteScalarAsync<string>(
                        "SELECT MAX(LNK) FROM MAEDTOSITE WHERE IDDTO = @id AND IDSDK = @idsdk",
                        new { id, idsdk = idSdkActual }); } catch { }
                try { largoPaquete = await db.ExecuteScalarAsync<long?>(
                        "SELECT MAX(PACK_LENGTH) FROM MAEDTO_COMPLEMENTARYDATA WHERE IDDTO = @id AND IDSDK = @idsdk",
                        new { id, idsdk = idSdkActual }); } catch { }

                try
                {
                    // The principal warehouse is the authorized one with the largest
                    // QUANTITY_TOTAL_INVENTORY. StacksCount is always 0.
                    var topDeposito = await db.QueryFirstOrDefaultAsync(@"
                        SELECT TOP 1
                            d.Id,
                            d.Descripcion,
                            ISNULL(m.QUANTITY_TOTAL_INVENTORY, 0) as Cantidad,
                            ISNULL(m.QUANTITY_PACK, 0) as CantidadPack,
                            0 as StacksCount
                        FROM MAESTROKARDEX m
                        INNER JOIN InventarioSDK d ON d.Id = m.DEPOTID
                        WHERE m.IDSDK = @idsdk
                          AND m.IDDTO = @id
                          AND m.DEPOTID IN @scopedIds
                        ORDER BY ISNULL(m.QUANTITY_TOTAL_INVENTORY, 0) DESC",
                        new { id, idsdk = idSdkActual, scopedIds });

                    // stockPrincipal stays null when no authorized warehouse has a kardex row for
                    // the product.
                    if (topDeposito != null)
                    {
                        stockPrincipal = new
                        {
                            depositoNombre = topDeposito.Descripcion,
                            cantidad = topDeposito.Cantidad,
                            cantidadPaquetes = topDeposito.CantidadPack,
                            stacksMiDeposito = topDeposito.StacksCount
                        };
                    }

                    // Same filter as above without TOP, so this list holds every authorized
                    // warehouse row, including the principal one.
                    var secundarios = await db.QueryAsync<StockDepositoDto>(@"
                        SELECT
                            d.Descripcion as Deposito,
                            ISNULL(m.QUANTITY_TOTAL_INVENTORY, 0) as CantidadUnidades,
                            ISNULL(m.QUANTITY_PACK, 0) as CantidadPaquetes,
                            0 as CantidadStacks
                        FROM MAESTROKARDEX m
                        INNER JOIN InventarioSDK d ON d.Id = m.DEPOTID
                        WHERE m.IDSDK = @idsdk AND m.IDDTO = @id
                          AND m.DEPOTID IN @scopedIds",
                        new { id, idsdk = idSdkActual, scopedIds });

                    // The spread copies the query result into the list declared earlier. If either
                    // query throws, the empty catch leaves stockPrincipal null and the list empty.
                    stocksDepositos = [.. secundarios];
                }
                catch { /* sin inventario registrado: el detalle igual se muestra */ }

                // Modo de la planilla desde características (Farmacia=2 / Aceites=1 / Paquetes=0).
                // Se intenta EN ORDEN — las definiciones de CS_CHARACTERISTIC cambian entre
                // instalaciones (farmacia: 2=FORMA FARMACÉUTICA; aceites: 1=BASE DE ACEITE;
                // 0 en ambas=ENVASE).
                try
                {
                    // Lists the characteristic ids the product has, limited to products of this
                    // company through the MAEDTO join.
                    var carIds = await db.QueryAsync<int>(
                        @"SELECT s.ID_CARACT FROM StringCharacteristic s
                          INNER JOIN MAEDTO pm ON pm.VALUETABLE = s.DTOID
                          WHERE s.DTOID = @id AND pm.IDSDK = @idsdk
                          ORDER BY s.ID_CARACT DESC",
                        new { id, idsdk = idSdkActual });
                    // Local function that reads the integer value of one characteristic. It runs
                    // synchronously on the same connection.
                    int? GetCarValor(int carId)
                        => db.QueryFirstOrDefault<int?>(
                            "SELECT VALUE_INT FROM StringCharacteristic WHERE DTOID = @id AND ID_CARACT = @carId",
                            new { id, carId });
                    // Ids are tried in a fixed priority of 2, then 1, then 0, whatever the order
                    // of carIds. The value of the first one present is used, or null when none is
                    // present.
                    int? idCaract = carIds.Contains(2) ? GetCarValor(2)
                                  : carIds.Contains(1) ? GetCarValor(1)
                                  : carIds.Contains(0) ? GetCarValor(0)
                                  : null;
                    // Only a positive value counts as assigned. Null, 0 or a negative value
                    // produces the 'desconocido' summary with tieneValor false.
                    if (idCaract is > 0)
                    {
                        // The value is mapped directly first: 1 → aceite, 2 → farmacia, 3 and 4 →
                        // paquete.
                        var byId = new Dictionary<string, string>
                        {
                            ["1"] = "aceite", ["2"] = "farmacia",
                            ["3"] = "paquete", ["4"] = "paquete"
                        };
                        string modo = byId.TryGetValue(idCaract.Value.ToString(), out var m) ? m : null;
                        if (modo == null)
                        {
                            // For any other value, the value is used as ID_CARACT in
                            // CS_CHARACTERISTIC. Its VALUESTRING, or DESCRIPTION when that is
                            // null, is matched against these labels.
                            var byLabel = new Dictionary<string, string>
                            {
                                ["FORMA FARMACEUTICA"] = "farmacia", ["FORMA FARMACÉUTICA"] = "farmacia",
                                ["BASE DE ACEITE"] = "aceite",
                                ["ENVASE"] = "paquete", ["ENVASE EN EL SISTEMA"] = "paquete",
                                ["ENVASES"] = "paquete", ["PAQUETE"] = "paquete"
                            };
                            var desc = await db.ExecuteScalarAsync<string>(
                                @"SELECT TOP 1 ISNULL(VALUESTRING, DESCRIPTION)
                                  FROM CS_CHARACTERISTIC
                                  WHERE IDSDK = @idsdk AND ID_CARACT = @carId",
                                new { idsdk = idSdkActual, carId = idCaract });
                            // A null label leaves modo null, which is reported below as
                            // 'desconocido'.
                            if (desc != null)
                            {
                                // Labels are trimmed and upper-cased before lookup. 'BASE DE
                                // ACEITES' and 'LINEAL' are folded into 'BASE DE ACEITE', so '
                                // lineal ' ends up as aceite.
                                string norm = desc.Trim().ToUpperInvariant();
                                if (norm == "BASE DE ACEITES" || norm == "LINEAL")
                                    norm = "BASE DE ACEITE";
                                modo = byLabel.TryGetValue(norm, out var etiqueta) ? etiqueta : null;
                            }
                        }
                        // A recognized mode yields a summary with a display name. A positive value
                        // that maps to no mode is still reported with tieneValor true.
                        if (modo == "aceite" || modo == "farmacia" || modo == "paquete")
                        {
                            // Nombre de la característica (del catálogo) para mostrar en la tarjeta
                            var catDesc = await db.ExecuteScalarAsync<string>(
                                "SELECT TOP 1 DESCRIPTION FROM CHARACTERISTICS WHERE IDSDK = @idsdk AND VALUETABLE = @carId",
                                new { idsdk = idSdkActual, carId = idCaract });
                            // The display name falls back to the mode in upper case, for example
                            // FARMACIA when CHARACTERISTICS has no description for the value.
                            string nombre = !string.IsNullOrWhiteSpace(catDesc) ? catDesc : modo.ToUpperInvariant();
                            caractResumen = new { modo, valor = idCaract, nombre, tieneValor = true };
                        }
                        else
                        {
                            // Tiene la característica pero valor sin mapear
                            caractResumen = new { modo = "desconocido", valor = idCaract, nombre = "", tieneValor = true };
                        }
                    }
                    else
                    {
                        // Sin valor asignado → editable igual
                        caractResumen = new { modo = "desconocido", valor = 0, nombre = "", tieneValor = false };
                    }
                }
                catch { /* sin característica: el modal usa la planilla genérica */ }

                // The response bundles the product row, the principal and per-warehouse stock, the
                // characteristic summary, and the logistics values under extra.
                return Ok(new
                {
                    producto,
                    stockPrincipal,
                    stocksDepositos,
                    caractResumen,
                    extra = new { linkWeb, largoPaquete }
                });
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo detalle del producto: {ex.Message}", null, 500);
            }
        }

        // Valida idsdk+usuario de la sesión y resuelve los depósitos permitidos del usuario.
        // Lo usan los endpoints JSON de productos (patrón ASP: ObtenerDepositosPermitidos).
        private async Task<(int IdSdk, List<int> ScopedIds)> ScopeDepotsAsync()
        {
            // Throws instead of returning an HTTP result. A failure becomes a 500 problem when the
            // caller invokes this inside its try, and propagates otherwise.
            var idSdkStr = HttpContext.Session.GetString("SDKValueTable");
            if (!int.TryParse(idSdkStr, out var idSdkActual))
                throw new Exception("IDSDK inválido o no autenticado.");

            // Authorized warehouse ids come from BIApiController.ObtenerDepositosPermitidosAsync
            // for this company and request. A null or empty result is treated as not
            // authenticated.
            var defaultIds = await BIApiController.ObtenerDepositosPermitidosAsync(idSdkActual, HttpContext);
            if (defaultIds == null || !defaultIds.Any())
                throw new Exception("Usuario no autenticado o sin depósitos autorizados.");

            // The ids are copied into a List, which Dapper expands for the IN @scopedIds clauses.
            return (idSdkActual, defaultIds.ToList());
        }

        // Kardex / movimientos del producto, acotado a los depósitos autorizados.
        [HttpGet("kardex/{id:long}")]
        public async Task<IActionResult> Kardex(long id, int limit = 100)
        {
            // Called before the try, as in Detalle, so scope failures are not turned into the 500
            // problem below.
            var (idSdkActual, scopedIds) = await ScopeDepotsAsync();
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Returns at most limit movements, newest first, and VALUETABLE DESC breaks ties
                // between movements with the same MD_DATE. The INNER JOIN drops movements whose
                // warehouse has no InventarioSDK row. The LEFT JOIN keeps movements without a
                // matching customer, and Cliente is null for them.
                var rows = await db.QueryAsync(@"
                    SELECT TOP (@limit)
                        m.VALUETABLE AS Id, m.KID AS Kid, m.MD_DATE AS Fecha,
                        m.DOCUMENT_NUM AS DocumentoNum, m.DOCUMENT_TYPE AS DocumentoTipo,
                        m.UPPER_NAME AS Usuario, m.DEPOTID AS DepositoId, d.Descripcion AS Deposito,
                        m.CUSTOMERID AS ClienteId, c.COMERCIALNAME AS Cliente, m.PROVIDERID AS ProveedorId,
                        m.QUANTITY AS Cantidad, m.QUANTITY_PACK AS CantidadPaquete, m.PRICE AS Precio,
                        m.REFERENCETABLE AS Referencia, m.REFERENCETABLE_NUM AS ReferenciaNum,
                        m.REFERENCETABLE_DATE AS ReferenciaFecha, m.REFERENCETABLE_STATE AS ReferenciaEstado,
                        m.QUANTITY_BALANCE AS Balance, m.TRANSACTION_TYPE AS TipoTransaccion, m.PLANTILLA_DATE AS Plantilla
                    FROM MAESTROKARDEX m
                    INNER JOIN InventarioSDK d ON d.Id = m.DEPOTID
                    LEFT JOIN MAEDTO c ON c.VALUETABLE = m.CUSTOMERID AND c.TYPE = 'CLIENTE' AND c.IDSDK = m.IDSDK
                    WHERE m.IDSDK = @idsdk
                      AND m.DEPOTID IN @scopedIds
                      AND m.IDDTO = @id
                    ORDER BY m.MD_DATE DESC, m.VALUETABLE DESC",
                    new { id, idsdk = idSdkActual, scopedIds, limit });

                return Ok(rows);
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo kardex: {ex.Message}", null, 500);
            }
        }

        // Proveedores del producto.
        [HttpGet("proveedores/{id:long}")]
        public async Task<IActionResult> Proveedores(long id)
        {
            // Only the company id is used; the warehouse list is discarded, so suppliers are not
            // limited to authorized warehouses. The call still requires at least one authorized
            // warehouse.
            var (idSdkActual, _) = await ScopeDepotsAsync();
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Purchase movements (KTYPE 'COMPRA') that have a provider are grouped per
                // provider, keeping the latest MD_DATE as Ultima and sorting by it. When no
                // PROVEEDOR row matches, Nombre falls back to the provider id as text.
                // ClienteDisplay becomes null because it concatenates a null VALUETABLE.
                var rows = await db.QueryAsync(@"
                    SELECT
                        p.PROVIDERID AS ProveedorId,
                        ISNULL(c.COMERCIALNAME, CONVERT(varchar(50), p.PROVIDERID)) AS Nombre,
                        c.TIPODOCUMENTO AS TipoDocumento,
                        ISNULL(c.RUTIDNIFNIE, '') AS RutIdNifNie,
                        CONVERT(varchar(24), c.VALUETABLE) + CASE WHEN ISNULL(c.RUTIDNIFNIE, '') != '' THEN ' · ' + c.RUTIDNIFNIE ELSE '' END AS ClienteDisplay,
                        MAX(p.MD_DATE) AS Ultima
                    FROM MAESTROKARDEX p
                    LEFT JOIN MAEDTO c ON c.VALUETABLE = p.PROVIDERID AND c.TYPE = 'PROVEEDOR' AND c.IDSDK = p.IDSDK
                    WHERE p.IDSDK = @idsdk AND p.KTYPE = 'COMPRA' AND p.IDDTO = @id AND p.PROVIDERID IS NOT NULL
                    GROUP BY p.PROVIDERID, c.COMERCIALNAME, c.TIPODOCUMENTO, c.RUTIDNIFNIE, c.VALUETABLE
                    ORDER BY MAX(p.MD_DATE) DESC",
                    new { id, idsdk = idSdkActual });

                return Ok(rows);
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo proveedores: {ex.Message}", null, 500);
            }
        }

        // Categorías disponibles (kardex) presentes en el catálogo de productos.
        [HttpGet("categorias")]
        public async Task<IActionResult> Categorias()
        {
            // Without a valid company id in session, this endpoint returns an empty list instead
            // of 401.
            var idSdkStr = HttpContext.Session.GetString("SDKValueTable");
            if (!int.TryParse(idSdkStr, out var idSdkActual))
                return Ok(Array.Empty<object>());

            try
            {
                using var db = new SqlConnection(_connectionString);
                // Lists only categories used by at least one product with STATE 'ALTA' and
                // TYPESERV other than 10, sorted by description.
                var cats = await db.QueryAsync(@"
                    SELECT k.VALUETABLE AS Id, k.DESCRIPTION AS Nombre
                    FROM MAESTROKARDEX_CC k
                    WHERE k.IDSDK = @idsdk
                      AND EXISTS (
                          SELECT 1 FROM MAEDTO m
                          WHERE m.IDSDK = k.IDSDK AND m.STATE = 'ALTA' AND m.TYPESERV != 10
                            AND m.ID_KARDEX = k.VALUETABLE
                      )
                    ORDER BY k.DESCRIPTION",
                    new { idsdk = idSdkActual });

                return Ok(cats);
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo categorías: {ex.Message}", null, 500);
            }
        }

        // IDs (VALUETABLE) de los productos que cumplen los filtros actuales — lo usa
        // el menú masivo para ejecutar acciones sobre TODO lo filtrado, no solo la página.
        [HttpGet("ids-filtrados")]
        public async Task<IActionResult> IdsFiltrados(
            string q = null, string categoria = null, string tipo = null, bool conStock = false)
        {
            try
            {
                // Same scope as Listar, resolved inside the try so failures become a 500 problem.
                var (idSdkActual, scopedIds) = await ScopeDepotsAsync();
                using var db = new SqlConnection(_connectionString);

                // Repeats Listar's base conditions without the extra EXISTS warehouse clause, so
                // with conStock the stock rule here rests on the i.Active condition alone.
                var sql = @"
                    SELECT m.VALUETABLE
                    FROM MAEDTO m
                    OUTER APPLY (
                        SELECT SUM(mk.QUANTITY_TOTAL_INVENTORY) AS Active
                        FROM MAESTROKARDEX mk
                        WHERE mk.IDSDK = m.IDSDK AND mk.IDDTO = m.VALUETABLE
                          AND mk.DEPOTID IN @scopedIds
                    ) i
                    WHERE m.STATE = 'ALTA'
                      AND m.TYPE = 'PRODUCTO'
                      AND m.IDSDK = @idsdk
                      AND m.TYPESERV != 10
                      AND (@q IS NULL OR m.DESCRIPTION LIKE @q OR m.CODDTO LIKE @q)
                      AND (@categoria IS NULL OR m.ID_KARDEX = @categoria)
                      AND (@tipo IS NULL OR m.TYPESERV = @tipo)
                      AND (@conStock = 0 OR i.Active > 0)";

                // There is no paging or TOP: every matching VALUETABLE is returned, so bulk
                // actions can cover all filtered products.
                var ids = await db.QueryAsync<long>(sql, new
                {
                    idsdk = idSdkActual.ToString(),
                    scopedIds,
                    q = string.IsNullOrWhiteSpace(q) ? null : $"%{q.Trim().ToUpperInvariant()}%",
                    @categoria = string.IsNullOrWhiteSpace(categoria) ? null : categoria.Trim(),
                    tipo = TipoParaFiltro(tipo),
                    @conStock = conStock ? 1 : 0
                });

                return Ok(ids);
            }
            catch (Exception ex)
            {
                return Problem($"Error obteniendo IDs filtrados: {ex.Message}", null, 500);
            }
        }

        // Logística del producto: link web, largo de paquete (cm) e imagen.
        // El peso (NET_WEIGHT) ya existe en la tabla del producto y NO se toca aquí.
        // Tampoco se toca TYPETAX.
        [HttpPost("logistica/{id:long}")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ActualizarLogistica(long id, [FromBody] LogisticaReq req)
        {
            // The company id is read from the session as text, and a missing or non-numeric value
            // stops the request with 401 before any query.
            var idSdkStr = HttpContext.Session.GetString("SDKValueTable");
            if (!int.TryParse(idSdkStr, out var idSdkRaw))
                return Unauthorized(new { message = "IDSDK inválido o no autenticado." });
            // A parsed company id of zero or below is replaced by 1 before any query.
            int idSdkActual = idSdkRaw > 0 ? idSdkRaw : 1;

            try
            {
                using var db = new SqlConnection(_connectionString);
                var user = User.Identity.Name;

                // Ownership is checked first, so no side table is written for a product outside
                // this company.
                var pertenece = await db.ExecuteScalarAsync<long>(
                    "SELECT COUNT(*) FROM MAEDTO WHERE VALUETABLE = @id AND IDSDK = @idsdk",
                    new { id, idsdk = idSdkActual.ToString() });
                if (pertenece == 0)
                    return NotFound(new { message = "Producto no encontrado." });

                // Sums the affected rows across the three writes, and only a positive total stamps
                // the modification date and user. A missing body leaves req null, so the first req
                // access throws inside the try and the client gets a 500.
                long cambios = 0;

                // Link web (MAEDTOSITE.LNK)
                if (req.LinkWeb != null)
                {
                    // Each side table is upserted by counting existing rows and then running
                    // UPDATE or INSERT. A null request field skips its table, while an empty
                    // LinkWeb is written as an empty string.
                    var existe = await db.ExecuteScalarAsync<long>(
                        "SELECT COUNT(*) FROM MAEDTOSITE WHERE IDSDK = @idsdk AND IDDTO = @id", new { idsdk = idSdkActual, id });
                    cambios += existe > 0
                        ? await db.ExecuteAsync("UPDATE MAEDTOSITE SET LNK = @lnk WHERE IDSDK = @idsdk AND IDDTO = @id", new { lnk = req.LinkWeb, idsdk = idSdkActual, id })
                        : await db.ExecuteAsync("INSERT INTO MAEDTOSITE (IDDTO, IDSDK, LNK) VALUES (@id, @idsdk, @lnk)", new { lnk = req.LinkWeb, idsdk = idSdkActual, id });
                }

                // Largo de paquete (MAEDTO_COMPLEMENTARYDATA.PACK_LENGTH, cm) — se guarda como viene
                if (req.LargoPaquete != null)
                {
                    // The package length is stored exactly as sent, with no range check.
                    var existe = await db.ExecuteScalarAsync<long>(
                        "SELECT COUNT(*) FROM MAEDTO_COMPLEMENTARYDATA WHERE IDSDK = @idsdk AND IDDTO = @id", new { idsdk = idSdkActual, id });
                    cambios += existe > 0
                        ? await db.ExecuteAsync("UPDATE MAEDTO_COMPLEMENTARYDATA SET PACK_LENGTH = @v WHERE IDSDK = @idsdk AND IDDTO = @id", new { v = req.LargoPaquete, idsdk = idSdkActual, id })
                        : await db.ExecuteAsync("INSERT INTO MAEDTO_COMPLEMENTARYDATA (IDDTO, IDSDK, PACK_LENGTH) VALUES (@id, @idsdk, @v)", new { v = req.LargoPaquete, idsdk = idSdkActual, id });
                }

                // Imagen (MAEDTO.IMAGE_SITE) — string vacío la limpia.
                // Se congela el valor anterior para detectar reemplazo de imagen en el
                // kardex por producto.
                string imagenPrevia = await db.ExecuteScalarAsync<string>(
                    "SELECT IMAGE_SITE FROM MAEDTO WHERE VALUETABLE = @id AND IDSDK = @idsdk",
                    new { id, idsdk = idSdkActual.ToString() });
                // The previous image was read just before this write so the change can be logged.
                // An empty string is stored as NULL, and null leaves the column untouched.
                if (req.Imagen != null)
                    cambios += await db.ExecuteAsync(
                        "UPDATE MAEDTO SET IMAGE_SITE = @v WHERE VALUETABLE = @id AND IDSDK = @idsdk",
                        new { v = req.Imagen == "" ? null : req.Imagen, id, idsdk = idSdkActual.ToString() });

                // The stamp uses the identity name and runs after all three writes, so a change to
                // any of them updates it.
                if (cambios > 0)
                    await db.ExecuteAsync(
                        "UPDATE MAEDTO SET FECHAMODIFICACION = GETDATE(), USUARIO_MODIFICACION = @user WHERE VALUETABLE = @id AND IDSDK = @idsdk",
                        new { user, id, idsdk = idSdkActual.ToString() });

                // Registra la imagen en el kardex por producto si la ficha
                // cambió la referencia (solo cuando la ficha cargó la imagen,
                // req.Imagen != null).
                bool cambioImagen = req.Imagen != null && req.Imagen != (imagenPrevia ?? "");
                // An activity entry is written only when the sent image differs from the previous
                // one, with a null previous value treated as empty. A previous NULL and a sent
                // empty string therefore count as no change.
                if (cambioImagen)
                    await RegistrarMovimientoActividadAsync(db, user, id,
                        $"{KardexActividadPrefix}: IMAGEN: \"{(imagenPrevia ?? "")}\" → \"{req.Imagen}\".");

                return Ok(new { mensaje = "Logística actualizada." });
            }
            catch (Exception ex)
            {
                return Problem($"Error actualizando logística: {ex.Message}", null, 500);
            }
        }

        // --- Edición masiva de CARACTERÍSTICAS -----------------------------------

        // Campos editables en masa con su tipo de dato.
        [HttpGet("masivo-caracteristicas/campos-disponibles")]
        public IActionResult MasivoCaractCampos() =>
            Ok(CamposCaract.Select(kv => new { campo = kv.Key, tipo = kv.Value }));

        // ValidarMasivoCaract, CanonMasivoCaract and BuildSetCambios(req, descCps, descCu) moved to ProductosSDKController.MasivoCaract.cs.

        // ValorTexto → valor compatible con el tipo de la columna (alineado con
        // PeekValor del masivo de precios: un texto basura en columna numérica
        // no debe llegar a UPDATE).
        private static object ParseValor(string texto, string tipo)
        {
            // Null text is treated as empty, so every branch returns a value and none returns
            // null.
            texto = texto ?? "";
            // A null tipo matches no case and returns the text unchanged, as any unlisted type
            // does.
            switch (tipo?.ToLowerInvariant())
            {
                case "text":
                    return texto;
                case "bit":
                    // bit accepts '1', 'true', 'si', 'sí' or 'on' in any letter case. Every other
                    // text, including an empty one, becomes false.
                    var lt = texto.ToLowerInvariant();
                    return lt == "1" || lt == "true" || lt == "si" || lt == "sí" || lt == "on";
                case "int":
                    // An int that does not parse falls back to 0, so 'abc' → 0. This TryParse uses
                    // the current culture.
                    return int.TryParse(texto, out var i) ? i : 0;
                case "number":
                    // Decimals parse with invariant culture, so '1.5' → 1.5. A failure falls back
                    // to 0 typed as decimal, so the parameter stays numeric.
                    return decimal.TryParse(texto, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out var d) ? d : (decimal)0;
                default:
                    return texto;
            }
        }
    }
}
