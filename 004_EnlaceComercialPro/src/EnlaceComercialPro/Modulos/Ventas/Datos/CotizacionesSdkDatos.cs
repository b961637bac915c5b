/*
 * Reads quotation data for the SDK console through Dapper. Each static method runs its own SQL on
 * the connection the caller passes in, with no shared state and no required call order.
 * ListarAsync builds optional WHERE fragments, then sends a paged query and a matching count in
 * one batch. CabeceraAsync returns one header row with customer, issuer and catalog fields, plus
 * an IsLinked flag that ORs existence checks across linked invoices, orders and delivery notes.
 * PartidasAsync returns line items with computed amounts and stock columns. The other methods
 * search customers, fetch the issuer, choose a print template path by type and read a quotation's
 * customer id.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>
    /// Capa de datos <u>exclusiva</u> de la consola SDK de Cotizaciones.
    /// </summary>
    public static class CotizacionesSdkDatos
    {
        /// <summary>
        /// Listado + rangos de fecha + cliente + folio + total + Facturada, con el total de filas.
        /// </summary>
        public static async Task<(List<dynamic> Filas, int Total)> ListarAsync(
            IDbConnection db,
            int offset,
            int limit,
            DateTime? fromDt,
            DateTime? toDt,
            long? clienteId,
            string? folio,
            string? search)
        {
            // A null or zero-length folio adds no clause. Otherwise the text matches as a
            // substring of either Folio or SerieFolio, so "15" keeps both "A-150" and "0015". The
            // value travels as the @folio parameter and only the fixed clause text is
            // concatenated. The same fragment is placed in both the paged and the count query.
            string folioFilter = (folio is null || folio.Length == 0) ? ""
                : "AND (a.Folio LIKE '%' + @folio + '%' OR a.SerieFolio LIKE '%' + @folio + '%')";
            // Only a positive id filters by customer, so null, 0 and negative ids all list every
            // customer. When clienteId is null, args still sends cli as 0, but the clause is
            // absent and the value goes unused.
            string clienteSql = (clienteId.HasValue && clienteId.Value > 0)
                ? "AND a.ClienteID = @cli" : "";

            // Stays empty unless search has text. An empty fragment concatenated into both queries
            // leaves their WHERE unchanged.
            string searchSql = "";
            // string.IsNullOrEmpty treats null and zero-length alike. A search of only spaces is
            // not empty and would be matched literally with LIKE.
            if (!string.IsNullOrEmpty(search))
            {
                // One @search value is tested as a substring against customer names and RFC (alias
                // c), issuer name and RFC (alias e), and quotation Folio, SerieFolio and Serie
                // (alias a). The ORs are wrapped in parentheses so the group is ANDed as a whole
                // with the other filters. Without them, the AND before the first OR would bind
                // only to the first test. The aliases are valid because the fragment is inserted
                // inside the inner subquery, where a, c and e are in scope.
                searchSql =
                    "AND (" +
                        "c.RazonSocial       LIKE '%' + @search + '%'" +
                        " OR c.NombreRazonSocial LIKE '%' + @search + '%'" +
                        " OR c.NombreComercial   LIKE '%' + @search + '%'" +
                        " OR c.RFC               LIKE '%' + @search + '%'" +
                        " OR e.BusinessName      LIKE '%' + @search + '%'" +
                        " OR e.RFC               LIKE '%' + @search + '%'" +
                        " OR a.Folio             LIKE '%' + @search + '%'" +
                        " OR a.SerieFolio        LIKE '%' + @search + '%'" +
                        " OR a.Serie             LIKE '%' + @search + '%'" +
                    ")";
            }

            // The date range applies to D.FechaEmision, the emission date of the single detail row
            // chosen by CROSS APPLY (the latest one for the quotation). It does not apply to a
            // header column.
            string dateSql = "";
            // BETWEEN includes both ends. A toDt carrying a midnight time therefore keeps rows
            // stamped exactly at midnight and drops later times on that day. Supplying only one
            // bound gives an open range on the other side.
            if (fromDt.HasValue && toDt.HasValue)      dateSql = "AND D.FechaEmision BETWEEN @fromDt AND @toDt";
            else if (fromDt.HasValue)                   dateSql = "AND D.FechaEmision >= @fromDt";
            else if (toDt.HasValue)                     dateSql = "AND D.FechaEmision <= @toDt";

            // The inner subquery keeps quotations whose DeletedOn is null or '1900-01-01' and that
            // have at least one detail row, because CROSS APPLY drops headers with none. Total
            // comes from that latest detail row as ImporteBruto + IVATrasladado − IVARetenido +
            // IEPSTrasladado, e.g. 100 + 16 − 4 + 0 = 112. The outer LEFT JOIN keeps rows without
            // an invoice. Serie " A " with Folio "15" gives "[A15]". Cliente, RazonSocial and
            // NombreComercial all carry the customer's NombreRazonSocial. Paging sorts by
            // IdCotizacion DESC, so offset 40 with limit 20 returns rows 41–60, newest first.
            string sqlPag =
                "SELECT A.*,\n" +
                // Facturada: '' si IsSaved=0, '[SERIE-FOLIO]' si CFDI no cancelado, '¡¡ CANCELADO !!' si cancelado.
                "    Facturada = CASE\n" +
                "        WHEN    A.IsSaved = 0              THEN ''\n" +
                "        WHEN    ISNULL(F.Cancelado, 0) = 1 THEN '¡¡ CANCELADO !!'\n" +
                "        ELSE    (CASE WHEN LTRIM(RTRIM(ISNULL(F.Serie,''))) != ''\n" +
                "                      THEN '[' + LTRIM(RTRIM(F.Serie)) + ISNULL(F.Folio,'') + ']'\n" +
                "                      ELSE '[' + ISNULL(F.Folio,'') + ']' END) END,\n" +
                "    A.NombreRazonSocial AS Cliente,\n" +
                "    A.NombreRazonSocial AS RazonSocial,\n" +
                "    A.NombreComercial   AS NombreComercial,\n" +
                "	 A.RFC				 AS RFC\n" +
                "FROM (\n" +
                "    SELECT a.IdCotizacion, a.Folio + ' | ' + a.SerieFolio AS Details, (D.Total) AS Total,\n" +
                "           a.SentEmail,\n" +
                "           c.NombreRazonSocial COLLATE SQL_Latin1_General_CP1_CI_AI NombreRazonSocial,\n" +
                "           c.RazonSocial       COLLATE SQL_Latin1_General_CP1_CI_AI RazonSocial,\n" +
                "           c.NombreRazonSocial COLLATE SQL_Latin1_General_CP1_CI_AI AS NombreComercial,\n" +
                "		   c.RFC			   COLLATE SQL_Latin1_General_CP1_CI_AI RFC,\n" +
                "           e.BusinessName AS Emisor,\n" +
                "           D.FechaEmision AS fechaEmision, a.ClienteID, a.EmpresaID, a.SistemaID,\n" +
                "           ISNULL(a.QrCode, '') AS EstatusSolicitud,\n" +
                "           ISNULL(a.IsSaved, 0) AS IsSaved, a.IdFacturacion\n" +
                "    FROM " + T.CotizacionesEncabezado + " a\n" +
                "    INNER JOIN " + T.EmpresasEmisoras + " e ON a.EmpresaID = e.IdEmpresa\n" +
                "    INNER JOIN " + T.Clientes        + " c ON a.ClienteID   = c.Id\n" +
                "    LEFT  JOIN " + T.Monedas         + " m ON a.IdMoneda    = m.IdMoneda\n" +
                "    CROSS APPLY (\n" +
                "        SELECT TOP 1\n" +
                "               det.ImporteBruto + det.IVATrasladado - det.IVARetenido + det.IEPSTrasladado AS Total,\n" +
                "               det.FechaEmision\n" +
                "        FROM " + T.CotizacionesDetalle + " det\n" +
                "        WHERE det.IdCotizacion = a.IdCotizacion\n" +
                "        ORDER BY det.FechaEmision DESC\n" +
                "    ) D\n" +
                "    WHERE ISNULL(a.DeletedOn, '1900-01-01') = '1900-01-01' "
                +               dateSql + " " + clienteSql + " " + folioFilter + " " + searchSql + "\n" +
                ") A\n" +
                $"LEFT JOIN {T.CfdiBaseIngreso} F ON F.IdFacturacion = A.IdFacturacion\n" +
                "                 AND ISNULL(F.DeletedOn, '1900-01-01') = '1900-01-01'\n" +
                "ORDER BY A.IdCotizacion DESC\n" +
                "OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;";

            // Repeats the paged query's header, issuer, customer and CROSS APPLY joins, plus the
            // same filter fragments. As a result, the count equals the rows the inner subquery can
            // yield before OFFSET/FETCH. It leaves out the currency and invoice joins, which are
            // LEFT joins that remove no row. Any filter or join added to sqlPag must also be added
            // here, or the total and the pages disagree.
            string sqlCnt =
                "SELECT COUNT(*) FROM (\n" +
                "    SELECT a.IdCotizacion, a.Folio + ' | ' + a.SerieFolio AS Details\n" +
                "    FROM " + T.CotizacionesEncabezado + " a\n" +
                "    INNER JOIN " + T.EmpresasEmisoras + " e ON a.EmpresaID = e.IdEmpresa\n" +
                "    INNER JOIN " + T.Clientes        + " c ON a.ClienteID   = c.Id\n" +
                "    CROSS APPLY (\n" +
                "        SELECT TOP 1\n" +
                "               det.ImporteBruto + det.IVATrasladado - det.IVARetenido + det.IEPSTrasladado AS Total,\n" +
                "               det.FechaEmision\n" +
                "        FROM " + T.CotizacionesDetalle + " det\n" +
                "        WHERE det.IdCotizacion = a.IdCotizacion ORDER BY det.FechaEmision DESC\n" +
                "    ) D\n" +
                "    WHERE ISNULL(a.DeletedOn, '1900-01-01') = '1900-01-01' " +
                dateSql + " " + clienteSql + " " + folioFilter + " " + searchSql + "\n" +
                ") A;";

            // Property names must match the @ parameters in the SQL. All of them are sent on every
            // call, even when the fragment that uses them was left out; SQL Server accepts unused
            // parameters. cli maps a null clienteId to 0, which is never used because clienteSql
            // is empty in that case.
            var args = new
            {
                offset,
                limit,
                fromDt,
                toDt,
                cli    = clienteId ?? 0L,
                folio,
                search,
            };

            // Both statements run in one round trip with the same parameters. The grid reader
            // yields their result sets in statement order, so the page must be read before the
            // count. The using ensures the reader is disposed once both sets are read.
            using var gridReader = await db.QueryMultipleAsync(sqlPag + "\n" + sqlCnt, args);
            // ToList buffers the page rows before the next result set is read. The grid reader is
            // forward-only, and the rows must be fully consumed before moving on to the count.
            var rows  = (await gridReader.ReadAsync()).ToList();
            // COUNT(*) without GROUP BY always returns exactly one row, including 0 when nothing
            // matches. That satisfies ReadSingleAsync, which throws when a result set does not
            // have exactly one row.
            int total = await gridReader.ReadSingleAsync<int>();
            // Total is the unpaged count, so the caller can size the pager. For example, 45
            // matches with limit 20 give 3 pages, the last holding 5 rows.
            return (rows, total);
        }

        /// <summary>Cabecera completa del documento (cliente+emisor+campos del documento).</summary>
        public static Task<dynamic?> CabeceraAsync(IDbConnection db, long id)
            => db.QueryFirstOrDefaultAsync<dynamic>(@"
SELECT TOP 1
       a.*,
       a.Folio + ' | ' + a.SerieFolio AS Details,
       c.NombreRazonSocial COLLATE SQL_Latin1_General_CP1_CI_AI AS NombreRazonSocial,
       c.RazonSocial       COLLATE SQL_Latin1_General_CP1_CI_AI AS RazonSocial,
       c.NombreComercial   COLLATE SQL_Latin1_General_CP1_CI_AI AS NombreComercial,
       c.RFC               COLLATE SQL_Latin1_General_CP1_CI_AI AS RFC,
       ISNULL(c.eMail,    '') COLLATE SQL_Latin1_General_CP1_CI_AI AS eMail,
       ISNULL(c.eMail2,   '') COLLATE SQL_Latin1_General_CP1_CI_AI AS eMail2,
       ISNULL(c.eMail3,   '') COLLATE SQL_Latin1_General_CP1_CI_AI AS eMail3,
       e.BusinessName AS Emisor, e.Colonia AS ECol, e.Codigo AS ECodigo,
       e.Calles AS ECalle, e.Delegacion AS EDeleg, e.Localidad AS ELocalidad,
       e.Estado AS EEstado, e.Municipio AS EMunicipio, e.Pais AS EPais, e.RFC AS ERFC,
       p.ObjetoImpuesto, p.UsoCFDI,
       u.ClaveFacturacion AS NomFormaPago,
       k.ClaveCFDI        AS NomUsoCfdi,
       (SELECT TOP 1 client.Id FROM "+T.Clientes+@" client
        INNER JOIN "+T.GruposAsignacion+@" x ON x.IdCliente = client.Id
        LEFT  JOIN "+T.GruposGlobal+@"     gg ON x.IdGrupo = gg.Id AND x.TipoGrupo = 2
        WHERE x.TipoGrupo = 2 AND a.GrupoPrecio IS NOT NULL
          AND a.GrupoPrecio COLLATE Latin1_General_CI_AI = gg.Nombre COLLATE Latin1_General_CI_AI
        ORDER BY client.NombreRazonSocial) AS ClienteGrupoDetalle,
       ISNULL((SELECT TOP 1 1 FROM "+T.CotizacionesDetalle+@" db WHERE db.IdCotizacion = @id AND db.NumPosicion > 0),0) AS IsPartida,
       pr.CondicionesPago,
       (ISNULL((SELECT TOP 1 1 FROM "+T.CotizacionesFacturaVinculo+@" CV2 WHERE CV2.IdCotizacion = @id AND CV2.DeletedOn='1900-01-01'),0)
        | ISNULL((SELECT TOP 1 1 FROM "+T.Pedidos+@"    PV WHERE PV.IdCotizacion          = @id AND 1 IN (PV.IsSaved,PV.SentEmail)),0)
        | ISNULL((SELECT TOP 1 1 FROM "+T.PedidosVinculo+@"    PV2 WHERE PV2.IdCotizacion = @id AND PV2.DeletedOn='1900-01-01'),0)
        | ISNULL((SELECT TOP 1 1 FROM "+T.Remisiones+@"         RV WHERE RV.IdCotizacion   = @id AND RV.DeletedOn='1900-01-01'),0)
        | ISNULL((SELECT TOP 1 1 FROM "+T.RemisionesVinculo+@"  RV2 WHERE RV2.IdCotizacion = @id AND RV2.DeletedOn='1900-01-01'),0)) AS IsLinked
FROM "+T.CotizacionesEncabezado+@" a WITH (NOLOCK)
INNER JOIN "+T.EmpresasEmisoras+@" e WITH (NOLOCK) ON e.IdEmpresa              = a.EmpresaID
INNER JOIN "+T.Clientes+@"         c WITH (NOLOCK) ON c.Id                     = a.ClienteID
LEFT  JOIN "+T.Cfdi40MetodoPago+@" u WITH (NOLOCK) ON u.ClaveCFDI = a.IdFormaPago
LEFT  JOIN "+T.Cfdi40UsoCfdi+@"    k WITH (NOLOCK) ON k.ClaveCFDI = a.IdUsoCfdi
LEFT  JOIN "+T.Productos+@"        p WITH (NOLOCK) ON p.IdProducto = a.Modalidad
LEFT  JOIN "+T.PagosCondiciones+@" pr WITH (NOLOCK) ON pr.IdPago = a.IdPago
WHERE a.IdCotizacion = @id
ORDER BY a.IdCotizacion DESC", new { id });

        /// <summary>
        /// Partidas del documento. Por línea trae las 3 columnas de stock (KS_BASE, KS_DISPONIBLE,
        /// KS_IDPRODUCTO) y el stock comprometido agrupado por partida con los precios P1-P10.
        /// </summary>
        public static async Task<List<dynamic>> PartidasAsync(IDbConnection db, long id)
            => (await db.QueryAsync<dynamic>(@"
SELECT a.IdPartida, a.IdCotizacion,
    ISNULL((SELECT TOP 1 p.NombreRazonSocial FROM "+T.Clientes+@" p WHERE p.Id = a.ClienteID),'') AS NombreRazonSocial,
    ISNULL((SELECT TOP 1 p.RazonSocial       FROM "+T.Clientes+@" p WHERE p.Id = a.ClienteID),'') AS RazonSocial,
    ISNULL((SELECT TOP 1 p.NombreComercial   FROM "+T.Clientes+@" p WHERE p.Id = a.ClienteID),'') AS NombreComercial,
    ISNULL((SELECT TOP 1 p.RFC               FROM "+T.Clientes+@" p WHERE p.Id = a.ClienteID),'') AS RFC,
    d.Serie + '-' + d.Folio AS SerieFolio, d.NoClave, d.NumPosicion, ISNULL(a.EsEmpleado,0) AS EsEmpleado,
    d.Descripcion, ISNULL(d.Descuento,0) AS Descuento, ISNULL(d.Unidad,'Unidad') AS Unidad, ISNULL(d.Cantidad,0) AS Cantidad,
    (CAST(ISNULL(d.Precio,0) AS DECIMAL(23,6))
        +(CAST(ISNULL(d.Precio,0) AS DECIMAL(23,6)) * CAST(ISNULL(d.IVA,0)     AS DECIMAL(23,6)))
        +(CAST(ISNULL(d.Precio,0) AS DECIMAL(23,6)) * CAST(ISNULL(d.IEPS,0)    AS DECIMAL(23,6)))
        -(CAST(ISNULL(d.Precio,0) AS DECIMAL(23,6)) * CAST(ISNULL(d.Retencion,0) AS DECIMAL(23,6))))   AS impPrecioUnitario,
    (CAST(ISNULL(d.Cantidad,0) AS DECIMAL(23,6)) * CAST(ISNULL(d.Precio,0) AS DECIMAL(37,13))
        +SUM(CASE WHEN ISNULL(d.PUmod,0)=0 THEN d.Precio*d.Cantidad*d.IVA     WHEN ISNULL(d.PUmod,0)=1 THEN d.PUIVA       ELSE 0 END)
        +SUM(CASE WHEN ISNULL(d.PUmod,0)=0 THEN d.Precio*d.Cantidad*d.IEPS    WHEN ISNULL(d.PUmod,0)=1 THEN d.PUIEPS      ELSE 0 END)
        -SUM(CASE WHEN ISNULL(d.PUmod,0)=0 THEN d.Precio*d.Cantidad*d.Retencion WHEN ISNULL(d.PUmod,0)=1 THEN d.PURetencion ELSE 0 END)
        -CAST(d.Precio AS DECIMAL(37,13))
            *(CASE WHEN d.ObjetoImpuesto=1 THEN CAST(d.Cantidad AS DECIMAL(37,13))*(CAST(d.IVA AS DECIMAL(37,13))+CAST(d.IEPS AS DECIMAL(37,13))-CAST(d.Retencion AS DECIMAL(37,13))) ELSE 0 END)
        )                                                                                              AS impTotal,
    CAST(d.Money AS DECIMAL(37,13))
        *(CAST(d.Cantidad AS DECIMAL(37,13)) * CAST(d.Precio AS DECIMAL(37,13))
        +CAST(d.Precio AS DECIMAL(37,13))
            *CASE WHEN d.ObjetoImpuesto=1
                THEN CAST(d.Cantidad AS DECIMAL(37,13))*(CAST(d.IVA AS DECIMAL(37,13))+CAST(d.IEPS AS DECIMAL(37,13))-CAST(d.Retencion AS DECIMAL(37,13)))
                ELSE SUM(CASE WHEN ISNULL(d.PUmod,0)=0 THEN CAST(d.IVA*d.Precio*d.Cantidad AS DECIMAL(37,13))+CAST(d.IEPS*d.Precio*d.Cantidad AS DECIMAL(37,13))-CAST(d.Retencion*d.Precio*d.Cantidad AS DECIMAL(37,13)) WHEN ISNULL(d.PUmod,0)=1 THEN CAST(d.PUIVA AS DECIMAL(37,13))+CAST(d.PUIEPS AS DECIMAL(37,13))-CAST(d.PURetencion AS DECIMAL(37,13)) ELSE 0 END) END)                 AS impMoneda,
    d.Money, ISNULL(d.PUmod,0) AS PUmod,
    ISNULL(d.PrecioOriginal,0) AS PrecioOriginal, ISNULL(d.MoneyOriginal,1) AS MoneyOriginal,
    ISNULL(d.PUOriginal,0) AS PUOriginal, ISNULL(d.PUingresado,'') AS PUingresado, ISNULL(d.ObjetoImpuesto,2) AS ObjetoImpuesto,
    ISNULL((SELECT TOP 1 um.DescripcionCorta FROM "+T.Cfdi40FormaPago+@" um WITH (NOLOCK) WHERE NULLIF(d.Unidad,'')>0 AND um.Id=d.Unidad),'') AS DescripcionCorta,
    d.Precio, ISNULL(d.IVA,0) AS IVA, ISNULL(d.IEPS,0) AS IEPS, ISNULL(d.Retencion,0) AS Retencion,
    m.Simbolo AS SimboloMoneda,
    CASE WHEN CAST(d.Money AS DECIMAL(37,13))<>1 THEN (
        CAST(d.Cantidad AS DECIMAL(37,13))*CAST(d.Precio AS DECIMAL(37,13))*CAST(d.Money AS DECIMAL(37,13))
        +CAST(d.Precio AS DECIMAL(37,13))*CAST(d.Money AS DECIMAL(37,13))
            *CASE WHEN d.ObjetoImpuesto=1
                THEN CAST(d.Cantidad AS DECIMAL(37,13))*(CAST(d.IVA AS DECIMAL(37,13))+CAST(d.IEPS AS DECIMAL(37,13))-CAST(d.Retencion AS DECIMAL(37,13)))
                ELSE SUM(CASE WHEN ISNULL(d.PUmod,0)=0 THEN CAST(d.IVA*d.Precio*d.Cantidad AS DECIMAL(37,13))+CAST(d.IEPS*d.Precio*d.Cantidad AS DECIMAL(37,13))-CAST(d.Retencion*d.Precio*d.Cantidad AS DECIMAL(37,13)) WHEN ISNULL(d.PUmod,0)=1 THEN CAST(d.PUIVA AS DECIMAL(37,13))+CAST(d.PUIEPS AS DECIMAL(37,13))-CAST(d.PURetencion AS DECIMAL(37,13)) ELSE 0 END) END) END AS SimboloMonedaComp,
    d.Clave AS ClaveSat,
    ISNULL(IIF(a.ProductoId>0 AND d.Unidad IN (SELECT IdProducto FROM "+T.ProductosServicios+@"),ISNULL((SELECT TOP 1 e.Nombre COLLATE SQL_Latin1_General_CP1_CI_AS+' ' FROM "+T.StpAlmacenPt+@" e WITH (NOLOCK) WHERE e.IdAlmacenPT=a.Unidad),'')+(d.NoClave COLLATE SQL_Latin1_General_CP1_CI_AS),'') AS poNumber,
    ISNULL(a.ProductoId,0) AS ProductoId, ISNULL(d.Money,0) AS Money, ISNULL(a.TipoPartida,0) AS TipoPartida,
    ISNULL((SELECT TOP 1 prod.Opcion FROM "+T.Productos+@" prod WHERE prod.IdProducto=(SELECT TOP 1 x.ProductoId FROM "+T.CotizacionesDetalle+@" x WHERE x.IdCotizacion=a.IdCotizacion AND x.IdPartida=a.IdPartida)),0) AS Opcion,
    ISNULL((SELECT TOP 1 e.Existencias2 FROM "+T.StpAlmacenPt+@" e WITH (NOLOCK) WHERE CAST(a.Unidad AS VARCHAR)=SUBSTRING(d.NoClave,1,NULLIF(CHARINDEX('-',d.NoClave),0)-1)),0) AS Existencias2,
    /* Columnas de stock para QueryWithStock<T> (KS_BASE/KS_DISPONIBLE/KS_IDPRODUCTO) */
    ISNULL(soh.baseOnHand, 0)                          AS KS_BASE,
    ISNULL(soh.baseOnHand, 0) - ISNULL(soc2.totalC, 0) AS KS_DISPONIBLE,
    d.ProductoId                                       AS KS_IDPRODUCTO,
    /* stock_comprometido pre-agrupado por partida a P1-P10 */
    sc.NoClave                              AS clAlmacen,
    CAST(ISNULL(sc.Disponible12,0) AS FLOAT) AS smPendiente,
    CAST(ISNULL(sc.P1V,0)  AS FLOAT) AS P1, CAST(ISNULL(sc.P2V,0)  AS FLOAT) AS P2,
    CAST(ISNULL(sc.P3V,0)  AS FLOAT) AS P3, CAST(ISNULL(sc.P4V,0)  AS FLOAT) AS P4,
    CAST(ISNULL(sc.P5V,0)  AS FLOAT) AS P5, CAST(ISNULL(sc.P6V,0)  AS FLOAT) AS P6,
    CAST(ISNULL(sc.P7V,0)  AS FLOAT) AS P7, CAST(ISNULL(sc.P8V,0)  AS FLOAT) AS P8,
    CAST(ISNULL(sc.P9V,0)  AS FLOAT) AS P9, CAST(ISNULL(sc.P10V,0) AS FLOAT) AS P10
