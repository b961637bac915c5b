/*
 * Static Dapper helpers that each run one SQL Server statement against a connection the caller
 * supplies, covering recipes with their ingredient lines and raw materials with their supplier
 * quotes, packaging equivalences and usages. Reads return flat rows: `IngRow` and `RecetaRow` for
 * recipes, plain strings, tuples or dynamic rows elsewhere. Several writes take an optional
 * transaction so the caller can group them. For example, a recipe edit runs
 * `ActualizarRecetaAsync`, then `BorrarIngredientesAsync`, then `InsertarIngredientesAsync` under
 * one transaction. Marking a new quote as preferred runs `QuitarPreferidaAsync` before
 * `InsertarCotizacionAsync`. No method keeps state between calls, so these ordering rules belong
 * to the caller.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;

using Dapper;


namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// `Conexion` returns a new `SqlConnection` that is not yet open, and the caller owns it and must
/// dispose it. Dapper opens a closed connection for the length of a single call. A transaction,
/// however, needs the caller to open the connection first and pass the same connection and
/// transaction to every grouped method.
/// </summary>
public static partial class RecetarioDatos
{
    /// <summary>Conexión a la DB de los insumos.</summary>
    public static Microsoft.Data.SqlClient.SqlConnection Conexion(IConnectionStringAccessor cs) =>
        new(cs.GetConexionIBC());

    /// <summary>
    /// `OBJECT_ID` with type 'U' yields NULL unless a user table named dbo.Receta exists, so the
    /// CASE returns 0 or 1 and the method returns true only on 1. A caller can check this before
    /// touching any recipe query on a database that lacks the table.
    /// </summary>
    public static async Task<bool> TablaRecetarioAsync(System.Data.IDbConnection db) =>
        (await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN OBJECT_ID('dbo.Receta','U') IS NULL THEN 0 ELSE 1 END")) == 1;

    /// <summary>Cada línea de insumo de cada receta activa (subreceta→producto). El costeo se construye
    /// recursivamente (en memoria) sobre el conjunto: los headers solo dan los subtotales en orden topológico,
    /// lo que bastaba para una jerarquía de un nivel pero no para llegar a insumo/producto en niveles profundos.</summary>
    public static Task<IEnumerable<IngRow>> LineasRecetasActivasAsync(System.Data.IDbConnection db) => db.QueryAsync<IngRow>(
        """
        SELECT r.Id AS Rid, 0 AS Ferr, i.InsumoId AS Iid, NULL AS R2id,
               CAST(i.Cantidad AS decimal(18,6)) AS Cant, NULL AS CatP, CAST(0 AS decimal(18,6)) AS NetoPre
        FROM dbo.Receta r JOIN dbo.RecetaInsumo i ON i.RecetaId=r.Id
        WHERE r.Activo=1 AND i.InsumoId IS NOT NULL
        UNION ALL
        SELECT r.Id, 0, NULL, i.SubRecetaId, CAST(i.Cantidad AS decimal(18,6)), NULL, CAST(0 AS decimal(18,6))
        FROM dbo.Receta r JOIN dbo.RecetaInsumo i ON i.RecetaId=r.Id
        WHERE r.Activo=1 AND i.SubRecetaId IS NOT NULL
        UNION ALL
        SELECT r.Id, 0, NULL, NULL, CAST(i.Cantidad AS decimal(18,6)), i.CategoriaPersonalId, CAST(0 AS decimal(18,6))
        FROM dbo.Receta r JOIN dbo.RecetaInsumo i ON i.RecetaId=r.Id
        WHERE r.Activo=1 AND i.CategoriaPersonalId IS NOT NULL
        UNION ALL
        SELECT r.Id, 0, NULL, NULL, CAST(p.Monto AS decimal(18,6)), NULL, CAST(0 AS decimal(18,6))
        FROM dbo.Receta r JOIN dbo.RecetaProvision p ON p.RecetaId=r.Id WHERE r.Activo=1
        UNION ALL
        SELECT r.Id, 0, NULL, NULL, CAST(1 AS decimal(18,6)), NULL,
               CAST(CASE WHEN r.Rendimiento>0 AND r.NetoPreDescFijo<>0 THEN r.NetoPreDescFijo/r.Rendimiento ELSE 0 END AS decimal(18,6))
        FROM dbo.Receta r WHERE r.Activo=1 AND r.NetoPreDescFijo<>0
        UNION ALL
        SELECT r.Id, 1, f.InsumoFijoId, NULL, CAST(f.Cantidad AS decimal(18,6)), NULL, CAST(0 AS decimal(18,6))
        FROM dbo.Receta r JOIN dbo.RecetaInsumoFijo f ON f.RecetaId=r.Id
        WHERE r.Activo=1 AND f.InsumoFijoId IS NOT NULL
        """);

    /// <summary>
    /// Counts only rows with Activo=1, the same filter `LineasRecetasActivasAsync` uses, so it
    /// returns 0 on an empty table or when every recipe is inactive.
    /// </summary>
    public static Task<int> ContarRecetasActivasAsync(System.Data.IDbConnection db) =>
        db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.Receta WHERE Activo=1");

    /// <summary>
    /// Returns every recipe, active or not, ordered by Origen and then Nombre. All joins are LEFT,
    /// so a recipe with no product, category, price tier or customer percentage still comes back,
    /// with NULL in those name columns. A NULL BaseCalculoPct is returned as 0.16. The column list
    /// matches `RecetaAsync` exactly because both map to `RecetaRow`, so a column added to one must
    /// be added to the other.
    /// </summary>
    public static Task<IEnumerable<RecetaRow>> RecetasAsync(System.Data.IDbConnection db) => db.QueryAsync<RecetaRow>(
        """
        SELECT r.Id, r.Clave, r.Nombre, r.Categoria, r.Subcategoria, r.Origen, r.ProductoId,
               r.RecetaCategoriaId,
               r.Rendimiento, r.RendimientoKg, r.PesoNetoKg, r.Notas, r.Activo,
               r.PrecioVentaKg, r.PrecioVentaKgAutoriza, r.ParaPiezaId,
               r.PrecioVentaMayorDsctoPct, r.PrecioVentaMayorDsctoAutoriza,
               r.PrecioVentaClientePct, r.PrecioVentaClienteAutoriza,
               r.HarinaGramos, r.VueltaAzotada, r.CapacidadBatido, r.Pasadas,
               r.HarinaGramosAutoriza, r.CapacidadBatidoAutoriza, r.VueltaAzotadaAutoriza, r.PasadasAutoriza,
               COALESCE(r.BaseCalculoPct,0.16) AS BaseCalculoPct,
               r.PrecioVentaKgFechaMod, r.PrecioVentaKgUsuario,
               pct.Clave AS PrecioVentaClientePctClave,
               pct.Nombre AS PrecioVentaClientePctNombre,
               r.Optima, r.EnvioCurrc, r.MoneyPac,
               pz.Nombre AS ParaPiezaNombre,
               c.Nombre AS ProductoNombre, u.Nombre AS ProductoUnidad, c.Costo AS ProductoCosto,
               t.Nombre AS RecetaCategoriaNombre, t.Color AS RecetaCategoriaColor,
               r.Congelable, r.FechaModif, r.Usuario
        FROM dbo.Receta r
        LEFT JOIN dbo.Articulos c ON c.Id = r.ProductoId
        LEFT JOIN dbo.Unidades u ON u.Id = c.UnidadId
        LEFT JOIN dbo.RecetaCategoria t ON t.Id = r.RecetaCategoriaId
        LEFT JOIN dbo.PreciosVentaTarifas pz ON pz.Id = r.ParaPiezaId
        LEFT JOIN dbo.PrecioVentaCliente pct ON pct.Id = r.PrecioVentaClientePctId
        ORDER BY r.Origen, r.Nombre
        """);

    /// <summary>
    /// Builds every recipe's lines, without filtering on Activo, from four UNION ALL branches.
    /// Ingredient lines come first. Their NetoPre is factorCosto from ConfigJson (1 if absent)
    /// times CostoPieza when Tipo is 'P', and Costo otherwise. A sub-recipe line takes the
    /// sub-recipe's NetoPreDescFijo, and labour is hours times PagoPorHora (2.5 × 80 gives 200).
    /// Provisions use Monto as both quantity and NetoPre, in unit 'mxp'. Any recipe with a nonzero
    /// NetoPreDescFijo adds one 'CF' row of quantity 1. Fixed inputs carry Ferr=1 and NetoPre =
    /// quantity × Insumos.Precio, which is NULL when the input row is missing.
    /// </summary>
    public static Task<IEnumerable<IngRow>> IngredientesTodosAsync(System.Data.IDbConnection db) => db.QueryAsync<IngRow>(
        """
        (SELECT 0 AS Ferr, r.Id AS Rid, i.Id AS Id, NULL AS InsumoId, i.SubRecetaId, NULL AS CategoriaPersonalId, CAST(NULL AS nvarchar(20)) AS Tipo, i.Cantidad, i.Orden,
                s.Clave,
                COALESCE(NULLIF(i.NombreNum,''), s.Nombre, pc.Nombre, 'Insumo eliminado') AS Nombre,
                COALESCE(s.Unidad, u.Nombre, cs.Nombre, 'PIEZAS') AS Unidad,
                CAST(n.NetoPre AS decimal(18,6)) AS NetoPre, n.Activo AS SrvActivo
         FROM dbo.Receta r JOIN dbo.RecetaInsumo i ON i.RecetaId=r.Id
         LEFT JOIN dbo.Receta s ON s.Id = i.SubRecetaId
         LEFT JOIN dbo.Articulos pc ON pc.Id = s.ProductoId
         LEFT JOIN dbo.Unidades u ON u.Id = pc.UnidadId
         LEFT JOIN dbo.ConceptosNomina cs ON cs.Id = i.CategoriaPersonalId
         CROSS APPLY (SELECT CAST(CASE WHEN i.InsumoId IS NOT NULL THEN ISNULL(JSON_VALUE(r.ConfigJson,'$.factorCosto'),1) * CASE WHEN i.Tipo=N'P' THEN ISNULL(i.CostoPieza,0) ELSE ISNULL(i.Costo,0) END
                                 WHEN i.SubRecetaId IS NOT NULL THEN ISNULL(s.NetoPreDescFijo,0)
                                 WHEN i.CategoriaPersonalId IS NOT NULL THEN ISNULL(i.Cantidad,0) * ISNULL(cs.PagoPorHora,0)
                                 ELSE 0 END AS decimal(18,6)) AS NetoPre, s.Activo) n)
        UNION ALL
        (SELECT 0 AS Ferr, r.Id, NULL, p.Id, NULL, NULL, CAST(NULL AS nvarchar(20)), p.Monto, 0,
                NULL AS Clave,
                COALESCE(p.Nombre, 'Provisión sin nombre') AS Nombre,
                'mxp' AS Unidad,
                CAST(p.Monto AS decimal(18,6)) AS NetoPre, CAST(NULL AS bit) AS SrvActivo
         FROM dbo.Receta r JOIN dbo.RecetaProvision p ON p.RecetaId=r.Id )
        UNION ALL
        (SELECT 0 AS Ferr, r.Id, NULL, NULL, NULL, NULL, CAST(N'CF' AS nvarchar(20)), CAST(1 AS decimal(18,6)), 0,
                NULL AS Clave,
                COALESCE(r.ConfigJson, '—') AS Nombre,
                '—' AS Unidad,
                CAST(r.NetoPreDescFijo AS decimal(18,6)) AS NetoPre, CAST(NULL AS bit) AS SrvActivo
         FROM dbo.Receta r WHERE r.NetoPreDescFijo <> 0 )
        UNION ALL
        (SELECT 1, r.Id, NULL, ff.InsumoFijoId, NULL, NULL, CAST(NULL AS nvarchar(20)), ff.Cantidad, 0,
                f.Clave,
                COALESCE(f.Nombre, 'Insumo desconocido') AS Nombre,
                COALESCE(f.Unidad,'PIEZAS') AS Unidad,
                CAST(ff.Cantidad * f.Precio AS decimal(18,6)) AS NetoPre, f.Activo
         FROM dbo.Receta r JOIN dbo.RecetaInsumoFijo ff ON ff.RecetaId=r.Id
         LEFT JOIN dbo.Insumos f ON f.Id = ff.InsumoFijoId )
       ORDER BY 7 DESC, 9, 8
       """);

    /// <summary>Detalle de una receta (para el costeo en pie). Null si no existe.</summary>
    public static Task<RecetaRow?> RecetaAsync(System.Data.IDbConnection db, int id) => db.QueryFirstOrDefaultAsync<RecetaRow>(
        """
        SELECT r.Id, r.Clave, r.Nombre, r.Categoria, r.Subcategoria, r.Origen, r.ProductoId,
               r.RecetaCategoriaId,
               r.Rendimiento, r.RendimientoKg, r.PesoNetoKg, r.Notas, r.Activo,
               r.PrecioVentaKg, r.PrecioVentaKgAutoriza, r.ParaPiezaId,
               r.PrecioVentaMayorDsctoPct, r.PrecioVentaMayorDsctoAutoriza,
               r.PrecioVentaClientePct, r.PrecioVentaClienteAutoriza,
               r.HarinaGramos, r.VueltaAzotada, r.CapacidadBatido, r.Pasadas,
               r.HarinaGramosAutoriza, r.CapacidadBatidoAutoriza, r.VueltaAzotadaAutoriza, r.PasadasAutoriza,
               COALESCE(r.BaseCalculoPct,0.16) AS BaseCalculoPct,
               r.PrecioVentaKgFechaMod, r.PrecioVentaKgUsuario,
               pct.Clave AS PrecioVentaClientePctClave,
               pct.Nombre AS PrecioVentaClientePctNombre,
               r.Optima, r.EnvioCurrc, r.MoneyPac,
               pz.Nombre AS ParaPiezaNombre,
               c.Nombre AS ProductoNombre, u.Nombre AS ProductoUnidad, c.Costo AS ProductoCosto,
               t.Nombre AS RecetaCategoriaNombre, t.Color AS RecetaCategoriaColor,
               r.Congelable, r.FechaModif, r.Usuario
        FROM dbo.Receta r
        LEFT JOIN dbo.Articulos c ON c.Id = r.ProductoId
        LEFT JOIN dbo.Unidades u ON u.Id = c.UnidadId
        LEFT JOIN dbo.RecetaCategoria t ON t.Id = r.RecetaCategoriaId
        LEFT JOIN dbo.PreciosVentaTarifas pz ON pz.Id = r.ParaPiezaId
        LEFT JOIN dbo.PrecioVentaCliente pct ON pct.Id = r.PrecioVentaClientePctId
        WHERE r.Id = @id
        """, new { id });

    /// <summary>Ingredientes de una receta (jerarquía completa: insumos, subrecetas, provisiones).</summary>
    public static Task<IEnumerable<IngRow>> IngredientesDeRecetaAsync(System.Data.IDbConnection db, int id) => db.QueryAsync<IngRow>(
        """
        (SELECT 0 AS Ferr, r.Id AS Rid, i.Id AS Id, NULL AS InsumoId, i.SubRecetaId, NULL AS CategoriaPersonalId, CAST(NULL AS nvarchar(20)) AS Tipo, i.Cantidad, i.Orden,
                s.Clave,
                COALESCE(NULLIF(i.NombreNum,''), s.Nombre, pc.Nombre, 'Insumo eliminado') AS Nombre,
                COALESCE(s.Unidad, u.Nombre, cs.Nombre, 'PIEZAS') AS Unidad,
                CAST(n.NetoPre AS decimal(18,6)) AS NetoPre, n.Activo AS SrvActivo
         FROM dbo.Receta r JOIN dbo.RecetaInsumo i ON i.RecetaId=r.Id
         LEFT JOIN dbo.Receta s ON s.Id = i.SubRecetaId
         LEFT JOIN dbo.Articulos pc ON pc.Id = s.ProductoId
         LEFT JOIN dbo.Unidades u ON u.Id = pc.UnidadId
         LEFT JOIN dbo.ConceptosNomina cs ON cs.Id = i.CategoriaPersonalId
         CROSS APPLY (SELECT CAST(CASE WHEN i.InsumoId IS NOT NULL THEN ISNULL(JSON_VALUE(r.ConfigJson,'$.factorCosto'),1) * CASE WHEN i.Tipo=N'P' THEN ISNULL(i.CostoPieza,0) ELSE ISNULL(i.Costo,0) END
                                 WHEN i.SubRecetaId IS NOT NULL THEN ISNULL(s.NetoPreDescFijo,0)
                                 WHEN i.CategoriaPersonalId IS NOT NULL THEN ISNULL(i.Cantidad,0) * ISNULL(cs.PagoPorHora,0)
                                 ELSE 0 END AS decimal(18,6)) AS NetoPre, s.Activo) n
         WHERE r.Id = @id)
        UNION ALL
        (SELECT 0, r.Id, NULL, p.Id, NULL, NULL, CAST(NULL AS nvarchar(20)), p.Monto, 0,
                NULL AS Clave,
                COALESCE(p.Nombre, 'Provisión sin nombre') AS Nombre,
                'mxp' AS Unidad,
                CAST(p.Monto AS decimal(18,6)) AS NetoPre, CAST(NULL AS bit) AS SrvActivo
         FROM dbo.Receta r JOIN dbo.RecetaProvision p ON p.RecetaId=r.Id
         WHERE r.Id = @id)
        UNION ALL
        (SELECT 0, r.Id, NULL, NULL, NULL, NULL, CAST(N'CF' AS nvarchar(20)), CAST(1 AS decimal(18,6)), 0,
                NULL AS Clave,
                COALESCE(r.ConfigJson, '—') AS Nombre,
                '—' AS Unidad,
                CAST(r.NetoPreDescFijo AS decimal(18,6)) AS NetoPre, CAST(NULL AS bit) AS SrvActivo
         FROM dbo.Receta r
         WHERE r.Id = @id AND r.NetoPreDescFijo <> 0)
        UNION ALL
        (SELECT 1, r.Id, NULL, ff.InsumoFijoId, NULL, NULL, CAST(NULL AS nvarchar(20)), ff.Cantidad, 0,
                f.Clave,
                COALESCE(f.Nombre, 'Insumo desconocido') AS Nombre,
                COALESCE(f.Unidad,'PIEZAS') AS Unidad,
                CAST(ff.Cantidad * f.Precio AS decimal(18,6)) AS NetoPre, f.Activo
         FROM dbo.Receta r JOIN dbo.RecetaInsumoFijo ff ON ff.RecetaId=r.Id
         LEFT JOIN dbo.Insumos f ON f.Id = ff.InsumoFijoId
         WHERE r.Id = @id)
        ORDER BY 7 DESC, Orden, SubRecetaId, InsumoId, CategoriaPersonalId, Cantidad
        """, new { id });

    /// <summary>Cuántos de estos insumos están activos (sirve para bloquear borrado de receta).</summary>
    public static Task<int> ContarInsumosActivosAsync(System.Data.IDbConnection db, IEnumerable<int> ids, System.Data.IDbTransaction? tx) =>
        db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.Insumos WHERE Activo=1 AND Id IN @ids", new { ids }, tx);

    /// <summary>
    /// Rewrites only the header fields and stamps FechaModif with server time and Usuario. It
    /// leaves Clave, Origen, Activo and all ingredient rows untouched. Returns the rows affected,
    /// which is 0 when rid does not exist, so the caller can detect a missing recipe.
    /// </summary>
    public static Task<int> ActualizarRecetaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx, int rid,
        string nombre, string cat, string sub, int rend, string? notas, string? u) =>
        db.ExecuteAsync("UPDATE dbo.Receta SET Nombre=@nombre, Categoria=@cat, Subcategoria=@sub, Rendimiento=@rend, Notas=@notas, FechaModif=GETDATE(), Usuario=@u WHERE Id=@rid",
            new { nombre, cat, sub, rend, notas, u, rid }, tx);

    /// <summary>
    /// Deletes only the RecetaInsumo lines of the recipe. Provisions in RecetaProvision and fixed
    /// inputs in RecetaInsumoFijo survive, so replacing the lines and then reinserting them through
    /// `InsertarIngredientesAsync` keeps those other parts. Run both calls in one transaction so
    /// that a failed insert does not leave the recipe empty.
    /// </summary>
    public static Task<int> BorrarIngredientesAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx, int rid) =>
        db.ExecuteAsync("DELETE FROM dbo.RecetaInsumo WHERE RecetaId=@rid", new { rid }, tx);

    /// <summary>
    /// Creates the recipe with Clave NULL, Origen 'MAN' and Activo 1. `OUTPUT INSERTED.Id` returns
    /// the new identity as the scalar. That value is the Rid the caller must put on each line
    /// passed to `InsertarIngredientesAsync`, in the same transaction.
    /// </summary>
    public static Task<int> InsertarRecetaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx,
        string nombre, string cat, string sub, int rend, string? notas, string? u) =>
        db.ExecuteScalarAsync<int>(
            "INSERT INTO dbo.Receta(Clave,Nombre,Categoria,Subcategoria,Origen,Rendimiento,Notas,Activo,FechaModif,Usuario) " +
            "OUTPUT INSERTED.Id VALUES(NULL,@nombre,@cat,@sub,N'MAN',@rend,@notas,1,GETDATE(),@u)",
            new { nombre, cat, sub, rend, notas, u }, tx);

    /// <summary>
    /// Dapper runs the INSERT once for each element of renglones and binds parameters by member
    /// name. Each object must therefore expose Rid, Iid, Sid, Cat, Tipo, Cant, Cp, Nom and Ord. An
    /// empty sequence inserts nothing and returns 0; otherwise the result is the total number of
    /// rows inserted.
    /// </summary>
    public static Task<int> InsertarIngredientesAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx,
        IEnumerable<object> renglones) => db.ExecuteAsync(
            """
            INSERT INTO dbo.RecetaInsumo(RecetaId,InsumoId,SubRecetaId,CategoriaPersonalId,Tipo,Cantidad,CostoPieza,NombreNum,Orden)
            VALUES(@Rid,@Iid,@Sid,@Cat,@Tipo,@Cant,@Cp,@Nom,@Ord)
            """, renglones, tx);

    /// <summary>
    /// Deactivation is a soft flag and nothing is deleted. An inactive recipe drops out of
    /// `LineasRecetasActivasAsync` and `ContarRecetasActivasAsync`, but it still appears in
    /// `RecetasAsync`, `RecetaAsync` and the ingredient queries.
    /// </summary>
    public static Task<int> CambiarActivoRecetaAsync(System.Data.IDbConnection db, int id, bool a, string? u) =>
        db.ExecuteAsync("UPDATE dbo.Receta SET Activo=@a, FechaModif=GETDATE(), Usuario=@u WHERE Id=@id", new { a, u, id });

    // --- Insumos (catálogo de costos de materia prima: cotizaciones y equivalencias) ---

    /// <summary>Cotizaciones de un insumo (todas), más reciente primero.</summary>
    public static Task<IEnumerable<dynamic>> CotizacionesInsumoAsync(System.Data.IDbConnection db, int id) => db.QueryAsync<dynamic>(
        "SELECT Id, VendedorClave AS Proveedor, Precio, UnidadCompra, ConversionNum AS Factor, FactorKg, Vigente7, Preferida, FechaMod, Usuario FROM dbo.InsumoCotizaciones WHERE InsumoId=@id ORDER BY Preferida DESC, FechaMod DESC",
        new { id });

    /// <summary>Equivalencias de empaque de un insumo (ambas formas, para mostrarlas juntas).</summary>
    public static Task<IEnumerable<dynamic>> EquivalenciasInsumoAsync(System.Data.IDbConnection db, int id) => db.QueryAsync<dynamic>(
        "SELECT UnidadEmpaque, Factor, FechaMod, Usuario FROM dbo.InsumoEquivalencias WHERE InsumoId=@id ORDER BY UnidadEmpaque DESC",
        new { id });

    /// <summary>Recetas/subrecetas donde se usa el insumo (como insumo o como fijo).</summary>
    public static Task<IEnumerable<dynamic>> UsosInsumoAsync(System.Data.IDbConnection db, int id) => db.QueryAsync<dynamic>(
        "SELECT r.Id, r.Nombre, r.Categoria, r.Origen, MIN(i.Cantidad) AS Cantidad, MAX(i.Tipo) AS Tipo " +
        "FROM (SELECT RecetaId, Cantidad, Tipo, InsumoId FROM dbo.RecetaInsumo UNION ALL SELECT RecetaId, Cantidad, N'B', InsumoFijoId FROM dbo.RecetaInsumoFijo) i " +
        "JOIN dbo.Receta r ON r.Id=i.RecetaId WHERE i.InsumoId=@id GROUP BY r.Id, r.Nombre, r.Categoria, r.Origen ORDER BY r.Origen, r.Nombre",
        new { id });

    /// <summary>Unidades distintas en que se usa el insumo dentro de las recetas (para dar de alta equivalencias).</summary>
    public static Task<IEnumerable<string>> UnidadesUsadasInsumoAsync(System.Data.IDbConnection db, int id) => db.QueryAsync<string>(
        "SELECT DISTINCT Unidad FROM (SELECT Unidad FROM dbo.RecetaInsumo WHERE InsumoId=@id UNION ALL SELECT U.Unidad FROM dbo.RecetaInsumoFijo U JOIN dbo.Insumos I ON I.Id=U.InsumoFijoId WHERE U.InsumoFijoId=@id) X WHERE Unidad IS NOT NULL AND Unidad<>''",
        new { id });

    /// <summary>Precio normal de venta del producto comercial, por unidad de venta
    /// (para los precios vigentes y la corrida masiva del insumo).</summary>
    public static Task<IEnumerable<dynamic>> ListaPreciosProductoAsync(System.Data.IDbConnection db, int pid) =>
        db.QueryAsync<dynamic>("SELECT Precio, Costo, Unidades, NombreUV FROM dbo.Unidades WHERE ArticuloId=@pid ORDER BY Precio",
            new { pid });

    /// <summary>
    /// When pid is null, the comparison Id=NULL matches no row, so the count is 0 and the method
    /// returns false. The check ignores whether the product is active.
    /// </summary>
    public static async Task<bool> ExisteProductoAsync(System.Data.IDbConnection db, int? pid) =>
        (await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.Articulos WHERE Id=@pid", new { pid })) > 0;

    /// <summary>Otro insumo activo que ya usa esta clave (null si no hay conflicto o no se pidió clave).</summary>
    public static Task<int?> InsumoConClaveAsync(System.Data.IDbConnection db, string clave, int? id) =>
        db.ExecuteScalarAsync<int?>("SELECT TOP (1) Id FROM dbo.Insumos WHERE Activo=1 AND Clave=@clave AND Id<>COALESCE(@id,0)",
            new { clave, id });

    /// <summary>
    /// Updates the descriptive and conversion fields and stamps the user and the server time.
    /// Precio and Activo are left as they are. Returns the rows affected, which is 0 for an unknown
    /// id.
    /// </summary>
    public static Task<int> ActualizarInsumoAsync(System.Data.IDbConnection db, int id, string nombre, string clave, string unidad,
        int? pid, decimal? fc, bool menor, string? u) => db.ExecuteAsync(
        "UPDATE dbo.Insumos SET Nombre=@nombre, Clave=@clave, Unidad=@unidad, PrecioProducto=@pid, FactorConv=@fc, CostoAlMenor=@menor, Usuario=@u, FechaModif=GETDATE() WHERE Id=@id",
        new { nombre, clave, unidad, pid, fc, menor, u, id });

    /// <summary>Inserta y devuelve el Id del insumo nuevo. Precio arranca en 0: el recálculo seguido lo pone.</summary>
    public static Task<int> InsertarInsumoAsync(System.Data.IDbConnection db, string nombre, string clave, string unidad,
        int? pid, decimal? fc, bool menor, string? u) => db.ExecuteScalarAsync<int>(
        "INSERT INTO dbo.Insumos(Nombre,Clave,Unidad,PrecioProducto,FactorConv,CostoAlMenor,Precio,Activo,Usuario,FechaModif) OUTPUT INSERTED.Id VALUES(@nombre,@clave,@unidad,@pid,@fc,@menor,0,1,@u,GETDATE())",
        new { nombre, clave, unidad, pid, fc, menor, u });

    /// <summary>Unidad de la última cotización vigente del insumo (la que manda su precio).</summary>
    public static Task<string?> UnidadPrecioInsumoAsync(System.Data.IDbConnection db, int id) => db.ExecuteScalarAsync<string?>(
        "SELECT TOP (1) UnidadCompra FROM dbo.InsumoCotizaciones WHERE InsumoId=@id AND Vigente7=1 ORDER BY Preferida DESC, FechaMod DESC", new { id });

    /// <summary>
    /// Removes the equivalence for the pair of insumo and packaging unit. Returns 0 when no such
    /// pair exists, so removing it twice is harmless.
    /// </summary>
    public static Task<int> QuitarEquivalenciaAsync(System.Data.IDbConnection db, int id, string un) =>
        db.ExecuteAsync("DELETE FROM dbo.InsumoEquivalencias WHERE InsumoId=@id AND UnidadEmpaque=@un", new { id, un });

    /// <summary>Upsert de una equivalencia (id+unidad).</summary>
    public static Task<int> ConfirmarEquivalenciaAsync(System.Data.IDbConnection db, int id, string un, decimal f, string u) =>
        db.ExecuteAsync(
            "IF EXISTS(SELECT 1 FROM dbo.InsumoEquivalencias WHERE InsumoId=@id AND UnidadEmpaque=@un) UPDATE dbo.InsumoEquivalencias SET Factor=@f, FechaMod=GETDATE(), Usuario=@u WHERE InsumoId=@id AND UnidadEmpaque=@un ELSE INSERT INTO dbo.InsumoEquivalencias(InsumoId,UnidadEmpaque,Factor,FechaMod,Usuario) VALUES(@id,@un,@f,GETDATE(),@u)",
            new { id, un, f, u });

    /// <summary>Función del controller: busca por NOMBRE (no por código). Incluye inactivos para que se vean diferenciados.</summary>
    public static Task<IEnumerable<dynamic>> BuscarProductosAsync(System.Data.IDbConnection db, string t) => db.QueryAsync<dynamic>(
        "SELECT TOP (80) Id, Clave AS Codigo, Nombre, Costo, CASE WHEN Activo=1 THEN CAST(0 AS bit) ELSE CAST(1 AS bit) END AS Inactivo FROM dbo.Articulos WHERE Nombre LIKE @t + N'%' ORDER BY CASE WHEN Activo=1 THEN 0 ELSE 1 END, Nombre",
        new { t });

    /// <summary>
    /// Counts the insumo whether it is active or not, so true means only that the Id exists.
    /// </summary>
    public static async Task<bool> ExisteInsumoAsync(System.Data.IDbConnection db, int id) =>
        (await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.Insumos WHERE Id=@id", new { id })) > 0;

    /// <summary>
    /// Requires both the quote id and the insumo id to match, so a qid that belongs to a different
    /// insumo changes nothing and returns 0. Preferida is left as it was. Because
    /// `UnidadPrecioInsumoAsync` only looks at rows with Vigente7=1, a deactivated quote no longer
    /// sets the unit even if it is still preferred.
    /// </summary>
    public static Task<int> DesactivarCotizacionAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx, int qid, int id) =>
        db.ExecuteAsync("UPDATE dbo.InsumoCotizaciones SET Vigente7=0, FechaMod=GETDATE() WHERE Id=@qid AND InsumoId=@id", new { qid, id }, tx);

    /// <summary>
    /// Clears Preferida on every quote of the insumo, current or not. `CotizacionesInsumoAsync` and
    /// `UnidadPrecioInsumoAsync` sort by Preferida first. Calling this before inserting a preferred
    /// quote in the same transaction therefore leaves the new quote as the only preferred one.
    /// </summary>
    public static Task<int> QuitarPreferidaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx, int id) =>
        db.ExecuteAsync("UPDATE dbo.InsumoCotizaciones SET Preferida=0 WHERE InsumoId=@id", new { id }, tx);

    /// <summary>
    /// The new quote is always inserted as current (Vigente7=1). Columns not listed, such as
    /// UnidadCompra and the conversion factors, are not set by this insert. With pref true, the
    /// caller must clear the earlier preferred quote first through `QuitarPreferidaAsync`, or two
    /// quotes will be marked preferred.
    /// </summary>
    public static Task<int> InsertarCotizacionAsync(System.Data.IDbConnection db, System.Data.IDbTransaction? tx,
        int id, string prov, decimal precio, bool pref, string u) => db.ExecuteAsync(
        "INSERT INTO dbo.InsumoCotizaciones(InsumoId,VendedorClave,Precio,Preferida,Vigente7,FechaMod,Usuario) VALUES (@id,@prov,@precio,@pref,1,GETDATE(),@u)",
        new { id, prov, precio, pref, u }, tx);

    /// <summary>Nombres de los insumos indicados, para mostrar el nombre actual en los "cambiaron de precio" del dashboard.</summary>
    public static async Task<List<(int Id, string Nombre)>> NombresInsumosAsync(System.Data.IDbConnection db, IEnumerable<int> ids) =>
        (await db.QueryAsync<(int Id, string Nombre)>("SELECT Id,Nombre FROM dbo.Insumos WHERE Id IN @ids", new { ids })).ToList();
}
