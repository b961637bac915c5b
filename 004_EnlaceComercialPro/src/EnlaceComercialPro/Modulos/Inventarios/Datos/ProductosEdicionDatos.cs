/*
 * Reads and saves the tabs of the product edit page against SQL Server through Dapper. Each public
 * method either takes the caller's connection and optional transaction, or takes a connection
 * string and uses its own short-lived connection. The write methods share one pattern: open a
 * transaction, read the current values inside it so the caller can log them, apply the change,
 * then commit. When a precondition fails they roll back and return a marker result such as null,
 * zero or a result code. ProductoVivoAsync, ColumnasDescripcionSatAsync and the
 * SqlPrecioTipoClientePrevio query are reused by the write paths so that their locks and reads
 * fall inside the same transaction. Audit rows built from the returned previous values are written
 * later by InsertarBitacoraAsync, on a separate connection outside those transactions.
 */
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    /// <summary>
    /// Lector y guardador T-SQL de las tabs de la página de edición de producto
    /// (General, Precio general, Escalas, Precios diferenciados, Logística). Tablas legacy sin schema
    /// explícito. El acceso siempre es por el entero con la columna `...ID`. Las reglas de negocio
    /// (evaluación, qué se persiste, transiciones) viven en los gateways/manejadores.
    /// </summary>
    public static class ProductosEdicionDatos
    {
        /// <summary>
        /// GuardarPrecioTipoClienteAsync and EliminarPrecioTipoClienteAsync both run this query
        /// before they write. UPDLOCK with HOLDLOCK keeps the row or key range locked until the
        /// transaction ends, so the values read here cannot change, and a missing row cannot be
        /// inserted by another session, before the MERGE or DELETE that follows. The float casts
        /// fix the type in which the three columns are returned.
        /// </summary>
        private const string SqlPrecioTipoClientePrevio = @"
                    SELECT CAST(SalePrice AS float) AS SalePrice, CAST(SalePriceCostPercent AS float) AS SalePriceCostPercent,
                           CAST(SalePricePercent AS float) AS SalePricePercent
                    FROM orgProductCustomerTypeSalePrice WITH (UPDLOCK, HOLDLOCK)
                    WHERE ProductID = @id AND CustomerTypeID = @ct";

        /// <summary>Cuenta del producto si existe y no está eliminado (`ProductRemoved = 0`); 0 si no.
        /// Con `lockRow` bloquea la fila dentro de la transacción.</summary>
        public static Task<int> ProductoVivoAsync(SqlConnection db, long id, SqlTransaction? tx, bool lockRow = false) =>
            db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM orgProducts" + (lockRow ? " WITH (UPDLOCK, HOLDLOCK)" : "") + " WHERE ProductID = @id AND ProductRemoved = 0",
                new { id }, tx);

        /// <summary>`true` si el producto tiene movimientos.</summary>
        public static async Task<bool> TieneMovimientosAsync(SqlConnection db, long productId, SqlTransaction? tx = null) =>
            (await db.ExecuteScalarAsync<int>(
                $@"SELECT COUNT(1)
                  FROM chMovementsProductsWMS AS T1 INNER JOIN chMovementDocWMS AS T2 ON T1.MovementDocID = T2.MovementDocID
                  WHERE (T1.MovementType <> 0)
                    AND (T2.DocPending = 0)
                    AND ((T1.ProductID = @id))",
                new { id = productId }, tx)) > 0;

        /// <summary>Abre y cierra una conexión propia.</summary>
        public static async Task<bool> TieneMovimientosAsync(string cs, long productId)
        {
            // This overload passes no transaction and leaves the connection closed. Dapper opens
            // it for the single query and closes it again, and the using disposes it when the
            // method returns.
            using var db = new SqlConnection(cs);
            return await TieneMovimientosAsync(db, productId);
        }

        /// <summary>`true` si la `ClaveProdServ` existe en `satClaveProdServ` (insensible a mayúsculas/espacios).</summary>
        public static async Task<bool> ClaveProdServExisteAsync(SqlConnection db, string clave, SqlTransaction? tx = null) =>
            await db.ExecuteScalarAsync<int>(
                $"SELECT COUNT(1) FROM satClaveProdServ WHERE UPPER(LTRIM(RTRIM(ClaveProdServ))) = UPPER(LTRIM(RTRIM(@c)))",
                new { c = clave }, tx) > 0;

        /// <summary>`true` si la `ClaveUnidad` existe en `satClaveUnidad` (insensible a mayúsculas/espacios).
        /// Simétrico de la anterior.</summary>
        public static async Task<bool> ClaveUnidadExisteAsync(SqlConnection db, string clave, SqlTransaction? tx = null) =>
            await db.ExecuteScalarAsync<int>(
                $"SELECT COUNT(1) FROM satClaveUnidad WHERE UPPER(LTRIM(RTRIM(ClaveUnidad))) = UPPER(LTRIM(RTRIM(@c)))",
                new { c = clave }, tx) > 0;

        /// <summary>Abre y cierra una conexión propia (uso desde gateway). Espejo.</summary>
        public static async Task<bool> ClaveProdServExisteAsync(string cs, string clave)
        {
            // Follows the same pattern as the connection-string movement check: there is no
            // transaction, and Dapper opens the closed connection for this one query.
            using var db = new SqlConnection(cs);
            return await ClaveProdServExisteAsync(db, clave);
        }

        /// <summary>Espejo.</summary>
        public static async Task<bool> ClaveUnidadExisteAsync(string cs, string clave)
        {
            using var db = new SqlConnection(cs);
            return await ClaveUnidadExisteAsync(db, clave);
        }

        /// <summary>
        /// ¿Las tablas `satClaveProdServ`/`satClaveUnidad` tienen la columna `DescripcionSAT`? Corre en la misma transacción
        /// que el guardado general.
        /// </summary>
        public static async Task<(bool ProdServ, bool Unidad)> ColumnasDescripcionSatAsync(SqlConnection db, SqlTransaction tx)
        {
            // COL_LENGTH returns NULL when the table or column does not exist, so each flag is 1
            // only when the DescripcionSAT column is present. The query reads only metadata and
            // always yields exactly one row, so QueryFirstAsync always has a row to map.
            const string sql = $@"
                SELECT
                    CASE WHEN COL_LENGTH('satClaveProdServ','DescripcionSAT') IS NULL THEN 0 ELSE 1 END AS ProdServ,
                    CASE WHEN COL_LENGTH('satClaveUnidad','DescripcionSAT') IS NULL THEN 0 ELSE 1 END AS Unidad";
            // The tuple is mapped by position: the first column is ProdServ and the second is
            // Unidad. When the call comes from the connection-string overload, tx is null here.
            var fila = await db.QueryFirstAsync<(int, int)>(sql, null, tx);
            return (fila.Item1 == 1, fila.Item2 == 1);
        }

        /// <summary>Abre y cierra una conexión propia (uso desde gateway).</summary>
        public static async Task<(bool ProdServ, bool Unidad)> ColumnasDescripcionSatAsync(string cs)
        {
            using var db = new SqlConnection(cs);
            // The check runs outside any transaction, on its own connection, which Dapper opens
            // for the query.
            return await ColumnasDescripcionSatAsync(db, null);
        }

        /// <summary>1 fila del `TipoActual`. `null` si el producto no existe.</summary>
        public static async Task<ProductoTipoActual?> TipoActualAsync(string cs, long id)
        {
            // The grouped count over orgProductsWMS is LEFT JOINed to the product, giving
            // CountAtoms. COALESCE turns a product with no such rows into 0 instead of NULL; for
            // example, a product with 3 rows in orgProductsWMS gets CountAtoms 3. There is no
            // ProductRemoved filter, so removed products are returned too. The column aliases map
            // onto ProductoTipoActual properties by name.
            const string sql = $@"
                SELECT A.ProductID AS Id, ProductTypeID AS ProductTypeId, wf2HPosition AS EF2Position, wf2HPC AS EF2Pc,
                       CAST(COALESCE(X.CnsItems,0) AS int) AS CountAtoms, CAST(SalePrice AS float) AS SalePrice
                FROM orgProducts AS A
                LEFT OUTER JOIN (SELECT CAST(COUNT(1) AS bigint) AS CnsItems, ProductID FROM orgProductsWMS GROUP BY ProductID) AS X ON A.ProductID = X.ProductID
                WHERE A.ProductID = @id";
            using var db = new SqlConnection(cs);
            // QueryFirstOrDefaultAsync gives null when no orgProducts row has this id.
            return await db.QueryFirstOrDefaultAsync<ProductoTipoActual>(sql, new { id });
        }

        /// <summary>`SELECT COUNT(1) FROM orgProductsWMS WHERE ProductID = @id`. 0 si sin átomos.</summary>
        public static async Task<int> ComponentesAsync(string cs, long id)
        {
            // SQL returns the count as bigint, and ExecuteScalarAsync<int> converts it to int. A
            // product with no rows yields 0.
            const string sql = $"SELECT CAST(COUNT(1) AS bigint) AS CnsItems FROM orgProductsWMS WHERE ProductID = @id";
            using var db = new SqlConnection(cs);
            return await db.ExecuteScalarAsync<int>(sql, new { id });
        }

        /// <summary>
        /// 1 transacción: bloquea la clave, rechaza la clave si otro producto ya la usa, lee los datos previos y
        /// actualiza la identidad del producto. `NoEncontrado` si el UPDATE no afectó filas.
        /// </summary>
        public static async Task<(ResultadoGeneral Resultado, ProductoGeneralPrevio? Previo)> GuardarGeneralAsync(string cs, long id, ProductoGeneralValores v)
        {
            // The connection is opened explicitly because BeginTransactionAsync needs an open
            // connection. From here on, every command must pass tx, because SqlClient rejects
            // commands on a connection that has a pending transaction but are not enlisted in it.
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();

            // sp_getapplock with LockOwner 'Transaction' holds an exclusive named lock until
            // commit or rollback, so concurrent saves using the same key run one after another.
            // Because the key is upper-cased in the resource name, "abc" and "ABC" compete for the
            // same lock.
            await db.ExecuteAsync(
                $"EXEC sp_getapplock @Resource = @r, @LockMode = 'Exclusive', @LockOwner = 'Transaction'",
                new { r = "ProductKey:" + v.ProductKey.ToUpperInvariant() }, tx);

            // Finds other products that hold this key in orgProductKeys. Rows are sorted newest
            // BeginAtDate first, so previos[0] is the most recent holder, and ProductId <> @id
            // leaves out the product's own rows.
            var previos = (await db.QueryAsync<(long Key, DateTime? BeginAtDate)>(
                $"SELECT ProductId AS [Key], BeginAtDate FROM orgProductKeys WHERE ProductKey = @pk AND ProductId <> @id ORDER BY BeginAtDate DESC",
                new { pk = v.ProductKey, id }, tx)).ToList();
            // If any other product holds the key, the save is rejected before anything is written,
            // and rolling back releases the application lock.
            if (previos.Count > 0)
            {
                await tx.RollbackAsync();
                // Only the newest holder decides the result. If its BeginAtDate is present and
                // differs from the sentinel date compared here, the result is
                // BloqueadoPorReciente; if it is null or equals that sentinel, the result is
                // ClaveDuplicada. Neither case returns previous values.
                bool reciente = previos[0].BeginAtDate.HasValue && previos[0].BeginAtDate!.Value != new DateTime(1900, 1, 1);
                return reciente ? (ResultadoGeneral.BloqueadoPorReciente, null) : (ResultadoGeneral.ClaveDuplicada, null);
            }

            // Datos actuales ANTES del UPDATE (para la bitácora).
            ProductoGeneralPrevio? previo = await db.QueryFirstOrDefaultAsync<ProductoGeneralPrevio>(
                $"SELECT ProductName, ProductDescription, Category1, Category2, Category3, Category4, ProductTypeID, ProductIsService, AvailableForSale, CanSaleNegative FROM orgProducts WHERE ProductID = @id",
                new { id }, tx);
            (bool prodTieneClave, bool unidadTieneClave) = await ColumnasDescripcionSatAsync(db, tx);
            // The SET clauses for ClaveProdServ and ClaveUnidad are added only when the matching
            // DescripcionSAT check returned true. For example, (true, false) yields ",
            // ClaveProdServ=@cps"; when a flag is false, that code is not written even though its
            // parameter is still passed.
            string setDescSat = (prodTieneClave ? ", ClaveProdServ=@cps" : "") + (unidadTieneClave ? ", ClaveUnidad=@cu" : "");
            // Both UPDATE statements go in one batch, and the returned count is the total across
            // both. The first statement changes orgProducts only for a row that is not removed;
            // the second changes orgProductsInventory only when the first changed a row.
            int filas = await db.ExecuteAsync(
                "UPDATE orgProducts SET ProductName=@pn, ProductKey=@pk, ProductDescription=@pd, BarCode=@bc, Category1=@c1, Category2=@c2, Category3=@c3, Category4=@c4, ProductTypeID=@pt, ProductIsService=@pis, AvailableForSale=@afs, CanSaleNegative=@csn WHERE ProductID=@id AND ProductRemoved = 0;"
                + " IF @@ROWCOUNT > 0 UPDATE orgProductsInventory SET Unit=@u, SKUCode=@sku, GTIN=@gtin"
                + setDescSat + " WHERE ProductId=@id",
                new
                {
                    id,
                    pn = v.ProductName,
                    pk = v.ProductKey,
                    pd = v.ProductDescription,
                    bc = v.BarCode,
                    c1 = v.Category1,
                    c2 = v.Category2,
                    c3 = v.Category3,
                    c4 = v.Category4,
                    pt = v.ProductTypeID,
                    pis = v.ProductIsService,
                    afs = v.AvailableForSale,
                    csn = v.CanSaleNegative,
                    cps = v.ClaveProdServ,
                    cu = v.ClaveUnidad,
                    u = v.Unit,
                    sku = v.SKUCode,
                    gtin = v.GTIN
                }, tx);
            // The count is 0 only when orgProducts had no live row for this id. In that case the
            // rollback releases the lock.
            if (filas == 0)
            {
                await tx.RollbackAsync();
                return (ResultadoGeneral.NoEncontrado, null);
            }
            // Committing makes both updates permanent and releases the application lock. The
            // returned previo is the snapshot taken before the UPDATE.
            await tx.CommitAsync();
            return (ResultadoGeneral.Ok, previo);
        }

        /// <summary>UPDATE `orgProductsWms`. Devuelve `(filas, Previo)` — `Previo` es la lectura de los valores ACTUALES
        /// justo antes del UPDATE; `null` si la fila no existía.</summary>
        public static async Task<(int filas, ProductoLogisticaPrevio? previo)> GuardarLogisticaAsync(string cs, long id, ProductoLogisticaValores v)
        {
            // The connection is never opened explicitly and no transaction is used. Dapper opens
            // and closes it per command, so the SELECT and the UPDATE run as separate autocommit
            // statements.
            using var db = new SqlConnection(cs);
            ProductoLogisticaPrevio? previo = await db.QueryFirstOrDefaultAsync<ProductoLogisticaPrevio>(
                $"SELECT ProductWeight, ProductWidth, ProductHeight, ProductLength, ProductVolume, Packaging, QtyPerBox, BoxesPerPallet, UseShipping, WeeksToDeliver, ReorderEveryXDays, QtyMinimum, QtyMax, MaterialPeligroso, CveMaterialPeligroso, Embalaje, DescripEmbalaje FROM orgProductsWMS WHERE ProductID = @id",
                new { id });
            // @pv is bound twice, to ProductVolume and to PreviousDimensions. If no orgProductsWms
            // row has this id, filas is 0 and no row is inserted.
            int filas = await db.ExecuteAsync(
                $"UPDATE orgProductsWms SET ProductWeight=@pw, ProductWidth=@pwid, ProductHeight=@ph, ProductLength=@pl, ProductVolume=@pv, Packaging=@pkg, QtyPerBox=@qpb, BoxesPerPallet=@bpp, UseShipping=@us, WeeksToDeliver=@wd, ReorderEveryXDays=@red, QtyMinimum=@qmin, QtyMax=@qmax, MaterialPeligroso=@mp, CveMaterialPeligroso=@cmp, Embalaje=@em, DescripEmbalaje=@dem, PreviousDimensions=@pv WHERE ProductId=@id",
                new
                {
                    id,
                    pw = v.ProductWeight,
                    pwid = v.ProductWidth,
                    ph = v.ProductHeight,
                    pl = v.ProductLength,
                    pv = v.ProductVolume,
                    pkg = v.Packaging,
                    qpb = v.QtyPerBox,
                    bpp = v.BoxesPerPallet,
                    us = v.UseShipping,
                    wd = v.WeeksToDeliver,
                    red = v.ReorderEveryXDays,
                    qmin = v.QtyMinimum,
                    qmax = v.QtyMax,
                    mp = v.MaterialPeligroso,
                    cmp = v.CveMaterialPeligroso,
                    em = v.Embalaje,
                    dem = v.DescripEmbalaje
                });
            // The caller can tell a missing row from a saved one because filas is 0 and previo is
            // null.
            return (filas, previo);
        }

        /// <summary>
        /// Lee los datos previos del precio (`null` si el producto no existe; entonces no se guarda nada) y actualiza
        /// el precio general. Devuelve los datos previos + las filas afectadas.
        /// </summary>
        public static async Task<(object? Envoltorio, int Filas)> GuardarPrecioGeneralAsync(string cs, long id, decimal price, decimal promo, DateTime? from, DateTime? until)
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();

            // Mapping to object makes Dapper return a dynamic row holding the five orgProducts
            // columns. That row serves both as the existence check and as the previous values.
            // This read has no lock hints, so it relies only on the transaction's default
            // isolation.
            object? envoltorio = await db.QueryFirstOrDefaultAsync<object?>(
                $"SELECT SalePriceIsSpecial, UseShipping, Price, PaymentDays, IncludeTax FROM orgProducts WHERE ProductID = @id",
                new { id }, tx);
            // A null row means orgProducts has no row for this id. Nothing is updated and (null,
            // 0) is returned.
            if (envoltorio == null)
            {
                await tx.RollbackAsync();
                return (null, 0);
            }

            // The two flags are computed in SQL from the parameters. SalePriceIsSpecial is 1 only
            // when both from and until are given, and SalePriceSpecialAsPercent is 1 when promo is
            // not zero. Example: price 100, promo 10, from set and until null give
            // SalePriceIsSpecial 0, SalePriceSpecialAsPercent 1 and SalePriceAsPercent 10.
            int filas = await db.ExecuteAsync(
                ($"UPDATE orgProductsInventory SET SalePrice=@price, SalePriceIsSpecial=CASE WHEN @from IS NOT NULL AND @until IS NOT NULL THEN 1 ELSE 0 END, SalePriceDate=@from,"
                + $" SalePriceEndDate=@until, SalePriceSpecialAsPercent=CASE WHEN @promo <> 0 THEN 1 ELSE 0 END, SalePriceAsPercent=@promo WHERE ProductId=@id"),
                new { id, price, promo, from, until }, tx);

            // The commit runs even when filas is 0, which happens when orgProductsInventory has no
            // row for an id that does exist in orgProducts.
            await tx.CommitAsync();
            return (envoltorio, filas);
        }

        /// <summary>Reemplaza todas las escalas de volumen del producto en una transacción.</summary>
        /// <remarks>Devuelve las escalas viejas del producto; <c>null</c> si el producto no existe o está eliminado.</remarks>
        public static async Task<List<EscalaVolumenPrevia>?> ReemplazarEscalasAsync(string cs, long id, IReadOnlyList<EscalaVolumenValores> escalas)
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();

            // lockRow true puts UPDLOCK/HOLDLOCK on the product row. Two replacements for the same
            // product therefore run one after the other here instead of interleaving their DELETE
            // and INSERT statements.
            if (await ProductoVivoAsync(db, id, tx, true) == 0)
            {
                await tx.RollbackAsync();
                return null;
            }
            // The existing tiers are read in VolumenHasta order before they are deleted, so they
            // can be returned for the audit log.
            List<EscalaVolumenPrevia> previo = (await db.QueryAsync<EscalaVolumenPrevia>(
                $"SELECT VolumenHasta, VolumenPrecio, CostoPorcentaje, PrecioPorcentaje FROM orgProductVolumeSalePrice WHERE ProductId = @id ORDER BY VolumenHasta",
                new { id }, tx)).ToList();
            // Tiers are replaced by deleting all of them and inserting the new list, not by
            // comparing the two. An empty escalas list leaves the product with no tiers, and the
            // code does not check for duplicate VolumeUntil values.
            await db.ExecuteAsync(
                $"DELETE FROM orgProductVolumeSalePrice WHERE ProductId = @id",
                new { id }, tx);
            // Each tier is inserted separately, in input order. If any INSERT throws, the method
            // exits before the commit, and disposing the uncommitted transaction rolls back, so
            // the deleted tiers come back.
            foreach (EscalaVolumenValores escala in escalas)
            {
                await db.ExecuteAsync(
                    $"INSERT INTO orgProductVolumeSalePrice (ProductId, VolumenHasta, VolumenPrecio, CostoPorcentaje, PrecioPorcentaje) VALUES (@id, @vu, @price, @cp, @spp)",
                    new { id, vu = escala.VolumeUntil, price = escala.Price, cp = escala.CostPerc, spp = escala.SalePricePercent }, tx);
            }
            await tx.CommitAsync();
            // When the product exists but had no tiers, the result is an empty list, not null.
            return previo;
        }

        /// <summary>Lee las escalas actuales.</summary>
        public static async Task<IEnumerable<object>> EscalasVolumenAsync(string cs, long id)
        {
            // Uses the same columns and order as the previous-tier read in ReemplazarEscalasAsync,
            // returned as dynamic rows.
            const string sql = $"SELECT VolumenHasta, VolumenPrecio, CostoPorcentaje, PrecioPorcentaje FROM orgProductVolumeSalePrice WHERE ProductId = @id ORDER BY VolumenHasta";
            using var db = new SqlConnection(cs);
            return await db.QueryAsync<object>(sql, new { id });
        }

        /// <summary>Lee la lista de tipos de cliente `cliVwForProducts`.</summary>
        public static async Task<IEnumerable<object>> TiposClienteAsync(string cs)
        {
            // Each row has Id and Text properties, and rows are sorted by CustomerType name.
            const string sql = $"SELECT CustomerTypeID AS Id, CustomerType AS Text FROM cliVwForProducts ORDER BY CustomerType";
            using var db = new SqlConnection(cs);
            return await db.QueryAsync<object>(sql);
        }

        /// <summary>Precios por tipo de cliente del producto.</summary>
        public static async Task<IEnumerable<object>> PreciosTipoClienteAsync(string cs, long id)
        {
            // Only customer types that have a stored price for this product come back; a type with
            // no row is simply absent.
            const string sql = $"SELECT CustomerTypeID AS CustomerTypeId, CAST(SalePrice AS float) AS SalePrice, CAST(SalePriceCostPercent AS float) AS SalePriceCostPercent, CAST(SalePricePercent AS float) AS SalePricePercent FROM orgProductCustomerTypeSalePrice WHERE ProductID = @id";
            using var db = new SqlConnection(cs);
            return await db.QueryAsync<object>(sql, new { id });
        }

        /// <summary>`true` si el tipo de cliente existe.</summary>
        public static async Task<bool> TipoClienteExisteAsync(string cs, long customerTypeId)
        {
            // Counts rows for this customer type in cliVwForProducts, the same list that
            // TiposClienteAsync reads.
            const string sql = $"SELECT COUNT(1) FROM cliVwForProducts WHERE CustomerTypeID = @ct";
            using var db = new SqlConnection(cs);
            return await db.ExecuteScalarAsync<int>(sql, new { ct = customerTypeId }) > 0;
        }

        /// <summary>`false` si el producto no existe o está eliminado. Los datos previos describen cómo estaba la fila
        /// antes del cambio, o null si no existía.</summary>
        public static async Task<(bool, PrecioTipoClientePrevio?)> GuardarPrecioTipoClienteAsync(string cs, long id, long ct, decimal sp, decimal cp, decimal pct)
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();

            // The product check and lock happen inside the transaction. A missing or removed
            // product returns (false, null) and nothing is written.
            if (await ProductoVivoAsync(db, id, tx, true) == 0)
            {
                await tx.RollbackAsync();
                return (false, null);
            }
            // A null previo means no price existed for this product and customer type, so the
            // MERGE below takes its INSERT branch; otherwise it takes the UPDATE branch. The lock
            // taken by the shared query keeps that choice valid until the commit.
            PrecioTipoClientePrevio? previo = await db.QueryFirstOrDefaultAsync<PrecioTipoClientePrevio>(
                SqlPrecioTipoClientePrevio,
                new { id, ct }, tx);
            // The MERGE inserts or updates the row keyed on (ProductID, CustomerTypeID). The lock
            // hint on the target stops two sessions from both taking the NOT MATCHED branch for
            // the same pair. The closing semicolon is required because T-SQL needs MERGE to end
            // with one.
            await db.ExecuteAsync(
                ($"MERGE INTO orgProductCustomerTypeSalePrice WITH (UPDLOCK, HOLDLOCK) AS T"
                + $" USING (SELECT @id AS ProductID, @ct AS CustomerTypeID, @sp AS SalePrice, @cp AS SalePriceCostPercent, @pct AS SalePricePercent) AS S"
                + $" ON T.ProductID = S.ProductID AND T.CustomerTypeID = S.CustomerTypeID"
                + $" WHEN MATCHED THEN UPDATE SET SalePrice=S.SalePrice, SalePriceCostPercent=S.SalePriceCostPercent, SalePricePercent=S.SalePricePercent"
                + $" WHEN NOT MATCHED THEN INSERT (ProductID, CustomerTypeID, SalePrice, SalePriceCostPercent, SalePricePercent) VALUES (S.ProductID, S.CustomerTypeID, S.SalePrice, S.SalePriceCostPercent, S.SalePricePercent);"),
                new { id, ct, sp, cp, pct }, tx);
            await tx.CommitAsync();
            return (true, previo);
        }

        /// <summary>DELETE del precio por tipo de cliente. Devuelve las filas borradas y los datos previos.</summary>
        public static async Task<(int Filas, PrecioTipoClientePrevio? Previo)> EliminarPrecioTipoClienteAsync(string cs, long id, long ct)
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();

            // Unlike the save path, this method does not call ProductoVivoAsync, so prices of
            // removed products can also be deleted. The previous values are read under the shared
            // query's lock.
            PrecioTipoClientePrevio? previo = await db.QueryFirstOrDefaultAsync<PrecioTipoClientePrevio>(
                SqlPrecioTipoClientePrevio,
                new { id, ct }, tx);
            // filas is 0 and previo is null when no price existed for this pair. The transaction
            // commits either way.
            int filas = await db.ExecuteAsync(
                $"DELETE FROM orgProductCustomerTypeSalePrice WHERE ProductID = @id AND CustomerTypeID = @ct",
                new { id, ct }, tx);
            await tx.CommitAsync();
            return (filas, previo);
        }

        /// <summary>INSERT de N filas de bitácora en `EditDetailsPriceChanges` (una ejecución por fila).</summary>
        public static async Task InsertarBitacoraAsync(string cs, IEnumerable<object> filas)
        {
            using var db = new SqlConnection(cs);
            // Given a sequence of parameter objects, Dapper runs the INSERT once per element, so
            // each element needs properties named like the ten parameters. An empty sequence
            // inserts nothing. No transaction is used, so rows inserted before a failing one stay
            // in the table.
            await db.ExecuteAsync(
                $"INSERT INTO dbo.[EditDetailsPriceChanges] ([ChangedAt], [AppID], [AppUser], [InDb], [ServiceName], [ActionName], [Description], [ObjectType], [ObjectName], [DescEvt]) VALUES (@ChangedAt, @AppID, @AppUser, @InDb, @ServiceName, @ActionName, @Description, @ObjectType, @ObjectName, @DescEvt)",
                filas);
        }
    }
}