FROM "+T.CotizacionesEncabezado+@" a
INNER JOIN "+T.CotizacionesDetalle+@" d ON a.IdCotizacion=d.IdCotizacion
LEFT  JOIN "+T.Monedas+@" m WITH (NOLOCK) ON m.IdMoneda=d.Money
/* JOIN stock = clave segmento final */
OUTER APPLY (
    SELECT TOP 1 b.BalanceOnHand AS baseOnHand
    FROM "+T.StpInventoryBalances+@" b
    INNER JOIN "+T.StpProducts+@" p ON d.NoClave = p.ClaveProduct COLLATE Latin1_General_CI_AI
    WHERE p.ProductId = b.ProductId
      AND b.ProductWhsId > 1 AND b.CompanyId = 32735
      AND b.Deactivation = '1900-01-01'
    ORDER BY b.DateInBalance DESC
) soh
OUTER APPLY (
    SELECT SUM(oc.Committed - oc.Delivered) AS totalC
    FROM "+T.StpOrderCommitmentSet+@" oc
    WHERE oc.IsCanceled = '1900-01-01' AND oc.ProductId = d.ProductoId
) soc2
/* sc agrupa stock_comprometido por partida (GROUP BY NoClave, ProductWhsId) con P1-P10 */
OUTER APPLY (
    SELECT
      ScC.ClavePartida AS NoClave,
      CAST(MAX(ScC.Disponible) * 100 AS DECIMAL(23,6)) AS Disponible12,
      MAX(CASE WHEN ScC.CategoryType = 'Price1' THEN ScC.Monto ELSE 0 END) AS P1V,
      MAX(CASE WHEN ScC.CategoryType = 'Price2' THEN ScC.Monto ELSE 0 END) AS P2V,
      MAX(CASE WHEN ScC.CategoryType = 'Price3' THEN ScC.Monto ELSE 0 END) AS P3V,
      MAX(CASE WHEN ScC.CategoryType = 'Price4' THEN ScC.Monto ELSE 0 END) AS P4V,
      MAX(CASE WHEN ScC.CategoryType = 'Price5' THEN ScC.Monto ELSE 0 END) AS P5V,
      MAX(CASE WHEN ScC.CategoryType = 'Price6' THEN ScC.Monto ELSE 0 END) AS P6V,
      MAX(CASE WHEN ScC.CategoryType = 'Price7' THEN ScC.Monto ELSE 0 END) AS P7V,
      MAX(CASE WHEN ScC.CategoryType = 'Price8' THEN ScC.Monto ELSE 0 END) AS P8V,
      MAX(CASE WHEN ScC.CategoryType = 'Price9' THEN ScC.Monto ELSE 0 END) AS P9V,
      MAX(CASE WHEN ScC.CategoryType = 'Price10' THEN ScC.Monto ELSE 0 END) AS P10V
    FROM (
        SELECT
          scD.ClavePartida,
          ItemInventoryLocationId,
          SUM(scD.Committed - scD.Delivered) AS Disponible,
          MAX(scD.Price1) AS Price1,
          MAX(scD.Price2) AS Price2,
          MAX(scD.Price3) AS Price3,
          MAX(scD.Price4) AS Price4,
          MAX(scD.Price5) AS Price5,
          MAX(scD.Price6) AS Price6,
          MAX(scD.Price7) AS Price7,
          MAX(scD.Price8) AS Price8,
          MAX(scD.Price9) AS Price9,
          MAX(scD.Price10) AS Price10
        FROM "+T.StpOrderCommitmentSet+@" scD WITH (NOLOCK)
        WHERE scD.IsCanceled = '1900-01-01'
        GROUP BY scD.NoClave, scD.ClavePartida, scD.ItemInventoryLocationId
    ) AS Src
    UNPIVOT (
        Monto FOR CategoryType IN (Price1, Price2, Price3, Price4, Price5, Price6, Price7, Price8, Price9, Price10)
    ) AS ScC
    WHERE ScC.ClavePartida = d.NoClave COLLATE Latin1_General_CI_AI
      AND ScC.Disponible > 0
    GROUP BY ScC.ClavePartida
) sc
WHERE (a.IdCotizacion=@id OR a.IdPedidoOrigen=@id)
  AND ISNULL(a.DeletedOn, '1900-01-01') = '1900-01-01' AND ISNULL(d.DeletedOn, '1900-01-01') = '1900-01-01'
