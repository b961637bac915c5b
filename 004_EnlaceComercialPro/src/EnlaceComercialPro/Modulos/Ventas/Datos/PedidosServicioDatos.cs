/*
 * Supplies the order-entry form: the warehouse dropdown, products a customer already bought, the
 * active catalog with available stock, the customer's learned term-to-code dictionary, the latest
 * price for a product and a yearly frequent-products list. In CatalogoAsync, stock is the
 * EXISTENCIA total over warehouses with Clv_Almacen above 0 minus only positive RESERVADO, so 10
 * on hand with 3 reserved shows 7, and every row repeats the lowest warehouse key as
 * PlantaDefault. Price lookups merge quoted order lines and sales-document lines, so a price can
 * come from either source.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>Capa de datos del servicio de pedidos (dropdown, diccionario de aprendizaje, precio
    /// específico, lista de precios frecuentes).</summary>
    public static class PedidosServicioDatos
    {
        /// <summary>
        /// Each warehouse becomes a Value/Text pair, sorted by name for display.
        /// </summary>
        public static Task<IEnumerable<object>> PlantasAsync(IDbConnection db)
            => db.QueryAsync("SELECT Clv_Almacen AS [Value], Nombre AS Text FROM dbo.vwJiiM_Inv_Almacenes WITH (NOLOCK) ORDER BY Nombre");

        /// <summary>
        /// IN over a DISTINCT subquery lists each product once however often the customer bought
        /// it, limited to documents that pass the fixed type, state, deletion and template filters.
        /// </summary>
        public static Task<IEnumerable<object>> HistorialProductosAsync(IDbConnection db, int clienteId)
            => db.QueryAsync(
                "SELECT [Codigo], [Descripción] FROM viJiiM_Productos WITH (NOLOCK) " +
                "WHERE ID IN (SELECT DISTINCT d.ProdServ_ID FROM dbo.vJiiM_DocVentas v WITH (NOLOCK) " +
                "JOIN dbo.vJiiM_VentasPartidas d WITH (NOLOCK) ON v.Doc_ID = d.Doc_ID " +
                "WHERE v.DocType = 4 AND v.Estado = 1 AND v.Borrado = 0 AND v.DocTemplateID = 8513 " +
                "AND v.BusinessEntityId = @clienteId)",
                new { clienteId });

        /// <summary>Productos activos con stock disponible (EXISTENCIA - RESERVADO), no el físico
        /// crudo: lo reservado por pedidos pendientes ya está descontado.</summary>
        public static Task<IEnumerable<object>> CatalogoAsync(IDbConnection db, bool soloVenta)
            => db.QueryAsync($@"SELECT p.ID as id, p.Codigo as codigo, p.Unidad as unidad, p.[Descripción] as descripcion, 
                (SELECT ISNULL(SUM([EXISTENCIA]),0) FROM dbo.vwJiiM_Inv_Existencia_sin_multiplicador WITH (NOLOCK) WHERE ID_Producto = p.ID AND Clv_Almacen > 0) 
                - (SELECT ISNULL(SUM([RESERVADO]), 0) FROM dbo.vwJiiM_Inv_Existencia_sin_multiplicador WITH (NOLOCK) WHERE ID_Producto = p.ID AND Clv_Almacen > 0 AND RESERVADO > 0) AS stock,
                ISNULL(p.[ClaveUnidad], '') as claveUnidad, ISNULL(p.[ClaveSAT], '') as claveProductoServicio,
                (SELECT TOP 1 Clv_Almacen FROM dbo.vwJiiM_Inv_Almacenes WITH (NOLOCK) ORDER BY Clv_Almacen ASC) as PlantaDefault
                FROM viJiiM_Productos p WITH (NOLOCK)
                WHERE p.[Estado] = 1 AND p.Borrado = 0 {(soloVenta ? "AND p.venta = 1" : "")}");

        /// <summary>
        /// Returns every learned pair for the customer; a customer with none gets an empty list.
        /// </summary>
        public static Task<IEnumerable<object>> DiccionarioAsync(IDbConnection db, int clienteId)
            => db.QueryAsync("SELECT TerminoCliente, CodigoInterno FROM dbo.NETSAT_Pedidos_Diccionario_Aprendizaje WITH (NOLOCK) WHERE BusinessEntityID = @ClienteId",
                new { clienteId });

        /// <summary>
        /// Inserts a row only when the customer has none for that internal code, then fills
        /// TerminoCliente only where it is null, so an existing term is never replaced: a second
        /// call with another term for the same code changes nothing. Parameters come from data's
        /// ClienteId, TerminoCliente and Codigo members.
        /// </summary>
        public static Task<int> AprenderProductoAsync(IDbConnection db, DiccionarioAprendizaje data)
            => db.ExecuteAsync(@"
                    INSERT INTO dbo.NETSAT_Pedidos_Diccionario_Aprendizaje (BusinessEntityID, TerminoCliente, CodigoInterno)
                    SELECT @ClienteId, @TerminoCliente, @Codigo
                    WHERE NOT EXISTS (SELECT 1 FROM dbo.NETSAT_Pedidos_Diccionario_Aprendizaje WHERE BusinessEntityID = @ClienteId AND CodigoInterno = @Codigo);
                    UPDATE dbo.NETSAT_Pedidos_Diccionario_Aprendizaje
                    SET TerminoCliente = @TerminoCliente
                    WHERE BusinessEntityID = @ClienteId AND CodigoInterno = @Codigo AND TerminoCliente IS NULL;
                ", data);

        /// <summary>
        /// Finds the most recent price this customer got for the product, comparing dates across
        /// 'Cotizado' order lines and sales-document lines.
        /// </summary>
        public static async Task<(dynamic? Precio, List<dynamic> Hist)> PrecioEspecificoAsync(IDbConnection db, int productId, int clienteId)
        {
            // UNION ALL keeps duplicate rows, and TOP 1 after ORDER BY Fecha DESC then keeps only
            // the newest one; rows with equal dates tie arbitrarily.
            var sql = @"
                SELECT TOP 1 Precio 
                FROM (
                    -- Buscar en Pedidos
                    SELECT t.[Precio], p.FechaPedido as Fecha
                    FROM [NETSAT_Pedidos_Partidas] t 
                    INNER JOIN [NETSAT_Pedidos] p ON p.PedidoID = t.PedidoID 
                    WHERE p.BusinessEntityID = @clienteId AND t.ProductoID = @productId AND p.Estatus = 'Cotizado'
        
                    UNION ALL
        
                    -- Buscar en Ventas Registradas
                    SELECT s.[Precio], e.FechaEmision as Fecha
                    FROM Doc_Ventas_Partidas s 
                    INNER JOIN Doc_Ventas e ON s.Doc_ID = e.Doc_ID 
                    WHERE e.BusinessEntityId = @clienteId AND s.ProdServ_ID = @productId
                ) AS Combined
                ORDER BY Fecha DESC";

            dynamic? precio = null;
            using (var g = await db.QueryMultipleAsync(sql, new { productId, clienteId }))
            {
                // The single row exposes a Precio member, or is null when the customer never got
                // the product.
                precio = await g.ReadFirstOrDefaultAsync();
                var hist = g.IsConsumed ? new List<dynamic>() : (await g.ReadAsync()).ToList();
                return (precio, hist);
            }
        }

        /// <summary>
        /// Covers the year before GETDATE, sums quantity per code, description and line number
        /// across quoted orders and sales documents, and orders the result by that total, largest
        /// first.
        /// </summary>
        public static Task<IEnumerable<object>> ListaPreciosFrecuentesAsync(IDbConnection db, int clienteId)
            => db.QueryAsync(@"
                    WITH TodasLasCompras AS 
                        (SELECT dv.Numero_Partida, p.[Código], p.[Descripción], dv.Cantidad as cantidad, dvp.Precio as precio 
                        FROM NETSAT_Pedidos_Partidas dv JOIN viJiiM_Productos p ON p.ID = dv.ProductoID JOIN[NETSAT_Pedidos] dvp ON dv.PedidoID = dvp.PedidoID
                            WHERE dvp.[BusinessEntityID] = @clienteId AND dvp.[Estatus] = 'cotizado' 
                            and dvp.FechaPedido>= DATEADD(YEAR, -1, GETDATE())
                        UNION ALL 
                        SELECT dv.Numero_Partida, p.[Código], p.[Descripción], dv.Cantidad as cantidad, dv.Precio as precio 
                        FROM Doc_Ventas_Partidas dv JOIN viJiiM_Productos p ON p.ID = dv.ProdServ_ID JOIN Doc_Ventas dvp ON dvp.Doc_ID = dv.Doc_ID
                        WHERE dvp.[BusinessEntityId] = @clienteId
                            and dvp.FechaEmision >= DATEADD(YEAR, -1, GETDATE())), ResumenPorCodigo AS 
                                (SELECT tc.Numero_Partida, Código, Descripción, SUM(cantidad) AS TotalCant 
                                    FROM TodasLasCompras tc
                                    GROUP BY Código, Descripción,tc.Numero_Partida) 
                                            SELECT Numero_Partida AS Numero_Partida, 
                                            Código AS Código, 
                                            Descripción AS Descripción, 
                                            TotalCant AS Cantidad 
                                            FROM ResumenPorCodigo ORDER BY TotalCant DESC", new { clienteId });
    }
}
