/*
 * Read queries for the follow-up view. Three schema probes run at call time and decide which
 * optional tables and columns the SQL builders splice in, so no generated statement names an
 * object the database lacks. The readers return an entry's linked invoices with live, cancelled
 * and approval flags, and its line balances against purchase-order lines and prior links. They
 * also return read-only state proposals for the caller to apply, and the dashboard list. That list
 * takes entries since a date whose STATUS is not 0, whose INT57068543 is not 2, and which are
 * neither '<TERMINADO>' nor '<CANCELADO>'. Closing or reopening a balance therefore removes an
 * entry from it. Its Extra column is the leading number of StrProp8, or '0'.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>
    /// Consultas y escrituras del laboratorio «Seguimiento». Todo el ESTADO que
    /// lee/borra/liga/cierra llama a método de <see cref="BuzonOCLigarServicio"/>.
    /// </summary>
    public static class BuzonOCSeguimientoDatos
    {
        /// <summary>
        /// Existe la tabla extra de facturas ligadas. Si NO, el buzón no debe
        /// calcular ni pintar las ligas extra: su presencia era lo que dejaba
        /// casi todas en «Por confirmar». Se resuelve en el momento, no a fuego.
        ///
        /// Columna de cancelación: no todas las bases la tienen. Se detecta
        /// para que el backup simple (1 renglón con fecha vacía = activo)
        /// siga funcionando sin explotar en la otra base.
        /// </summary>
        public static async Task<bool> TablaFacturasAsync(IDbConnection c, IDbTransaction tx = null)
            => await c.ExecuteScalarAsync<int>(
                @"SELECT CASE WHEN OBJECT_ID('Enlace.dbo.Context_Extra_OCBuzonFactura','U') IS NULL THEN 0 ELSE 1 END",
                transaction: tx) == 1;

        /// <summary>
        /// COL_LENGTH returns NULL when either the table or the column is missing, so this also
        /// returns false when the invoice table itself does not exist. The result feeds colCancel
        /// in FacturasDeEntradasAsync. When it is false, that query emits a constant 0 for
        /// Cancelado instead of naming CancelContract, so the same SQL runs on databases with or
        /// without the column.
        /// </summary>
        public static async Task<bool> ColumnaCancelacionAsync(IDbConnection c, IDbTransaction tx = null)
            => await c.ExecuteScalarAsync<int>(
                @"SELECT CASE WHEN COL_LENGTH('Enlace.dbo.Context_Extra_OCBuzonFactura','CancelContract') IS NULL THEN 0 ELSE 1 END",
                transaction: tx) == 1;

        /// <summary>
        /// Aprobaciones de CORREOS FISCALES SAT del INGRESO (14402: CFDI 4.0,
        /// Notificación: correo del cliente en eBanking). Tabla propia —la
        /// 9211 es Ventas>Facturación— con el MISMO ciclo que el CSS: Enviar
        /// = PARENT 0 vivo; al aprobarse se conserva con PARENT=1 (cada intento
        /// la reemplaza y se acumula); cancelado o
        /// borrado = EnvioLimpiar del buzón. Leído es TERMINAL (el navegador
        /// apagaría una espera infinita). Quien aprueba nada en el navegador
        /// se ve sin que lo tocaran; sin la tabla solo rige DATEAPPROVED.
        /// </summary>
        public static async Task<bool> TablaEnviosAsync(IDbConnection c, IDbTransaction tx = null)
            => await c.ExecuteScalarAsync<int>(
                @"SELECT CASE WHEN OBJECT_ID('Enlace.dbo.Context_Extra_OCBuzonEnvio','U') IS NULL THEN 0 ELSE 1 END",
                transaction: tx) == 1;

        /// <summary>
        /// Facturas (vivas) por idEntrante. Una FILA VACÍA es válida (liga extra
        /// que no abrió factura): se conserva como estado. lista limita las
        /// entradas a las que SE MUESTRAN (null = todas). Lee OCDetail y la tabla
        /// extra por TEXTO (invariantes del proyecto se verificaron sin #).
        /// </summary>
        public static Task<IEnumerable<BuzonFacturaSeguimiento>> FacturasDeEntradasAsync(
            IDbConnection c, List<int> lista, bool colCancel, bool tablaEnvio,
            IDbTransaction tx = null)
        {
            // A null list adds no filter and returns every OCDetail row. Otherwise Dapper expands
            // 'IN @ids' into one parameter per element, and an empty list yields no rows rather
            // than all rows.
            var where = lista == null ? "" : "AND d.idEntrante IN @ids";
            // The statement is assembled from the two flags. The LEFT JOINs keep OCDetail rows
            // whose document no longer exists, and those rows come back with Viva 0 and NULL
            // document fields. When tablaEnvio is true, approval comes from the Envio row: PARENT
            // 1 sets Aprobada. PARENT 0 on a live document sets AprobacionEnviada, so a deleted
            // document with PARENT 0 gives 0. Aprobacion is then the constant '1900-01-01'.
            // Without the table, DATEAPPROVED alone drives Aprobacion and Aprobada. A NULL
            // ActivoExtra reads as 1.
            var sql = $@"
SELECT d.idEntrante, d.idEntradaNode, d.StrProp7 TipoRef, doc.Serie+' '+doc.Folio Text,
       doc.DocDate Date, doc.Amount, doc.Currency, doc.AmountBase,
       doc.UnitPrice, doc.Discount, doc.UseExchange, doc.Exchange,
       ISNULL(d.ActivoExtra,1) ActivoExtra, RTRIM(cf.UUID) CfdiID, {(colCancel ? "CONVERT(bit,CASE WHEN d.CancelContract=1 THEN 1 ELSE 0 END)" : "CONVERT(bit,0)")} Cancelado,
       {(tablaEnvio ? "'1900-01-01'" : "cf.DATEAPPROVED")} Aprobacion,
       {(tablaEnvio ? "CONVERT(bit,CASE WHEN envA.PARENT=1 THEN 1 ELSE 0 END)" : "CONVERT(bit,CASE WHEN cf.DATEAPPROVED IS NOT NULL THEN 1 ELSE 0 END)")} Aprobada,
       {(tablaEnvio ? "CONVERT(bit,CASE WHEN envA.Idencontrato IS NOT NULL AND envA.PARENT=0 AND ISNULL(doc.DeletedOn,'1900-01-01')='1900-01-01' AND doc.CancelledOn IS NULL THEN 1 ELSE 0 END)" : "CONVERT(bit,0)")} AprobacionEnviada,
       CONVERT(bit,CASE WHEN doc.DocumentID IS NOT NULL AND ISNULL(doc.DeletedOn,'1900-01-01')='1900-01-01' AND doc.CancelledOn IS NULL THEN 1 ELSE 0 END) Viva
  FROM Enlace.dbo.OCDetail d
  LEFT JOIN Enlace.dbo.DocEnc doc ON doc.DocumentID = d.idEntradaNode
  LEFT JOIN Enlace.dbo.DocEncFiscal cf ON cf.DocumentID = d.idEntradaNode{(tablaEnvio ? @"
  LEFT JOIN Enlace.dbo.Context_Extra_OCBuzonEnvio envA ON envA.Idencontrato = d.idEntradaNode" : "")}
 WHERE 1=1 {where}
 ORDER BY d.idEntrante DESC, d.linea";
            // The only runtime value sent is the ids parameter, because the flags only choose
            // fixed SQL fragments. Passing tx lets this read see OCDetail rows inserted earlier in
            // the same transaction.
            return c.QueryAsync<BuzonFacturaSeguimiento>(sql, new { ids = lista }, tx);
        }

        /// <summary>
        /// Renglones de una entrada con su saldo en vivo. listo=true completa el
        /// staging con los agotados (KEEPFIXED PLAN termina sin dejar huellas).
        /// Porta con cambios respecto a func.css: QtyPart física de OCDetail y
        /// destino vía RENGOC.CODMONEDA (copiar tardo-afectadas da DESTINO null
        /// de CUENOM).
        /// </summary>
        public static Task<IEnumerable<BuzonSaldoLinea>> SaldoLineasAsync(IDbConnection c, int idEntrante, bool listo, IDbTransaction tx = null)
        {
            // Builds one row per staging line, or more, because the LEFT JOIN to OCDetail repeats
            // a line once for each link row on it. With listo false, the inner JOIN drops lines
            // without an RENGOC row whose STATUS is not 'Y'. With listo true, those lines stay and
            // show ISNULL zeros. YaLigado sums the READQTY that InsertarLigaAsync writes for the
            // same entry and line. Quantities lose their commas before TRY_CAST, and text that
            // does not convert counts as 0. When the MMONEDA symbol is M or N and FACTORC is
            // positive, the document quantity adds quantity times factor: '1,200' with factor 2
            // gives 1200 + 2400 = 3600. Vence is STRPROP6 plus CUENTASALDO+1 days.
            var sql = $@"
SELECT ISNULL(r.RENGLON,s.Linea) Idetrengoc,
       s.Linea, s.RenglonText,
       ISNULL(r.Codnoprod,'') Codnoprod,
       my.CODIGO_REF_PROVEEDOR CodigoRef, my.COPIA_DESCRIPCION_RENGLON CopiaDescripcion,
       ISNULL(r.PrecioU,0) PrecioU,
       ISNULL(r.UNIDADES,0) Pedido,
       (SELECT ISNULL(SUM(ReadQty),0) FROM Enlace.dbo.OCDetail od WHERE od.idEntrante=s.idEntrante AND od.idNodeLine=s.Linea) YaLigado,
       ISNULL(TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10)),0)+ISNULL(CASE WHEN l.Simbolo IN ('M','N') AND ISNULL(TRY_CAST(u.FACTORC AS decimal(38,10)),0)>0 THEN TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10))*TRY_CAST(u.FACTORC AS decimal(38,10)) ELSE 0 END) StagingCantidadMonedaDocumento,
       ISNULL(TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10)),0) StagingCantidadMonedaRenglon,
       NULLIF(RTRIM(my.UNIDADMEDIDA),'') UnidadCantidadStaging,
       d.ARTICULO_COMPRA ArticuloCompra,
       my.COPIA_PRECIO_PROVEEDOR CopiaPrecioProveedor,
       ISNULL(r.PrecioU,0) CopiaPrecioCabal,
       ISNULL((SELECT TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10))*COALESCE(NULLIF(my.COPIA_PRECIO_PROVEEDOR,''),(SELECT TOP 1 d2.Amount/NULLIF(TRY_CAST(REPLACE(d2.Quantity,',','') AS decimal(38,10)),0) FROM Enlace.dbo.DocEnc d2 INNER JOIN Enlace.dbo.ItemPrice ip2 ON ip2.BussinessEntityID=d2.BussinessEntityID AND ip2.BussinessEntityAccountID=d2.BussinessEntityAccountID AND ip2.PriceIndex=1 AND ip2.Price>0 LEFT JOIN Enlace.dbo.ItemPruebasMtx o2 ON o2.ItemMtxID=TRY_CAST(d2.ItemID AS int) WHERE ip2.ArticleID=TRY_CAST(p.itemid AS bigint) AND ISNULL(o2.ModularItem,TRY_CAST(d2.ItemID AS int))=TRY_CAST(p.itemid AS bigint) AND (ISNULL(TRY_CAST(d.ARTICULO_COMPRA AS bigint),0)<=0 OR TRY_CAST(d2.Amount AS decimal(38,10))/NULLIF(TRY_CAST(REPLACE(d2.Quantity,',','') AS decimal(38,10)),0)=TRY_CAST(d.ARTICULO_COMPRA AS decimal(38,10))) AND d2.DocDate>=DATEADD(day,-365,GETDATE()) ORDER BY d2.DocDate DESC,d2.DocumentID DESC)),0) CopiaValorAlmacen,
       ISNULL((SELECT TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10))*COALESCE(NULLIF(my.COPIA_PRECIO_PROVEEDOR,''),(SELECT TOP 1 d2.Amount/NULLIF(TRY_CAST(REPLACE(d2.Quantity,',','') AS decimal(38,10)),0) FROM Enlace.dbo.DocEnc d2 INNER JOIN Enlace.dbo.ItemPrice ip2 ON ip2.BussinessEntityID=d2.BussinessEntityID AND ip2.BussinessEntityAccountID=d2.BussinessEntityAccountID AND ip2.PriceIndex=1 AND ip2.Price>0 LEFT JOIN Enlace.dbo.ItemPruebasMtx o2 ON o2.ItemMtxID=TRY_CAST(d2.ItemID AS int) WHERE ip2.ArticleID=TRY_CAST(p.itemid AS bigint) AND ISNULL(o2.ModularItem,TRY_CAST(d2.ItemID AS int))=TRY_CAST(p.itemid AS bigint) AND (ISNULL(TRY_CAST(d.ARTICULO_COMPRA AS bigint),0)<=0 OR TRY_CAST(d2.Amount AS decimal(38,10))/NULLIF(TRY_CAST(REPLACE(d2.Quantity,',','') AS decimal(38,10)),0)=TRY_CAST(d.ARTICULO_COMPRA AS decimal(38,10))) AND d2.DocDate>=DATEADD(day,-365,GETDATE()) ORDER BY d2.DocDate DESC,d2.DocumentID DESC)),0) CopiaValorCabal,
       ISNULL(r.R_TIPORIGEN,'') R_TIPORIGEN,
       IIF(o.MODELO_ENVASADO IS NULL,ISNULL(r.Destino,''),ISNULL(cp.CUENTARIO,c.DESTINO)) DestinoEfectivo,
       ISNULL(cp.CUENTARIO,c.DESTINO) OverrideCompra,
       ISNULL(r.R_COSTO00,0) CostoUnitario,
       IIF(EXISTS (SELECT 1 FROM Saint.LIBVTA.RENGOC ce JOIN Saint.LIBVTA.MULTIIGV mi ON mi.NroUnico=ce.MULTIIGV WHERE ce.CODIGO COLLATE DATABASE_DEFAULT=s.RenglonText COLLATE DATABASE_DEFAULT AND mi.ALICUOTA>''),1,0) AlicuotaIVA,
       DATEADD(DAY,CAST(p.CUENTASALDO+1 AS int),CAST(p.STRPROP6 AS date)) Vence,
       DATEDIFF(DAY,DATEADD(DAY,CAST(p.CUENTASALDO+1 AS int),CAST(p.STRPROP6 AS date)),GETDATE()) DiasAtrasado,
       ISNULL(TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10)),0)*TRY_CAST(REPLACE(s.Amount,',','') AS decimal(38,10))/NULLIF(TRY_CAST(REPLACE(s.Quantity,',','') AS decimal(38,10)),0) MontoLinea,
       DATEADD(DAY,CAST(ISNULL(m.COSTO,0) AS int),CAST(p.STRPROP6 AS date)) AlmacenFechaLiquido,
       ISNULL(ISNULL(k.PERCEPCION,m.INT570685405),0) AlmacenPercepcion,
       CASE WHEN DATEADD(DAY,CAST(ISNULL(m.COSTO,0) AS int),CAST(p.STRPROP6 AS date))<CAST(GETDATE() AS date) THEN ISNULL(TRY_CAST(m.ABIERTO AS decimal(38,10)),0) ELSE 0 END AlmacenAdelanto,
       DATEADD(DAY,ISNULL(ISNULL(k.PERCEPCION,m.INT570685405),0),CASE WHEN DATEADD(DAY,CAST(ISNULL(m.COSTO,0) AS int),CAST(p.STRPROP6 AS date))<CAST(GETDATE() AS date) THEN ISNULL(TRY_CAST(m.ABIERTO AS decimal(38,10)),0) ELSE 0 END) AlmacenSaldoVence,
       (SELECT TOP 1 SysDate FROM Enlace.dbo.Context_Extra_OCBuzonBitacora b2 WHERE b2.idEntrante=s.idEntrante AND b2.Accion<>'REVISION' ORDER BY SysDate DESC) IntervencionFecha
  FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntradaDetalle s
  {(listo ? "LEFT JOIN" : "JOIN")} Saint.LIBVTA.RENGOC r ON r.CODIGO COLLATE DATABASE_DEFAULT=s.RenglonText COLLATE DATABASE_DEFAULT AND r.STATUS<>'Y'
  LEFT JOIN Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada p ON p.idEntrante=s.idEntrante
  LEFT JOIN Enlace.dbo.XmlOrdCmpMy my ON my.PROVEEDOR=s.StrProp16 AND my.ORDEN_COMPRA=s.StrProp17 AND my.PARTIDA=s.Linea AND my.SYSDATE=(SELECT MAX(my2.SYSDATE) FROM Enlace.dbo.XmlOrdCmpMy my2 WHERE my2.PROVEEDOR=my.PROVEEDOR AND my2.ORDEN_COMPRA=my.ORDEN_COMPRA AND my2.PARTIDA=my.PARTIDA)
  LEFT JOIN Enlace.dbo.OCDetail d ON d.idEntrante=s.idEntrante AND d.idNodeLine=s.Linea
  OUTER APPLY (SELECT TOP 1 i.* FROM Enlace.dbo.ItemPruebasMtx i WHERE i.ItemMtxID=ISNULL(TRY_CAST(d.ARTICULO_COMPRA AS bigint),-1) AND ISNULL(i.ModularItem,i.ItemMtxID)=TRY_CAST(p.itemid AS bigint)
                 AND (NULLIF(my.NUMERO_PEDIDO,'') IS NULL OR i.DESCRIPTION=my.NUMERO_PEDIDO)
            ORDER BY CASE WHEN i.DESCRIPTION=my.NUMERO_PEDIDO THEN 0 ELSE 1 END,i.SYSDATE DESC) o
  OUTER APPLY (SELECT TOP 1 i.* FROM Enlace.dbo.ItemPruebasMtx i WHERE i.ItemMtxID=ISNULL(TRY_CAST(d.ARTICULO_COMPRA AS bigint),-1) AND ISNULL(i.ModularItem,i.ItemMtxID)=TRY_CAST(p.itemid AS bigint)
                 AND (NULLIF(my.NUMERO_PEDIDO,'') IS NULL OR i.DESCRIPTION=my.NUMERO_PEDIDO) AND ISNULL(i.CUENTARIO,'')<>''
            ORDER BY CASE WHEN i.DESCRIPTION=my.NUMERO_PEDIDO THEN 0 ELSE 1 END,i.SYSDATE DESC) cp
  LEFT JOIN Enlace.dbo.DocEnc m ON m.DocumentID=d.idEntradaNode
  OUTER APPLY (SELECT TOP 1 * FROM Saint.LIBVTA.PAGOCC x WHERE m.DocumentID<>0 AND x.NROPAG=m.Folio AND RTRIM(LTRIM(x.SERIE))=RTRIM(LTRIM(m.FolioPrefix)) ORDER BY x.FECHADOC DESC,x.NROUNICO DESC) k
  LEFT JOIN Enlace.dbo.UnitOfMeasuring u ON u.UnitID=NULLIF(my.UNIDADMEDIDA,'')
  LEFT JOIN Saint.LIBVTA.MMONEDA l ON l.CODIGO COLLATE DATABASE_DEFAULT=u.StrProp11 COLLATE DATABASE_DEFAULT
 WHERE s.idEntrante=@id ORDER BY s.Linea OPTION (MAXDOP 2, KEEPFIXED PLAN)";
            // MAXDOP 2 caps parallelism. KEEPFIXED PLAN stops statistics changes from recompiling
            // this large statement. The rows map to BuzonSaldoLinea by column alias.
            return c.QueryAsync<BuzonSaldoLinea>(sql, new { id = idEntrante }, tx);
        }

        /// <summary>
        /// Estados por ATRASO en bloque (lógica de func.css portada): evalúa
        /// renglones + saldos REGLAMENTARIOS
        /// (vencimiento = fecha+días, se ordena por lo que vence primero) una
        /// sola vez, cerrando / reabriendo lo que el estado del renglón exija.
        /// Solo decide CAMBIO DE ESTADO: códigos, productos y archivos sin tocar.
        /// soloId acota a UNA entrada (la fila de la tabla de atrasos).
        /// </summary>
        public static Task<IEnumerable<(int Entrante, string Abierto, string Motivo)>> RecalcularEstadosAsync(
            IDbConnection c, bool extras, int? soloId)
        {
            // Proposes states and writes nothing. Abierto is 'S' when INT57068543 is 2 or STRPROP1
            // is 'Por confirmar'. Motivo becomes 'Vencida' when StrProp13 plus the leading number
            // of StrProp8 in days falls before today. Otherwise Motivo keeps STRPROP1. For
            // example, StrProp13 ten days ago with StrProp8 '7 dias' gives a due date three days
            // back, so the result is 'Vencida'. A value like '7.9' is truncated to 7 by the int
            // cast. StrProp8 without leading digits, or a StrProp13 that is not a date, never
            // becomes 'Vencida'. A null soloId evaluates every entry.
            var sql = $@"
SELECT x.entrante,
       CAST(CASE WHEN x.intt = 2 OR x.estado = 'Por confirmar' THEN 'S' ELSE 'N' END AS varchar(40)) abierto,
       CAST(CASE WHEN x.dias IS NOT NULL AND x.fecha IS NOT NULL AND DATEADD(DAY,CAST(x.dias AS int),x.fecha) < CAST(GETDATE() AS date)
                 THEN 'Vencida' ELSE x.estado END AS varchar(260)) motivo
FROM (SELECT idEntrante entrante, TRY_CAST(STRPROP13 AS date) fecha, STRPROP4 prov,
             CAST(NULLIF(LEFT(LTRIM(StrProp8),PATINDEX('%[^0-9.]%',LTRIM(StrProp8)+'.')-1),'') AS float) dias,
             CAST(STRPROP2 AS varchar(60)) orden, CAST([STRPROP1] AS varchar(400)) estado,
             CAST(INT57068543 AS int) intt
      FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada
      WHERE @id IS NULL OR idEntrante = @id) x{(extras ? @"
OUTER APPLY (SELECT TOP 1 lf.idEntrante FROM Enlace.dbo.Context_ExtraBD_OCLigarFactura lf WHERE lf.idEntrante = x.entrante) lf" : "")}
WHERE 1=1{(extras ? " AND lf.idEntrante IS NULL" : "")}
OPTION (MAXDOP 2)";
            // When extras is true, entries that have a Context_ExtraBD_OCLigarFactura row are left
            // out. Because the OUTER APPLY names that table, extras must be true only when the
            // table exists, or the statement fails to compile. Dapper maps the three columns to
            // the tuple by position.
            return c.QueryAsync<(int, string, string)>(sql, new { id = soloId });
        }

        /// <summary>
        /// Columna «Pendientes» del Buzón: la hoja recibe TODAS las entradas de la
        /// última semana natural y el motor por proveedor se organiza y elige los
        /// pendientes que equivalen a un pedido.
        /// </summary>
        public static Task<IEnumerable<(int Entrante, string Status, string Proveedor,
            int? BussinessEntityId, decimal? StrProp5, string Extra, System.DateTime FechaIngreso)>>
            EntradasTableroAsync(IDbConnection c, System.DateTime ini)
            => c.QueryAsync<(int, string, string, int?, decimal?, string, System.DateTime)>(@"
SELECT e.idEntrante, e.STRPROP1 Status, e.STRPROP4 Proveedor,
       be.BussinessEntityID Brotd, e.StrProp5 Total,
       ISNULL(NULLIF(LEFT(LTRIM(e.StrProp8),PATINDEX('%[^0-9.]%',LTRIM(e.StrProp8)+'.')-1),''),'0') Extra,
       e.SYSDATE FechaIngreso
  FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada e
  LEFT JOIN Enlace.dbo.Entity ent ON RTRIM(ent.StrProp2)=RTRIM(e.STRPROP43)
                                AND RTRIM(ent.StrProp8)=RTRIM(e.STRPROP44)
  LEFT JOIN Enlace.dbo.BussinessEntity be ON be.EntityID=ent.EntityID
 WHERE e.STATUS<>0 AND ISNULL(e.INT57068543,0)<>2 AND e.STRPROP1<>'<TERMINADO>' AND e.STRPROP1<>'<CANCELADO>' AND e.SYSDATE>=@ini
   -- Cada entrada con su BusinessEntity ESPECÍFICA por RFC: un proveedor con
   -- VARIAS entidades no agrupa y acota mal sus facturas (lo mismo que
   -- FacturasDeEntradasAsync).
", new { ini });
    }
}