GROUP BY a.IdPartida,a.IdCotizacion,d.Serie,d.NoClave,d.NumPosicion,a.EsEmpleado,
         d.Descripcion,d.Descuento,d.Unidad,d.Cantidad,
         d.Precio,d.ImporteBruto,d.IvaTrasladado,d.IepsTrasladado,d.RetTrasladado,d.ImporteNeto,
         d.ObjetoImpuesto,d.PU,d.PUmod,d.PUImporteBruto,d.PUIVA,d.PUIEPS,d.PURetencion,d.PUImporteNeto,
         d.Clave,d.Folio,d.PrecioOriginal,d.MoneyOriginal,d.PUOriginal,d.PUingresado,
         d.Money,m.Simbolo,d.IVA,d.IEPS,d.Retencion,
         a.ProductoId,a.TipoPartida,a.Unidad,a.ClienteID,
         soh.baseOnHand,soc2.totalC,d.ProductoId,
         sc.NoClave,sc.Disponible12,sc.P1V,sc.P2V,sc.P3V,sc.P4V,sc.P5V,sc.P6V,sc.P7V,sc.P8V,sc.P9V,sc.P10V
ORDER BY d.NumPosicion ASC;", new { id })).ToList();

        /// <summary>
        /// Combobox de clientes filtrado por nombre/RFC.
        /// </summary>
        public static Task<IEnumerable<dynamic>> ClientesFiltroAsync(IDbConnection db, string? q)
            => db.QueryAsync<dynamic>(@"
SELECT a.Id, a.NombreRazonSocial AS Nombre, '' AS CondicionCredito,
       ISNULL(a.DiasCredito,0) AS DiasCredito,
       ISNULL(a.DiasCredito,0) AS DiasCreditoComplemento,
       a.RFC, a.Identificador
FROM "+T.Clientes+@" a
WHERE a.Estatus = 1
  AND a.BajaLogica = '1900-01-01'
  AND ISNULL(a.NombreRazonSocial,'') <> ''
  AND (ISNULL(@q,'') = '' OR a.NombreRazonSocial COLLATE SQL_Latin1_General_CP1_CI_AI LIKE '%' + @q + '%'
       OR a.RFC COLLATE SQL_Latin1_General_CP1_CI_AI LIKE '%' + @q + '%')
ORDER BY a.NombreRazonSocial;", new { q });

        /// <summary>Emisor de la empresa maestra (razón social + RFC) que imprime el documento.</summary>
        public static Task<dynamic?> EmisorAsync(IDbConnection db)
            => db.QueryFirstOrDefaultAsync<dynamic>(@"
SELECT TOP 1 ee.RazonSocial, ee.RFC
FROM "+T.EmpresasEmisoras+@" ee WITH (NOLOCK)
WHERE ee.Ruta = 'MTR'
ORDER BY ee.IdEmpresa DESC");

        /// <summary>Plantilla Presupuesto (EsPartida) → <c>t=1</c> si BLANK ó <c>t=2</c> con detalle.</summary>
        public static Task<string?> PlantillaPorTipoAsync(IDbConnection db, int t)
            => db.QueryFirstOrDefaultAsync<string>(@"
DECLARE @pt VARCHAR(500) = ''
SELECT @pt = IIF(@t = 2, et.RutaFormatoDetalle, et.RutaFormatoBlank)
FROM "+T.CfdiEsquemaTemplate+@" et WITH (NOLOCK)
WHERE et.EsPartida > 0
SELECT @pt", new { t });

        /// <summary>Cliente del documento.</summary>
        public static Task<long?> ClienteDelDocumentoAsync(IDbConnection db, long id)
            => db.ExecuteScalarAsync<long?>(@"
SELECT a.ClienteID FROM "+T.CotizacionesEncabezado+@" a WITH (NOLOCK) WHERE a.IdCotizacion=@id
", new { id });
    }
}
