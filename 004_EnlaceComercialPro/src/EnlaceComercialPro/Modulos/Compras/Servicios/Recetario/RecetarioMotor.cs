/*
 * Builds an in-memory costing engine for recipe supplies. CargarAsync reads the supply catalogue,
 * each supply's unit equivalences and its price data into three dictionaries keyed by supply ID.
 * The instance methods then cost quantities and whole recipes from those dictionaries, and only
 * the recipe rows are queried again. Supplier choice comes from ProveedoresAsync, which
 * CargarAsync calls for the distinct product IDs linked to supplies and which also works on its
 * own. ExistenciasAsync is a separate static read of free stock, and every query accepts an
 * optional transaction so the whole load can run inside the caller's.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

/// <summary>
/// Carga insumos, equivalencias y precios como datos.
/// </summary>
public sealed class RecetarioMotor
{
    /// <summary>
    /// One supply catalogue row. When ProductID is null the supply gets no supplier price in
    /// CargarAsync. UnidadPrecio is the unit its price refers to and is the target unit of every
    /// conversion in Linea and EnUnidadPrecio.
    /// </summary>
    public sealed class InsumoRow
    {
        public int InsumoID { get; set; }
        public string Nombre { get; set; } = "";
        public string UnidadPrecio { get; set; } = "PZA";
        public int? ProductID { get; set; }
        public decimal? FactorCompra { get; set; }
        public bool CompraMenor { get; set; }
        public bool Activo { get; set; }
        public string? ProductoClave { get; set; }
        public string? ProductoNombre { get; set; }
    }

    /// <summary>
    /// Result of ProveedoresAsync for one product. Every requested product gets an instance, and
    /// its supplier fields stay null when it has neither an active supplier relation nor a
    /// confirmed purchase.
    /// </summary>
    public sealed class ProveedorProducto
    {
        public int ProductID { get; set; }
        public int? ProveedorID { get; set; }
        public string? Proveedor { get; set; }
        /// <summary>"SELECCIONADO" / "PROVEEDOR_DEL_PRODUCTO" / "MEJOR_COSTO".</summary>
        public string? Criterio { get; set; }
        public decimal? PrecioLista { get; set; }
        public decimal? UltimaCompra { get; set; }
        public string? ProveedorCompra { get; set; }
        /// <summary>Tasa del IVA del producto.</summary>
        public decimal? TasaIva { get; set; }
    }

    private readonly Dictionary<int, InsumoRow> insumosPorId = new();
    /// <summary>
    /// Per supply, maps a unit code to its conversion factor and kg-weight flag, with codes
    /// compared case-insensitively. Supplies without equivalences have no entry here, and the
    /// lookups then pass null to RecetarioCalculo.
    /// </summary>
    private readonly Dictionary<int, Dictionary<string, (decimal Factor, bool Peso)>> equivalencias = new();
    private readonly Dictionary<int, PrecioInsumo> preciosPorInsumo = new();

    /// <summary>
    /// These properties hand out the live dictionaries, so anything a caller changes through them
    /// is what Linea and the recipe costing see afterwards.
    /// </summary>
    public Dictionary<int, InsumoRow> Insumos => insumosPorId;
    public Dictionary<int, Dictionary<string, (decimal Factor, bool Peso)>> Equiv => equivalencias;
    public Dictionary<int, PrecioInsumo> Precios => preciosPorInsumo;

    /// <summary>Carga el motor completo.</summary>
    public static async Task<RecetarioMotor> CargarAsync(SqlConnection db, SqlTransaction? tx = null)
    {
        var m = new RecetarioMotor();

        var insumos = await db.QueryAsync<InsumoRow>(@"
            SELECT InsumoID, Nombre, UnidadPrecio, ProductID, FactorCompra, CompraMenor, Activo,
                   ProductoClave, ProductoNombre
            FROM dbo.Catalogo_Insumos;", transaction: tx);
        // A repeated InsumoID would keep the last row read.
        foreach (var i in insumos) m.Insumos[i.InsumoID] = i;

        foreach (var e in await db.QueryAsync<(int Id, string Codigo, decimal Factor, bool Peso)>(@"
            SELECT InsumoID, Codigo, Factor, EsPesoKg FROM dbo.Catalogo_Insumos_Unidades;", transaction: tx))
        {
            // The inner dictionary is created the first time a supply shows up. A repeated unit
            // code for the same supply overwrites the earlier factor.
            if (!m.Equiv.TryGetValue(e.Id, out var d))
                m.Equiv[e.Id] = d = new Dictionary<string, (decimal, bool)>(StringComparer.OrdinalIgnoreCase);
            d[e.Codigo] = (e.Factor, e.Peso);
        }

        // Takes, per product, the confirmed reception line with the highest RecepcionDetID that
        // has a price, joins it to the supplier's name, and indexes the rows by the first column.
        var ultimo = (await db.QueryAsync<(int InsumoId, decimal Precio, int ProveedorID, string Proveedor)>(@"
            WITH u AS (
                SELECT d.ProductID, d.PrecioUnitario, c.ProveedorID,
                       ROW_NUMBER() OVER (PARTITION BY d.ProductID ORDER BY d.RecepcionDetID DESC) AS rn
                FROM dbo.Compras_Recepciones_Det d
                JOIN dbo.Compras_Recepciones c ON c.RecepcionID = d.RecepcionID
                WHERE c.Estatus = N'CONFIRMADA' AND d.ProductID IS NOT NULL AND d.PrecioUnitario IS NOT NULL
            )
            SELECT u.ProductID, u.PrecioUnitario, u.ProveedorID, p.Nombre AS Proveedor
            FROM u JOIN dbo.Compras_Proveedores p ON p.ProveedorID = u.ProveedorID WHERE u.rn = 1;", transaction: tx))
            .ToDictionary(f => f.InsumoId);

        // Only supplies linked to a product are sent. Distinct matters because several supplies
        // can share one product, and an empty list makes ProveedoresAsync return without querying.
        var prodIds = m.Insumos.Values.Where(i => i.ProductID.HasValue).Select(i => i.ProductID!.Value).Distinct().ToList();
        var provMap = await ProveedoresAsync(db, prodIds, tx);

        foreach (var i in m.Insumos.Values)
        {
            decimal? precio = null; string? prov = null; decimal? hUlt = null; string? provUlt = null;
            // A supply with no product, or a product missing from provMap, keeps all four values
            // null.
            if (i.ProductID is { } pid && provMap.TryGetValue(pid, out var pp))
            {
                // Only strictly positive amounts are kept, because a null or zero price fails the
                // pattern "is > 0". In that case precio stays null rather than becoming 0.
                if (pp.PrecioLista is > 0) { precio = pp.PrecioLista; prov = pp.Proveedor; }
                if (pp.UltimaCompra is > 0) { hUlt = pp.UltimaCompra; provUlt = pp.ProveedorCompra; }
            }

            // When no entry exists, fu is the default tuple with InsumoId 0. The next call uses
            // that 0 to pass a null price and a false match flag instead of zeros.
            ultimo.TryGetValue(i.ProductID ?? 0, out var fu);
            m.Precios[i.InsumoID] = ResolverPrecio(
                i.FactorCompra, precio, prov,
                hUlt, provUlt,
                fu.InsumoId > 0 ? fu.Precio : null, fu.Proveedor,
                fu.InsumoId > 0 && i.ProductID is { } cp && provMap.TryGetValue(cp, out var cq) && cq.ProveedorID == fu.ProveedorID);
        }

        return m;
    }

    /// <summary>La línea de costo de un insumo a una cantidad en una unidad.</summary>
    public LineaCosto Linea(int insumoId, decimal cantidad, string unidad)
    {
        // An unknown supply does not throw. It yields a line flagged SinPrecio that keeps the
        // requested quantity and unit.
        if (!Insumos.TryGetValue(insumoId, out var ins))
            return new LineaCosto { Cantidad = cantidad, Unidad = unidad, SinPrecio = true };

        // d stays null when the supply has no equivalences. A missing price is replaced by an
        // empty PrecioInsumo, so RecetarioCalculo.Linea always receives an object.
        Equiv.TryGetValue(insumoId, out var d);
        return CostoLinea(cantidad, unidad, ins.UnidadPrecio, d,
                                      Precios.TryGetValue(insumoId, out var p) ? p : new PrecioInsumo());
    }

    /// <summary>La cantidad expresada en la unidad del precio del insumo, o null si no se sabe convertir.</summary>
    public decimal? EnUnidadPrecio(int insumoId, decimal cantidad, string unidad)
    {
        if (!Insumos.TryGetValue(insumoId, out var ins))
            return null;

        Equiv.TryGetValue(insumoId, out var d);
        // A null factor means no known conversion, so the method returns null instead of a guessed
        // amount. Otherwise, for example, a factor of 0.5 turns a quantity of 4 into 2.
        var factor = Factor(unidad, ins.UnidadPrecio, d, out _);
        return factor is null ? null : cantidad * factor.Value;
    }

    /// <summary>Costo de muchas recetas.</summary>
    public async Task<Dictionary<int, (string Nombre, int Insumos, CostoReceta Costo)>> CostosRecetasAsync(
        SqlConnection db, IEnumerable<int> ids, SqlTransaction? tx = null)
    {
        // Duplicates are removed before building the IN list. An empty list returns an empty
        // result without touching the database.
        var ids2 = ids.Distinct().ToList();
        var rc = new Dictionary<int, (string Nombre, int Insumos, CostoReceta Costo)>();
        if (ids2.Count == 0) return rc;

        // Dapper expands @l into one parameter per ID. IDs with no recipe row never appear in the
        // result.
        var recetas = await db.QueryAsync<(int Id, string Nombre, int Insumos)>(@"
            SELECT r.RecetaID, r.Nombre,
                   (SELECT COUNT(*) FROM dbo.Catalogo_Insumos_Recetas_Det d WHERE d.RecetaID=r.RecetaID)
            FROM dbo.Catalogo_Insumos_Recetas r WHERE r.RecetaID IN @l;", new { l = ids2 }, transaction: tx);

        // Detail rows come back in InsumoID order within each recipe, grouped by recipe. A recipe
        // without rows gets an empty sequence from the lookup instead of an exception.
        var filas = (await db.QueryAsync<(int RecetaId, int InsumoId, decimal Cantidad, string Unidad)>(@"
            WITH orden AS (SELECT r.RecetaID, r.Cantidad, r.UnidadCodigo, r.InsumoID,
                                  ROW_NUMBER() OVER (PARTITION BY r.RecetaID ORDER BY r.InsumoID) AS rn
                           FROM dbo.Catalogo_Insumos_Recetas_Det r
                           WHERE r.RecetaID IN @l)
            SELECT RecetaID, InsumoID, Cantidad, UnidadCodigo FROM orden ORDER BY RecetaID, rn;", new { l = ids2 }, transaction: tx))
            .ToLookup(x => x.RecetaId);

        foreach (var (id, nombre, insumos) in recetas)
        {
            // Each detail row is costed through Linea, so a row whose supply is unknown becomes a
            // SinPrecio line. The row count from the first query is passed along with the lines.
            rc[id] = (nombre, insumos, Totalizar(filas[id].Select(x => Linea(x.InsumoId, x.Cantidad, x.Unidad)).ToList(), insumos));
        }
        return rc;
    }

    /// <summary>Existencia disponible: la suma de las capas positivas en un almacén o en toda la red.</summary>
    public static async Task<Dictionary<int, decimal>> ExistenciasAsync(SqlConnection db, int depotId, IReadOnlyCollection<int> productIds,
        SqlTransaction? tx = null)
    {
        // An empty product list returns an empty dictionary without a query.
        if (productIds.Count == 0)
            return new Dictionary<int, decimal>();

        try
        {
            // A depotId of 0 sums across every depot; any other value keeps only products with
            // that DepotID. Only positive layers count, so layers of 5, -2 and 3 give 8. A product
            // with no positive layer is absent from the dictionary, and absence means no free
            // stock.
            return (await db.QueryAsync<(int ProductId, decimal Exist)>(@"
                SELECT p.ProductID, CAST(ISNULL(SUM(c.Cantidad),0) AS decimal(18,3))
                FROM dbo.Inventario_Capas c JOIN dbo.Inventario_Productos p ON p.ProductID=c.ProductID
                WHERE p.ProductID IN @productIds AND (@depotId=0 OR p.DepotID=@depotId) AND c.Cantidad>0
                GROUP BY p.ProductID;", new { depotId, productIds }, transaction: tx))
                .ToDictionary(f => f.ProductId, f => f.Exist);
        }
        catch (SqlException)
        {
            // Any SqlException yields an empty dictionary, which the caller cannot tell apart from
            // having no stock.
            return new Dictionary<int, decimal>();
        }
    }

    /// <summary>Proveedor por default y proveedor de última compra, por item.</summary>
    public static async Task<Dictionary<int, ProveedorProducto>> ProveedoresAsync(
        SqlConnection db, IReadOnlyCollection<int> productIds, SqlTransaction? tx = null)
    {
        var map = new Dictionary<int, ProveedorProducto>();
        // An empty product list returns an empty map before any query runs.
        if (productIds.Count == 0) return map;

        // The switch is on only when the PintaPreciosCompra setting converts to 1. A missing row
        // or a non-numeric value gives null, which becomes 0 and therefore false.
        var pintaPrecios = (await db.ExecuteScalarAsync<int?>(
            "SELECT TRY_CONVERT(int, Valor) FROM dbo.Sistema_Config WHERE Clave=N'PintaPreciosCompra'", transaction: tx) ?? 0) == 1;
        // columna is always one of these two fixed strings, and it is spliced into the SQL below.
        var columna = pintaPrecios ? "pp.PreciosConImpuestos" : "CAST(0 AS bit)";

        // Reads each active product-supplier relation whose supplier is active and resolves its
        // price in SQL. A parameter price of 1 or more is used as-is; a price below 1 multiplies
        // PrecioProducto, so 200 with 0.95 gives 190. Criterio is 1 when the pair is active in
        // Compras_Productos_Proveedor and 2 otherwise.
        var filas = (await db.QueryAsync<(int ProductID, int ProveedorID, string Proveedor, decimal Precio, int Criterio, int Disp)>(@"
            WITH comp AS (
                SELECT d.ProductID, rc.ProveedorID, d.PrecioUnitario, r.FechaRecepcion
                     , ROW_NUMBER() OVER (PARTITION BY d.ProductID ORDER BY r.FechaRecepcion DESC, d.RecepcionDetID DESC) AS rn
                FROM dbo.Compras_Recepciones_Det d
                JOIN dbo.Compras_Recepciones r ON r.RecepcionID = d.RecepcionID AND r.Estatus = N'CONFIRMADA'
                JOIN dbo.Compras_RecepcionesCompra_Det rcd ON rcd.RecepcionID = r.RecepcionID
                JOIN dbo.Compras_RecepcionesCompra rc ON rc.RecepcionCompraID = rcd.RecepcionCompraID
                WHERE d.ProductID IN @productIds AND d.PrecioUnitario IS NOT NULL AND d.PrecioUnitario > 0
            ),
            -- Precio con el que la vista pinta y ordena: a veces se sujeta de la Lista, y el IVA se calcula con su table precios y tasas al guardar. (Los precios de ELLAS están firmados como negativo, por eso va abs); a veces es un precio específico de la relación del proveedor con el producto.
            pr AS (
                SELECT pr.ProductID, pr.ProveedorID, pr.Activo, " + columna + @" AS ConImpuestos,
                       CASE
                         WHEN pr.PresentacionID IS NOT NULL AND ABS(pp.Precio) > 0
                           THEN CASE WHEN abs(pp.Precio) >= 1 THEN abs(pp.Precio) ELSE pr.PrecioProducto * abs(pp.Precio) END
                         -- El código pone el ENTERO de Factor ($CEROENT(PORNETO,2)); un Factor
                         -- fraccionario truncaba a 0 y se ganaba el precio de lista más bajo. — abs.
                         WHEN pr.PresentacionID IS NOT NULL AND ABS(pp.Precio) = 0
                           THEN pr.PrecioProducto * NULLIF(CAST(FLOOR(pr.PorNeto) AS decimal(18,4)), 0)
                         WHEN pr.PresentacionID IS NULL AND pp.Precio > 0
                           THEN CASE WHEN pp.Precio >= 1 THEN pp.Precio ELSE pr.PrecioProducto * pp.Precio END
                         ELSE pr.PrecioProducto
                       END AS Precio
                FROM dbo.Compras_Productos_Rel pr
                LEFT JOIN dbo.Compras_ProrrateoParametros pp ON pp.ParametroID = pr.ParametroID
                WHERE pr.ProductID IN @productIds AND pr.Activo = 1
            )
            SELECT pr.ProductID, pr.ProveedorID, p.Nombre AS Proveedor, pr.Precio
                 , CASE WHEN pp.ProveedorID IS NOT NULL THEN 1 ELSE 2 END AS Criterio
                 , CASE WHEN pr.Activo = 1 THEN 1 ELSE 0 END AS Disp
            FROM pr
            JOIN dbo.Compras_Proveedores p ON p.ProveedorID = pr.ProveedorID
            LEFT JOIN dbo.Compras_Productos_Proveedor pp ON pp.ProductID = pr.ProductID AND pp.ProveedorID = pr.ProveedorID AND pp.Activo = 1
            WHERE pr.Activo = 1 AND p.Activo = 1  -- el producto inactivo no tiene rel activa: no compite.
            ORDER BY pr.ProductID, CASE WHEN pp.ProveedorID IS NOT NULL THEN 0 ELSE 1 END, pr.Precio;", new { productIds }, transaction: tx))
            .ToLookup(f => f.ProductID);

        // Takes the newest confirmed reception line per product, by highest RecepcionDetID,
        // counting only positive prices. This becomes the last-purchase price and supplier.
        var ultima = (await db.QueryAsync<(int ProductID, decimal Precio, int ProveedorID, string Proveedor)>(@"
            WITH u AS (
                SELECT d.ProductID, d.PrecioUnitario, r.ProveedorID
                     , ROW_NUMBER() OVER (PARTITION BY d.ProductID ORDER BY d.RecepcionDetID DESC) AS rn
                FROM dbo.Compras_Recepciones_Det d
                JOIN dbo.Compras_Recepciones r ON r.RecepcionID = d.RecepcionID
                WHERE d.ProductID IN @productIds AND r.Estatus = N'CONFIRMADA'
                  AND d.PrecioUnitario IS NOT NULL AND d.PrecioUnitario > 0
            )
            SELECT u.ProductID, u.PrecioUnitario, u.ProveedorID, p.Nombre AS Proveedor
            FROM u JOIN dbo.Compras_Proveedores p ON p.ProveedorID = u.ProveedorID WHERE u.rn = 1;", new { productIds }, transaction: tx))
            .ToDictionary(f => f.ProductID);

        // Una tasa mayor a 1 viene en porcentaje.
        var ivaProd = (await db.QueryAsync<(int ProductID, decimal? Tasa)>(@"
            SELECT ip.ProductID,
                   CAST(ISNULL((SELECT TOP 1 f.Tasa FROM dbo.Catalogo_Productos_Impuestos x
                                JOIN dbo.Fiscal_ImpuestoTasas f ON f.ImpuestoTasaID = x.ImpuestoTasaID
                                WHERE x.ProductID = ip.ProductID AND f.ImpuestoID = 1 AND f.Activo = 1
                                ORDER BY x.ProductosImpuestosID),0)/1000000.0 AS decimal(10,4)) AS Tasa
            FROM dbo.Inventario_Productos ip WHERE ip.ProductID IN @productIds;", new { productIds }, transaction: tx))
            .ToDictionary(f => f.ProductID, f => f.Tasa is { } t ? (t > 1 ? t / 100m : t) : (decimal?)null);

        // The loop runs over the requested IDs rather than over query rows, so every requested
        // product gets an entry even when nothing was found. TasaIva is null for a product missing
        // from Inventario_Productos.
        foreach (var pid in productIds)
        {
            var p = new ProveedorProducto { ProductID = pid, TasaIva = ivaProd.TryGetValue(pid, out var tasa) ? tasa : null };

            // Primero el proveedor seleccionado; luego el de mayor disponibilidad; al final el más barato de todos.
            var dt = filas[pid].ToList();
            // On no match, FirstOrDefault on a value tuple returns the default with ProveedorID 0.
            // Each fallback below uses that 0 to detect an empty result.
            var pref = dt.Where(f => f.Criterio == 1).OrderBy(f => f.Precio)
                         .Select(f => (Fila: f, Criterio: "SELECCIONADO")).FirstOrDefault();
            // The second step takes the highest Disp and breaks ties by the lower price.
            if (pref.Fila.ProveedorID == 0)
                pref = dt.Where(f => f.Disp > 0).OrderByDescending(f => f.Disp).ThenBy(f => f.Precio)
                         .Select(f => (Fila: f, Criterio: "PROVEEDOR_DEL_PRODUCTO")).FirstOrDefault();
            // The last step takes the cheapest row among all the product's relations.
            if (pref.Fila.ProveedorID == 0)
                pref = dt.OrderBy(f => f.Precio)
                         .Select(f => (Fila: f, Criterio: "MEJOR_COSTO")).FirstOrDefault();

            // Supplier, list price and criterion all come from the same chosen row.
            if (pref.Fila.ProveedorID != 0)
                { p.ProveedorID = pref.Fila.ProveedorID; p.Proveedor = pref.Fila.Proveedor; p.PrecioLista = pref.Fila.Precio; p.Criterio = pref.Criterio; }

            // The last purchase is recorded whenever one exists, regardless of which supplier was
            // chosen above.
            if (ultima.TryGetValue(pid, out var u))
            {
                p.UltimaCompra = u.Precio; p.ProveedorCompra = u.Proveedor;
                // When no relation produced a supplier, the last-purchase supplier fills in with
                // criterion PROVEEDOR_DEL_PRODUCTO, and PrecioLista stays null.
                if (p.ProveedorID is null) { p.ProveedorID = u.ProveedorID; p.Proveedor = u.Proveedor; p.Criterio = "PROVEEDOR_DEL_PRODUCTO"; }
            }

            map[pid] = p;
        }
        return map;
    }
}
