/*
 * Static Dapper helpers that run on a connection and transaction owned by the caller, passing tx
 * on every call so that counts, reads and staging writes share one unit of work. The insumo and
 * receta staging tables are cleared and refilled for each import, then resolved in SQL against
 * EquivalenciaInsumos, InsumosCatalogo and active recipes. Ingredients and equivalence factors are
 * appended to their tables. LigasAsync keys each link by its three references joined with '|',
 * with NULL read as empty, so ToDictionary throws if two rows give the same key.
 * ReaplicarEquivalenciaAsync repeats the equivalence pass for one id, so it only affects rows that
 * InsertarInsumosAsync has already staged.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>Staging dbo.ImportacionTemporal (se vacía/llena por el importador).</summary>
public static class RecetarioImportarDatos
{
    /// <summary>
    /// Counts recipes with Estado=1, the same test InsertarRecetasAsync uses to pick a current
    /// recipe.
    /// </summary>
    public static Task<int> CandadoAsync(IDbConnection db, IDbTransaction tx) => db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.Recetas WHERE Estado=1", transaction: tx);
    /// <summary>
    /// Counts every catalog row, active or not, while the insumo name matching only uses Activo=1
    /// rows.
    /// </summary>
    public static Task<int> ExistentesAsync(IDbConnection db, IDbTransaction tx) => db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.InsumosCatalogo", transaction: tx);

    /// <summary>Ligas existentes de EquivalenciaInsumos indexadas por la referencia original (RefFac|RefAlmacen|RefRespaldo): original, insumo, factor, convertir.</summary>
    public static async Task<Dictionary<string, (string? FacId, int? IdInsumo, decimal? Factor, bool Convertir)>> LigasAsync(IDbConnection db, IDbTransaction tx)
        => (await db.QueryAsync<(string Orig, int? IdInsumo, decimal? Factor, bool Convertir)>(
            @"SELECT CONCAT(ISNULL(RefFac,''),'|',ISNULL(RefAlmacen,''),'|',ISNULL(RefRespaldo,'')) AS Orig, IdInsumo, FactorCompraInventario AS Factor, ISNULL(ConvertirInventario,0) AS Convertir FROM dbo.EquivalenciaInsumos",
            transaction: tx)).ToDictionary(x => x.Orig);

    /// <summary>Equivalencias confirmadas persistidas: (RefFac, Unidad, Factor).</summary>
    public static async Task<List<(string RefFac, string Unidad, decimal Factor)>> EquivalenciasConfirmadasAsync(IDbConnection db, IDbTransaction tx)
        => (await db.QueryAsync<(string RefFac, string Unidad, decimal Factor)>(
            @"SELECT RefFac, RefUnidad AS Unidad, Factor FROM dbo.ImportacionEquivalenciaFactor", transaction: tx)).ToList();

    /// <summary>Cotizaciones manuales: RefFac, Almacen, Precio, si sigue vigente y fecha de expiración.</summary>
    public static async Task<List<(string RefFac, string Unidad, decimal Factor, bool Vigente, string? ExpiraEn)>> CotizacionesManualesAsync(IDbConnection db, IDbTransaction tx)
        => (await db.QueryAsync<(string RefFac, string Unidad, decimal Factor, bool Vigente, string? ExpiraEn)>(
            @"SELECT c.RefFac, c.Almacen, c.ImporteUnitario AS Precio, CAST(CASE WHEN c.ExpiraEn>GETDATE() THEN 1 ELSE 0 END AS BIT) AS Vigente, CONVERT(varchar(19),c.ExpiraEn,126) AS ExpiraEn FROM dbo.ImportacionCotizacionManual c",
            transaction: tx)).ToList();
    /// <summary>
    /// Clears only dbo.ImportacionTemporal, because the insumo and receta tables are emptied by
    /// their own insert methods. Returns the number of rows removed.
    /// </summary>
    public static Task<int> VaciarAsync(IDbConnection db, IDbTransaction tx) => db.ExecuteAsync(@"DELETE FROM dbo.ImportacionTemporal", transaction: tx);

    public static async Task InsertarInsumosAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas)
    {
        // Clearing first stops the UPDATE passes, which scan the whole table, from touching rows
        // left by an earlier import.
        await db.ExecuteAsync(@"DELETE FROM dbo.ImportacionTemporalInsumos", transaction: tx);
        // Dapper runs the INSERT once per element and binds parameters by property name, so an
        // empty sequence inserts nothing.
        await db.ExecuteAsync(@"INSERT INTO dbo.ImportacionTemporalInsumos(RefFac,RefAlmacen,RefRespaldo,Nombre,Unidad,Factor,EstadoInterno,Bandera,Categoria) VALUES (@RefFac,@RefAlmacen,@RefRespaldo,@Nombre,@Unidad,@Factor,@EstadoInterno,@Bandera,@Categoria)", filas, transaction: tx);
        // The passes run in order, and each catalog pass fills only rows that still have no
        // IdInsumo, so the first hit wins: first the equivalence, then RefFac, RefAlmacen and
        // Nombre matched against active catalog names, skipping Bandera T and R. The equivalence
        // pass joins on RefAlmacen when the link has no RefFac, or on RefFac when it has no
        // RefAlmacen. It links a row only when the row factor differs from the link factor, which
        // is FactorCompraInventario if ConvertirInventario=1 and 1 otherwise. For example, a link
        // factor of 12 with a row factor of 6 links the row, while a row factor of 12 leaves it
        // for the catalog passes.
        await db.ExecuteAsync(@"
UPDATE t SET IdInsumo=e.IdInsumo, ConvertAutoRes=CASE WHEN t.Bandera NOT IN ('R','I') THEN e.ConvertirInventario END, FromEq=1,
  RefFac=CASE WHEN e.RefFac IS NOT NULL THEN '' ELSE t.RefFac END, RefAlmacen=CASE WHEN e.RefAlmacen IS NOT NULL THEN '' ELSE t.RefAlmacen END, RefRespaldo=CASE WHEN e.RefRespaldo IS NOT NULL THEN '' ELSE t.RefRespaldo END
FROM dbo.ImportacionTemporalInsumos t JOIN dbo.EquivalenciaInsumos e ON ((e.RefFac IS NULL AND e.RefAlmacen=t.RefAlmacen) OR (e.RefAlmacen IS NULL AND e.RefFac=t.RefFac)) WHERE (t.Bandera<>'R' AND t.Factor<>ISNULL(CASE WHEN e.ConvertirInventario=1 THEN e.FactorCompraInventario END,1) OR t.Bandera='R' AND t.Factor<>1);
UPDATE t SET IdInsumo=i.Id, FromEq=0 FROM dbo.ImportacionTemporalInsumos t JOIN dbo.InsumosCatalogo i ON i.Activo=1 AND ISNULL(t.RefFac,'')<>'' AND i.Nombre=t.RefFac WHERE t.IdInsumo IS NULL AND t.Bandera NOT IN ('T','R');
UPDATE t SET IdInsumo=i.Id, FromEq=0 FROM dbo.ImportacionTemporalInsumos t JOIN dbo.InsumosCatalogo i ON i.Activo=1 AND t.RefAlmacen IS NOT NULL AND t.RefAlmacen<>'' AND i.Nombre=t.RefAlmacen WHERE t.IdInsumo IS NULL AND t.Bandera NOT IN ('T','R');
UPDATE t SET IdInsumo=i.Id, FromEq=0 FROM dbo.ImportacionTemporalInsumos t JOIN dbo.InsumosCatalogo i ON i.Activo=1 AND ISNULL(t.Nombre,'')<>'' AND i.Nombre=t.Nombre WHERE t.IdInsumo IS NULL AND t.Bandera NOT IN ('T','R');
UPDATE t SET ConvertirInventarioRes=CASE WHEN ISNULL(CASE WHEN t.Bandera NOT IN ('R','I') THEN CASE WHEN t.Factor>0 THEN t.Factor ELSE i.FactorCompraInventario END END,i.FactorCompraInventario)<>i.FactorCompraInventario THEN 1 ELSE 0 END FROM dbo.ImportacionTemporalInsumos t JOIN dbo.InsumosCatalogo i ON i.Id=t.IdInsumo WHERE t.Bandera NOT IN ('R','I');", transaction: tx);
    }

    public static async Task InsertarRecetasAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas)
    {
        await db.ExecuteAsync(@"DELETE FROM dbo.ImportacionTemporalRecetas", transaction: tx);
        await db.ExecuteAsync(@"INSERT INTO dbo.ImportacionTemporalRecetas(ComidaGrupo,Secuencia,Presentacion,PorcionAprox,Dia,TipoReceta,NumeroReceta,Pdf,MenuSemana,MenuDia,MenuTiempo,Motivo) VALUES (@ComidaGrupo,@Secuencia,@Presentacion,@PorcionAprox,@Dia,@TipoReceta,@NumeroReceta,@Pdf,@MenuSemana,@MenuDia,@MenuTiempo,@Motivo)", filas, transaction: tx);
        // Each staging row gets the lowest-Id CatalogoComidas entry in its ComidaGrupo whose
        // NumeroReceta or PdfUrl matches and whose recipe has Estado=1. A row with no such entry
        // gets NULL.
        await db.ExecuteAsync(@"UPDATE dbo.ImportacionTemporalRecetas SET IdRecetaActual=(SELECT TOP 1 c.IdReceta FROM dbo.CatalogoComidas c JOIN dbo.Recetas r ON r.Id=c.IdReceta AND r.Estado=1 WHERE c.ComidaGrupo=ImportacionTemporalRecetas.ComidaGrupo AND (c.NumeroReceta=ImportacionTemporalRecetas.NumeroReceta OR c.PdfUrl=ImportacionTemporalRecetas.Pdf) ORDER BY c.Id)", transaction: tx);
    }

    /// <summary>
    /// Appends ingredient rows without clearing the table first, so repeated calls add to the rows
    /// already there. Returns the total number of rows inserted.
    /// </summary>
    public static Task<int> InsertarIngredientesAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) => db.ExecuteAsync(@"INSERT INTO dbo.ImportacionTemporalIngredientes(ComidaGrupo,ItemId,RefFac,Almacen,Nombre,Unidad,CantidadPast,CantidadGram,EnAlmacen) VALUES (@ComidaGrupo,@ItemId,@RefFac,@Almacen,@Nombre,@Unidad,@CantidadPast,@CantidadGram,@EnAlmacen)", filas, transaction: tx);

    /// <summary>Aporta la cotización manual (RefFac,Almacen,Precio) a las cotizaciones en staging (Estado='S', OrigenSistema='EXCEL').</summary>
    public static Task<int> InsertarCotizacionesAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) => db.ExecuteAsync(@"DELETE FROM dbo.CotizacionesPOPS WHERE Estado='S' AND OrigenSistema='EXCEL' AND IdRevision=113 AND RefFac=@RefFac AND Almacen=@Almacen; INSERT INTO dbo.CotizacionesPOPS(Estado,FechaInicio,FechaFin,Usuario,RefFac,Nombre,Cantidad,TipoMoneda,ImporteUnitario,ImporteTotal,Almacen,Estatus,Producto,Respaldo,Sucursal,Marca,CadenaComercial,Grupo,Motivo,OrigenSistema,TipoCambioRegistro,IdRevision,IdProveedor) VALUES ('S','2014-01-01T00:00:00',NULL,'IMPORT-EXCEL',@RefFac,LEFT(@RefFac,100),1000,'MXN',@Precio,CAST(NULL AS decimal(18,4)),@Almacen,NULL,NULL,NULL,NULL,NULL,0,NULL,NULL,'EXCEL',NULL,113,NULL)", filas, transaction: tx);

    /// <summary>Persiste las equivalencias confirmadas (RefFac, Unidad, Factor).</summary>
    public static Task<int> InsertarEquivalenciasAsync(IDbConnection db, IDbTransaction tx, IEnumerable<object> filas) => db.ExecuteAsync(@"INSERT INTO dbo.ImportacionEquivalenciaFactor(RefFac,RefUnidad,Factor) VALUES (@RefFac,@Unidad,@Factor)", filas, transaction: tx);

    /// <summary>(Re)aplica la equivalencia confirmada al temporal: copia la fila de EquivalenciaInsumos y recalcula la conversión del producto.</summary>
    public static Task<int> ReaplicarEquivalenciaAsync(IDbConnection db, IDbTransaction tx, int id, string un, decimal f) => db.ExecuteAsync(
        @"UPDATE dbo.ImportacionTemporalInsumos SET IdInsumo=@id, ConvertAutoRes=CASE WHEN Bandera NOT IN ('R','I') THEN 1 ELSE ConvertAutoRes END, ConvertirInventarioRes=CASE WHEN ISNULL(CASE WHEN Bandera NOT IN ('R','I') THEN @f END,(SELECT FactorCompraInventario FROM dbo.InsumosCatalogo WHERE Id=@id))<>(SELECT FactorCompraInventario FROM dbo.InsumosCatalogo WHERE Id=@id) THEN 1 ELSE 0 END, FromEq=1, RefFac=CASE WHEN (SELECT RefFac FROM dbo.EquivalenciaInsumos WHERE Id=@id) IS NOT NULL THEN '' ELSE RefFac END, RefAlmacen=CASE WHEN (SELECT RefAlmacen FROM dbo.EquivalenciaInsumos WHERE Id=@id) IS NOT NULL THEN '' ELSE RefAlmacen END, RefRespaldo=CASE WHEN (SELECT RefRespaldo FROM dbo.EquivalenciaInsumos WHERE Id=@id) IS NOT NULL THEN '' ELSE RefRespaldo END WHERE ((SELECT RefFac FROM dbo.EquivalenciaInsumos WHERE Id=@id) IS NULL AND RefAlmacen=(SELECT RefAlmacen FROM dbo.EquivalenciaInsumos WHERE Id=@id) OR (SELECT RefAlmacen FROM dbo.EquivalenciaInsumos WHERE Id=@id) IS NULL AND RefFac=(SELECT RefFac FROM dbo.EquivalenciaInsumos WHERE Id=@id))", new { id, un, f }, transaction: tx);
}
