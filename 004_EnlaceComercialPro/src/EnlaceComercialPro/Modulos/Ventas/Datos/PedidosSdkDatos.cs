/*
 * Serves the order API: a filtered, paged order list with its total count, one order's header and
 * lines, customer lookup, issuer data and a document's customer. Filters are picked in C# as fixed
 * SQL fragments, while every user value travels as a Dapper parameter. Most reads use NOLOCK, so
 * they may include uncommitted rows. Each method is independent and only needs an open connection.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>Capa de datos del API SDK para pedidos.</summary>
    public static class PedidosSdkDatos
    {
        /// <summary>
        /// Returns one page of rows plus the number of rows matching the same filters, both from a
        /// single round trip.
        /// </summary>
        public static async Task<(List<object> Rows, int Total)> ListarAsync(IDbConnection db, int offset, int limit,
            DateTime? fromDt, DateTime? toDt, long? clienteId, string? folio, string? search)
        {
            // Matches the folio text exactly against either the order id or NUMERO_FOLIO; null or
            // empty adds no condition.
            var f = string.IsNullOrEmpty(folio) ? "" : "AND (CAST(P.PedidoID AS varchar) = @folio OR NUMERO_FOLIO = @folio)";
            // Zero, negative or missing client ids add no filter; @cli is still always bound, as 0
            // when absent.
            var f2 = clienteId.HasValue && clienteId.Value > 0 ? "AND P.BusinessEntityID = @cli" : "";
            // The search text matches by substring in client notes, customer name or any line's
            // product code or description, and exactly against the order id.
            var fq = string.IsNullOrEmpty(search) ? "" : @"AND (
              (P.NotasCliente LIKE '%' + @search + '%')
              OR (CAST(P.PedidoID AS varchar) = @search)
              OR (c.NombreRazonSocial LIKE '%' + @search + '%')
              OR (EXISTS (SELECT 1 FROM NETSAT_Pedidos_Partidas t2 JOIN viJiiM_Productos p2 ON t2.ProductoID = p2.ID
                          WHERE t2.PedidoID = P.PedidoID AND (p2.Codigo LIKE '%' + @search + '%' OR p2.[Descripción] LIKE '%' + @search + '%'))))";

            // The end date is inclusive by whole day: comparing with less than the next day keeps
            // orders at any time on toDt. With neither bound the condition is 1 = 1.
            var where = fromDt.HasValue && toDt.HasValue ? "P.FechaPedido >= @FromDt AND P.FechaPedido < DATEADD(day, 1, @ToDt)" : fromDt.HasValue ? "P.FechaPedido >= @FromDt" : toDt.HasValue ? "P.FechaPedido < DATEADD(day, 1, @ToDt)" : "1 = 1";
            // Two statements run in order: first the page, newest FechaPedido first with PedidoID
            // breaking ties so paging stays stable, then the count under the same WHERE. In pen,
            // quantity text up to a hyphen is taken as the number, and otherwise commas are
            // dropped, so '10-12' counts 10, '1,200' counts 1200 and unparsable text 0. From the
            // order's total it subtracts quantities on sales documents of the same customer with
            // non-negative status, not deleted, issued on or after the order date, for any product
            // the order contains.
            var sql = $@"
                SELECT P.PedidoID as id,
                    CASE
                        WHEN P.TipoEntrega = 'Servicio' THEN 'Direccion: ' + ISNULL(P.DireccionEntrega, 'Sin Direccion') + ' (' + ISNULL(P.Periodicidad, '-') + ')'
                        ELSE P.NotasCliente
                    END AS nota,
                    ISNULL(co.Nombre + ', ' + d.Municipio, '') AS lugar,
                    P.Planta AS planta,
                    ISNULL(c.NombreRazonSocial, 'Cliente Desconocido') AS raz,
                    P.BusinessEntityID as clienteId,
                    P.FechaPedido as fec,
                    ISNULL(P.FechaCrea, GETDATE()) as crea,
                    P.NUMERO_FOLIO as folio,
                    P.CreadoPedido,P.Prospecto,
                    UPPER(R.Nombre) as creadousr,
                    P.Estatus as sta,
                    ISNULL(P.Total, 0) as tot,
                    (ISNULL((SELECT SUM(CASE WHEN CHARINDEX('-', LTRIM(RTRIM(t2.Cantidad))) > 0 THEN ISNULL(TRY_CAST(LEFT(LTRIM(RTRIM(t2.Cantidad)), CHARINDEX('-', LTRIM(RTRIM(t2.Cantidad))) - 1) AS INT), 0) ELSE ISNULL(TRY_CAST(REPLACE(LTRIM(RTRIM(t2.Cantidad)), ',', '') AS INT), 0) END) FROM NETSAT_Pedidos_Partidas t2 WHERE t2.PedidoID = P.PedidoID), 0) - ISNULL((SELECT SUM(CASE WHEN CHARINDEX('-', LTRIM(RTRIM(t3.Cantidad))) > 0 THEN ISNULL(TRY_CAST(LEFT(LTRIM(RTRIM(t3.Cantidad)), CHARINDEX('-', LTRIM(RTRIM(t3.Cantidad))) - 1) AS INT), 0) ELSE ISNULL(TRY_CAST(REPLACE(LTRIM(RTRIM(t3.Cantidad)), ',', '') AS INT), 0) END) FROM Doc_Ventas_Partidas t3 INNER JOIN Doc_Ventas ft3 ON t3.Doc_ID = ft3.Doc_ID WHERE t3.ProdServ_ID IN (SELECT t2r.ProductoID FROM NETSAT_Pedidos_Partidas t2r WHERE t2r.PedidoID = P.PedidoID) AND ISNULL(ft3.Estado, 0) >= 0 AND ISNULL(ft3.Borrado, 0) = 0 AND ft3.FechaEmision >= P.FechaPedido AND ft3.BusinessEntityId = P.BusinessEntityID), 0)) as pen
                FROM NETSAT_PEDIDOS P WITH (NOLOCK)
                LEFT JOIN [EnlaceWebpro].[dbo].[BusinessEntityCustomer] c WITH (NOLOCK) ON c.BusinessEntityID = P.BusinessEntityID
                LEFT JOIN jiiM_CuentaAdd d WITH (NOLOCK) ON P.ProspectoID = d.CuentaId and d.Tipo='Entrega'
                LEFT JOIN jiiM_Paises pa WITH (NOLOCK) ON d.Pais = pa.Id
                LEFT JOIN jiiM_Estado ej WITH (NOLOCK) ON ej.Id = d.Est and ej.Id_Pais=d.Pais
                LEFT JOIN jiiM_Cmpio cc WITH (NOLOCK) ON cc.Id = d.Mun and cc.Id_Edo=d.Est and cc.Id_Pais=d.Pais
                LEFT JOIN jiiM_Coleccion co WITH (NOLOCK) ON co.Id=cc.Id_Cmpio AND co.Catalogo='Colonias'
                LEFT JOIN Registro_Usuarios R ON R.UsrId_codigo = P.Usuario_Registro
                WHERE {where}
                {f} {f2} {fq}
                ORDER BY  P.FechaPedido DESC, P.PedidoID DESC
                OFFSET @Offset ROWS FETCH NEXT @Limit ROWS ONLY;
                SELECT COUNT(1)
                FROM NETSAT_PEDIDOS P WITH (NOLOCK)
                LEFT JOIN [EnlaceWebpro].[dbo].[BusinessEntityCustomer] c WITH (NOLOCK) ON c.BusinessEntityID = P.BusinessEntityID
                LEFT JOIN jiiM_CuentaAdd d WITH (NOLOCK) ON P.ProspectoID = d.CuentaId and d.Tipo='Entrega'
                LEFT JOIN jiiM_Paises pa WITH (NOLOCK) ON d.Pais = pa.Id
                LEFT JOIN jiiM_Estado ej WITH (NOLOCK) ON ej.Id = d.Est and pa.Id=d.Pais and d.Pais=ej.Id_Pais
                LEFT JOIN jiiM_Cmpio cc WITH (NOLOCK) ON cc.Id = d.Mun  and ej.Id=cc.Id_Edo and d.Pais=cc.Id_Pais
                LEFT JOIN jiiM_Coleccion co WITH (NOLOCK) ON co.Id=cc.Id_Cmpio AND co.Catalogo='Colonias'
                LEFT JOIN Registro_Usuarios R ON R.UsrId_codigo = P.Usuario_Registro
                WHERE {where}
                {f} {f2} {fq};";
            // Parameters are bound by name, and ones a fragment does not use are simply left
            // unreferenced.
            using var gr = await db.QueryMultipleAsync(sql, new { offset, limit, fromDt, toDt, cli = clienteId ?? 0L, folio, search });
            // Results must be read in statement order: the page rows first as dynamic objects,
            // then the single count value.
            var rows = (await gr.ReadAsync()).ToList();
            var total = await gr.ReadSingleAsync<int>();
            return (rows, total);
        }

        /// <summary>
        /// Returns null when the order does not exist.
        /// </summary>
        public static Task<dynamic?> CabeceraAsync(IDbConnection db, long id)
            => db.QueryFirstOrDefaultAsync(@"SELECT P.NUMERO_FOLIO AS folio, P.FechaPedido AS fecha, P.PedidoID AS pedidoId, P.BusinessEntityID AS clienteId,P.TransportistaID as transportistaId 
                    FROM NETSAT_Pedidos P WITH (NOLOCK) WHERE P.PedidoID=@id", new { id });

        /// <summary>
        /// Each line is tagged 'P' and joined to its product. The inner join drops lines whose
        /// product is missing from viJiiM_Productos, and a null cost or price comes back as 0.
        /// </summary>
        public static async Task<List<object>> PartidasAsync(IDbConnection db, long id)
            => (await db.QueryAsync(@"SELECT 'P' AS tipo, 
                        T1.ProductoID AS productoId, 
                        T1.Cantidad AS cantidad, 
                        ISNULL(T1.COSTO,0) AS costo, 
                        ISNULL(T1.Precio,0) AS precio,
                        ISNULL(p.[Descripción],'')
                            AS descripcion,
                        ISNULL(p.clave_prodserv,'') AS claveProductoServicio,
                        ISNULL(p.ClaveUnidad,'') AS claveUnidad,
                        p.Unidad AS unidad,p.Codigo as codigo, p.[Tipo de Producto] as tiposs
                    FROM NETSAT_Pedidos_Partidas T1 WITH (NOLOCK)
                            INNER JOIN viJiiM_Productos p WITH (NOLOCK) ON p.ID=t1.ProductoID
                    WHERE T1.PedidoID=@id",
                        new { id })).ToList<object>();

        /// <summary>
        /// At most 500 active customers whose name or RFC contains q; an empty q matches every
        /// active customer with a name or RFC.
        /// </summary>
        public static Task<IEnumerable<object>> ClientesFiltroAsync(IDbConnection db, string q)
            => db.QueryAsync("SELECT TOP 500 BusinessEntityID AS id, NombreRazonSocial AS nombreRazonSocial, ISNULL(RFC,'') AS rfc FROM [EnlaceWebpro].[dbo].[BusinessEntityCustomer] WITH (NOLOCK) WHERE Estatus=1 AND (NombreRazonSocial LIKE '%' + @q + '%' OR RFC LIKE '%' + @q + '%')", new { q });

        /// <summary>
        /// MAX is taken per column over all non-cancelled records with a regime, so the regime and
        /// postal code can come from different records; with no such record both are null.
        /// </summary>
        public static Task<dynamic?> EmisorAsync(IDbConnection db)
            => db.QueryFirstOrDefaultAsync(@"SELECT MAX(EmisorRegimenFiscal) AS RegimenFiscal, MAX(LugarExpedicion) AS CodigoPostal FROM CFDI_S WITH (NOLOCK) WHERE can_FE=0 AND can_SD=0 AND EmisorRegimenFiscal IS NOT NULL AND EmisorRegimenFiscal <> ''");

        /// <summary>
        /// Null both when the document does not exist and when its Cve_Clpv is null.
        /// </summary>
        public static Task<long?> ClienteDelDocumentoAsync(IDbConnection db, long id)
            => db.ExecuteScalarAsync<long?>("SELECT Cve_Clpv FROM Doc_Ventas WITH (NOLOCK) WHERE Doc_ID=@id", new { id });
    }
}
