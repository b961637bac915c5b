/*
 * Static Dapper helpers that send plain SQL text to the Enlace tables and the Saint LIBVTA schema,
 * to link a staging goods entry to a supplier invoice in DocEnc. A typical flow reads the entry's
 * criteria from staging, searches candidate invoices or an orphan invoice, checks that the chosen
 * one is still live, then writes the OCDetail link, product assignments and entry marks inside the
 * caller's transaction. Two shared SQL fragments define a live document and its displayed CFDI
 * folio, so every invoice lookup agrees on both. Base numbers are the trailing digit run of
 * AmountBase, so 'C-136536' yields 136536. A session applock serializes batches and must be
 * released on the same connection. A separate pair of updates closes and reopens an entry's
 * balance through INT57068543, StrProp6 and STATUS.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>
    /// Consultas y escrituras del laboratorio «Ligar».
    /// </summary>
    public static class BuzonOCLigarDatos
    {
        // Documento VIVO (sin borrar ni cancelar) de la base activa para la
        // cabecera de una entrada. No se retienen borradores (DeletedOn<>0).
        private const string SqlDocenvBaseViva      = "ISNULL(d.DeletedOn,'1900-01-01') = '1900-01-01' AND d.CancelledOn IS NULL";
        // Folio gobernado: la cadena anual Folio+Serie puede ir en
        // Folio=294 + FolioPrefix='S2025-' o, ya renumerada, en
        // Folio=5 + FolioPrefix='S2026-'. Partir prefijo y
        // consecutivo en el mismo punto da SIEMPRE el comprobante real;
        // copiar el consecutivo al prefijo arrastrado producia «S2025-5».
        private const string SqlFolioCfdiGobernado = "CASE WHEN CAST(d.Folio AS VARCHAR(30)) LIKE ISNULL(d.FolioPrefix,'') + '%' THEN CAST(d.Folio AS VARCHAR(30)) ELSE ISNULL(d.FolioPrefix,'') + CAST(d.Folio AS VARCHAR(30)) END";

        /// <summary>
        /// ¿Existe en Enlace la tabla «Context_ExtraBD_OCLigarFactura»?
        /// Si almacén NO migró, el disparador de
        /// confirmación debe ser la concordancia versus almacén, no
        /// «Todos los productos asignados» —condición que por diseño no se
        /// cumple: el staging contiene los faltantes confirmados y Ligar
        /// crea sus productos faltantes desde el documento (alta Cabal).
        /// </summary>
        public static async Task<bool> ExtrasListoAsync(IDbConnection c, IDbTransaction tx = null)
            => await c.ExecuteScalarAsync<int>(
                @"SELECT CASE WHEN OBJECT_ID(N'dbo.Context_ExtraBD_OCLigarFactura','U') IS NULL THEN 0 ELSE 1 END",
                transaction: tx) == 1;

        // ── Rescate de facturas huérfanas (esqueleto en OCDetail) ──────────
        /// <summary>
        /// Busca en Enlace la factura viva que reclama una entrada según la
        /// marca macro CANAL/TAG/OC/BASE/SUBTOTAL. Misma tolerancia de
        /// versiones de forma del nativo (<c>oce_visor_..._factura_exacta</c>
        /// / <c>oce_visor_..._factura_por_subtotal</c>): «PO-136536» ≡
        /// «136536». Devuelve (DocumentID, FolioCfdi) o el valor por defecto
        /// si no hay ninguna. Query por TEXTO sin # (invariantes del proyecto).
        /// </summary>
        public static Task<(long DocumentId, string FolioCfdi)> HuerfanaAsync(
            IDbConnection c, bool hayLiga, int beid, int mod, long docBase, decimal subtotal)
            => c.QueryFirstOrDefaultAsync<(long, string)>(
                $@"SELECT TOP 1 d.DocumentID, {SqlFolioCfdiGobernado} AS FolioCfdi
                     FROM Enlace.dbo.DocEnc d
                    WHERE d.BussinessEntityID=@beid AND d.ModuleID=@mod AND {SqlDocenvBaseViva}
                      AND CONVERT(bigint, NULLIF(REVERSE(LEFT(REVERSE(d.AmountBase),
                            PATINDEX('%[^0-9]%', REVERSE(d.AmountBase)+'.')-1)),'')) = @base
                      {(hayLiga
                        ? @"AND EXISTS (SELECT 1 FROM Enlace.dbo.Context_ExtraBD_OCLigarFactura lf
                                  WHERE TRY_CONVERT(bigint, lf.DocBase) = @base
                              AND (CASE WHEN REPLACE(REPLACE(REPLACE(d.OrderNumber,',',''),'$',''),' ','') LIKE 'PO-%'
                                 THEN SUBSTRING(REPLACE(REPLACE(REPLACE(d.OrderNumber,',',''),'$',''),' ',''),4,200)
                                 ELSE REPLACE(REPLACE(REPLACE(d.OrderNumber,',',''),'$',''),' ','') END
                              = (CASE WHEN lf.OrderNumber LIKE 'PO-%' THEN SUBSTRING(lf.OrderNumber,4,200) ELSE lf.OrderNumber END)))"
                        : "")}
                      AND ABS(libvta.fn_enlace_ImporteInteligente(d.Amount,0,3) - @sub) <= 0.05
                    ORDER BY d.DocumentID",
                new { beid, mod, @base = docBase, sub = subtotal });

        // ── Puente C# del nativo (ocel_provider) ───────────────────────────
        // El nativo das@/stril@ no alcanza los imports immediate=0 (el consumer
        // SQL crea el esqueleto vía procsys) ni corre la liga oce cuando ligó
        // retardado. El NR htdas@ sí lee el staging y el C# los ejecuta igual
        // que la tardanza automática.
        /// <summary>
        /// Criterios para buscar las facturas candidatas de una entrada:
        /// proveedor, entidad, OC, subtotal y fecha del staging; con la tabla
        /// Context_ExtraBD_OCLigarFactura, además la base y el subtotal de intento.
        /// </summary>
        public static Task<(string Proveedor, int? BussinessEntityId, string Oc, decimal? Subtotal, DateTime Fecha, long? DocBase, decimal? SubIntento)> EntradaCandidatasAsync(
            IDbConnection c, bool extras, int idEntrante)
            => c.QueryFirstOrDefaultAsync<(string, int?, string, decimal?, DateTime, long?, decimal?)>(
                $@"SELECT e.STRPROP4, be.BussinessEntityID, e.StrProp2, e.StrProp5, e.SYSDATE,
                     {(extras
                        ? @"(SELECT TOP 1 TRY_CONVERT(bigint, lf.DocBase) FROM Enlace.dbo.Context_ExtraBD_OCLigarFactura lf WHERE lf.idEntrante=e.idEntrante),
                            (SELECT TOP 1 TRY_CONVERT(decimal(38,6), lf.Subtotal) FROM Enlace.dbo.Context_ExtraBD_OCLigarFactura lf WHERE lf.idEntrante=e.idEntrante)"
                        : "CAST(NULL AS bigint), CAST(NULL AS decimal(38,6))")}
                   FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada e
                   LEFT JOIN Enlace.dbo.Entity ent ON RTRIM(ent.StrProp2)=RTRIM(e.STRPROP43)
                                                 AND RTRIM(ent.StrProp8)=RTRIM(e.STRPROP44)
                   LEFT JOIN Enlace.dbo.BussinessEntity be ON be.EntityID=ent.EntityID
                  WHERE e.idEntrante=@id",
                new { id = idEntrante });

        /// <summary>
        /// Preferentemente por orden de compra + fecha + importe (el mismo
        /// criterio del nativo consumer): el nativo busca por orden de compra
        /// y las extras no siempre traen el folio «C-» de la entrada, así que
        /// mandaba «sin factura candidata» aun cuando sí la había. Acción de
        /// usuario (no corre solo): acota a 60 días y nunca reabre una liga.
        /// </summary>
        public static Task<IEnumerable<BuzonFacturaCandidata>> CandidatasAsync(
            IDbConnection c, int? beid, int mod, string oc, long? docBase,
            decimal? subIntento, decimal? sub, DateTime desde)
            => c.QueryAsync<BuzonFacturaCandidata>($@"
SELECT d.DocumentID, {SqlFolioCfdiGobernado} AS FolioCfdi, b.Name Proveedor,
       d.DocDate FechaDoc, d.Amount Subtotal,
       CASE WHEN CAST(d.Folio AS VARCHAR(30)) LIKE ISNULL(d.FolioPrefix,'') + '%' THEN CAST(d.Folio AS VARCHAR(30)) ELSE ISNULL(d.FolioPrefix,'') + CAST(d.Folio AS VARCHAR(30)) END FolioM
  FROM Enlace.dbo.DocEnc d JOIN Enlace.dbo.BussinessEntity b ON b.BussinessEntityID=d.BussinessEntityID
 WHERE (@beid IS NULL OR d.BussinessEntityID=@beid) AND d.ModuleID=@mod AND {SqlDocenvBaseViva}
   AND NOT EXISTS (SELECT 1 FROM Saint.LIBVTA.RENGOC x WHERE TRY_CONVERT(bigint, NULLIF(REVERSE(LEFT(REVERSE(d.AmountBase),
         PATINDEX('%[^0-9]%', REVERSE(d.AmountBase)+'.')-1)),'')) = x.NroDoc)
   AND (@base IS NOT NULL AND TRY_CONVERT(bigint, NULLIF(REVERSE(LEFT(REVERSE(d.AmountBase),
         PATINDEX('%[^0-9]%', REVERSE(d.AmountBase)+'.')-1)),'')) = @base
     OR @oc<>'' AND (' '+REPLACE(REPLACE(d.OrderNumber,',',''),'  ',' ')+' ') LIKE ('% '+@oc+' %')
          OR ' '+@oc+' ' LIKE ('% '+REPLACE(REPLACE(d.OrderNumber,',',''),'  ',' ')+' %')
     OR @subInt IS NOT NULL
        AND libvta.fn_enlace_ImporteInteligente(@subInt,0,3) = libvta.fn_enlace_ImporteInteligente(d.Subtotal,0,3))
   AND (@sub IS NULL OR @sub>0 AND ABS(libvta.fn_enlace_ImporteInteligente(d.Subtotal,0,3)-libvta.fn_enlace_ImporteInteligente(@sub,0,3))<=0.05)
   AND d.DocDate >= @desde
 ORDER BY CASE WHEN @base IS NOT NULL AND TRY_CONVERT(bigint, NULLIF(REVERSE(LEFT(REVERSE(d.AmountBase),
         PATINDEX('%[^0-9]%', REVERSE(d.AmountBase)+'.')-1)),'')) = @base THEN 0 ELSE 1 END,
         d.DocDate DESC", new { beid, mod, oc, @base = docBase, subInt = subIntento, sub, desde });

        /// <summary>
        /// Candado global de sesión (sp_getapplock). Serializa TRANSVERSALMENTE
        /// la cola de ejecuciones: el C# y el trabajo nativo escriben en las
        /// mismas tablas y no tienen un candado compartido que los vea a los dos
        /// (el oce_ propio es por idEntrante, inútil contra un ID que no creó).
        /// Devuelve 1 si lo obtiene, 0 si vence el tiempo de espera; el llamador
        /// rechaza la tanda en 0 y la cola corre luego.
        /// </summary>
        public static Task<int> CandadoSesionAsync(IDbConnection c, string recurso)
            => c.ExecuteScalarAsync<int>(
                @"DECLARE @rc int;
                  EXEC @rc = sp_getapplock @Resource=@r, @LockMode='Exclusive',
                       @LockOwner='Session', @LockTimeout=150000;
                  SELECT CASE WHEN @rc >= 0 THEN 1 ELSE 0 END",
                new { r = recurso });

        /// <summary>
        /// Releases the applock that CandadoSesionAsync took. The owner is Session, so this call
        /// must run on the same open connection that acquired the lock. SQL Server also drops
        /// session locks when that session ends. The result is ExecuteAsync's affected-row count,
        /// not sp_releaseapplock's return code, so it cannot tell the caller whether a lock was
        /// actually held. Call it once per successful acquire, because applocks taken repeatedly by
        /// one session are counted and need a matching release each time.
        /// </summary>
        public static Task<int> LiberarCandadoAsync(IDbConnection c, string recurso)
            => c.ExecuteAsync(
                "EXEC sp_releaseapplock @Resource=@r, @LockOwner='Session'",
                new { r = recurso });

        /// <summary>
        /// Trae la OC y el documento de reemplazo que leyó el CONSUMER de
        /// Ligar de almacén (OCLigarConsumer.sp_OCLigar_LoopProcess). NO es la
        /// fecha/usuario de carga: eso ya lo toma el App de SyncSaint antes
        /// que el Listener. El reemplazo es la señal de reposición confirmada
        /// por el usuario en almacén.
        /// </summary>
        public static Task<(string Oc, int? Repuesto)> EntradaAsync(IDbConnection c, int idEntrante)
            => c.QueryFirstOrDefaultAsync<(string, int?)>(
                @"SELECT StrProp2,INT57068540 FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada WHERE idEntrante=@id",
                new { id = idEntrante });

        /// <summary>
        /// Re-reads one invoice and returns it only if its DocumentID and ModuleID match and it
        /// passes the live-document filter, meaning it is not deleted and not cancelled. Otherwise
        /// Dapper returns the default tuple: DocumentId 0 with nulls. Callers can therefore test
        /// DocumentId == 0 to detect that the invoice was deleted, cancelled or moved to another
        /// module between search and link. The folio follows the shared expression. Folio 5 with
        /// FolioPrefix 'S2026-' gives 'S2026-5'. Folio 294 with a NULL prefix gives '294', because
        /// LIKE '%' matches anything.
        /// </summary>
        public static Task<(long DocumentId, int? ModuleId, string FolioCfdi)> FacturaVivaAsync(IDbConnection c, long documentId, int mod)
            => c.QueryFirstOrDefaultAsync<(long, int?, string)>(
                $@"SELECT d.DocumentID, d.ModuleID, {SqlFolioCfdiGobernado} AS FolioCfdi
                     FROM Enlace.dbo.DocEnc d WHERE d.DocumentID=@doc AND d.ModuleID=@mod AND {SqlDocenvBaseViva}",
                new { doc = documentId, mod });

        /// <summary>
        /// Reverse lookup from an invoice to the staging entry that already has an OCDetail row
        /// pointing at it through idEntradaNode. If several entries point at the same document,
        /// ORDER BY returns the lowest idEntrante. If none does, ExecuteScalar gets no row and the
        /// int? result is null. A non-null value therefore means the document is already claimed by
        /// some link row. It runs without a transaction parameter, so it does not see uncommitted
        /// OCDetail inserts made on another transaction.
        /// </summary>
        public static Task<int?> EntradaDeLaFacturaAsync(IDbConnection c, long documentId)
            => c.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 idEntrante FROM Enlace.dbo.OCDetail WHERE idEntradaNode=@doc ORDER BY idEntrante",
                new { doc = documentId });

        /// <summary>
        /// Renglones facturados: importe ANTES de IVA (RENGLON.IMPORTEBASE,
        /// verificado contra la liga nativa del consumer) y descripción.
        /// </summary>
        public static Task<IEnumerable<(long Renglon, decimal Cantidad, decimal Importe, string Descripcion)>> RenglonesFacturaAsync(IDbConnection c, long documentId)
            => c.QueryAsync<(long, decimal, decimal, string)>(
                $@"SELECT r.RenglonID,r.Quantity,COALESCE(NULLIF(r.ImporteBase,0),r.LineAmount),r.Description
                   FROM Enlace.dbo.DocEnc e JOIN Enlace.dbo.Renglon r ON r.DocumentID=e.DocumentID
                   WHERE e.DocumentID=@doc", new { doc = documentId });

        /// <summary>Renglones del staging alineados por RENGLON (Linea).</summary>
        public static Task<IEnumerable<(int Linea, decimal Cantidad, decimal Importe)>> RenglonesEntradaAsync(IDbConnection c, int idEntrante)
            => c.QueryAsync<(int, decimal, decimal)>(
                @"SELECT Linea,Quantity,Amount FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntradaDetalle
                  WHERE idEntrante=@id ORDER BY Linea", new { id = idEntrante });

        /// <summary>INSERT de la liga sin #: combinación y literales (idEntrante, doc, linea).</summary>
        public static Task<int> InsertarLigaAsync(IDbConnection c, IDbTransaction tx,
            int idEntrante, long documentId, int linea, decimal cantidad, decimal importe, string usuario)
            => c.ExecuteAsync(
                @"INSERT INTO Enlace.dbo.OCDetail(idEntrante,idEntradaNode,idNodeLine,StrProp13,idClassLine,
                       READQTY,BILLEDQTY,StockQty,STRPROP5,AMOUNT,STRPROP6,STATUS,SYSUSER,SYSDATE)
                  VALUES(@id,@doc,@lin,'','',@q,@q,0,0,@imp,0,0,@u,getdate())",
                new { id = idEntrante, doc = documentId, lin = linea, q = cantidad, imp = importe, u = usuario }, tx);

        /// <summary>
        /// Línea del staging MIGRADA de la barrida: «asignar una línea» es
        /// Unmatched→Matched del NR htdas_OC_SetProdID. Marca suave en el
        /// COSTO INT57068541 (que el consumer LEE, al revés de PRODID), una
        /// sola sentencia atómica: y se salta las líneas kit-padre (COSTO≠0).
        /// Copia y referencia las quita la barrida barrenar.
        /// </summary>
        public static Task<int> AsignarProductoAsync(IDbConnection c, IDbTransaction tx,
            int productId, int idEntrante, int linea)
            => c.ExecuteAsync(
                @"UPDATE Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntradaDetalle
                  SET STRPROP12=@pid, INT57068541=1
                  WHERE idEntrante=@id AND Linea=@lin AND ISNULL(INT57068541,0)=0 AND ISNULL(COSTO,0)=0",
                new { pid = productId, id = idEntrante, lin = linea }, tx);

        /// <summary>INT57068540 = documento a reemplazar. SQL no tarjetea acentos.</summary>
        public static Task<int> MarcarLigadaAsync(IDbConnection c, IDbTransaction tx,
            bool extras, string nuevo, long documentId, string usuario, int idEntrante)
            => c.ExecuteAsync(
                $@"UPDATE Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada
                  SET StrProp6=(CASE WHEN StrProp6 IN ('Sin factura asociada','Por confirmar') THEN @nuevo ELSE StrProp6 END),
                      {(extras ? "INT57068543=0," : "")}
                      STATUS=CASE WHEN ISNULL(INT57068541,0)=0 AND StrProp1<>'<TERMINADO>' THEN 2 ELSE STATUS END,
                      STRPROP2=CASE WHEN ISNULL(LTRIM(RTRIM(STRPROP2)),'')='' THEN
                          ISNULL(NULLIF((
                            SELECT TOP 1 CASE WHEN OrderNumber LIKE 'PO-%' THEN SUBSTRING(OrderNumber,4,200) ELSE OrderNumber END
                              FROM Enlace.dbo.DocEnc WHERE DocumentID=@doc),''),STRPROP2)
                        ELSE STRPROP2 END
                  WHERE idEntrante=@id",
                new { nuevo, doc = documentId, u = usuario, id = idEntrante }, tx);

        /// <summary>
        /// Closes an entry's balance. It sets INT57068543 and STATUS to 0, writes the reason to
        /// StrProp6, and stamps STRPROP7 with the user plus a 'yyyy-mm-dd hh:mi:ss' time (style
        /// 120). The WHERE clause is the guard. The reason 'Por confirmar' never closes. 'Sin
        /// factura asociada' always closes. Any other reason closes only if the current StrProp6
        /// begins with digits or dots. With StrProp6 '12.5 pend', PATINDEX stops at the space and
        /// the prefix '12.5' passes. With StrProp6 'Por confirmar', the prefix is '', which NULLIF
        /// turns to NULL, so the update is rejected. A 0 result means the guard rejected the close.
        /// A NULL user makes STRPROP7 NULL.
        /// </summary>
        public static Task<int> CerrarSaldoAsync(IDbConnection c, int idEntrante, string motivo, string usuario)
            => c.ExecuteAsync(
                @"UPDATE Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada
                  SET INT57068543=0, StrProp6=@m, STATUS=0, STRPROP7=CAST(@u+' '+CONVERT(varchar(19),GETDATE(),120) AS varchar(60))
                  WHERE idEntrante=@id
                    AND @m <> 'Por confirmar'
                    AND (@m = 'Sin factura asociada'
                         OR NULLIF(LEFT(LTRIM(StrProp6),PATINDEX('%[^0-9.]%',LTRIM(StrProp6)+'.')-1),'') IS NOT NULL)",
                new { id = idEntrante, m = motivo, u = usuario });

        /// <summary>
        /// Reopens an entry with no guard. It sets INT57068543 and STATUS to 2, resets StrProp6 to
        /// 'Por confirmar' and re-stamps STRPROP7 like the close does. Because INT57068543 becomes
        /// 2, EntradasTableroAsync drops the entry from the dashboard list. RecalcularEstadosAsync
        /// reports it as abierto 'S' through both the flag and the 'Por confirmar' state. It runs
        /// outside any caller transaction and returns the affected-row count, which is 0 only when
        /// the idEntrante does not exist.
        /// </summary>
        public static Task<int> ReabrirSaldoAsync(IDbConnection c, int idEntrante, string usuario)
            => c.ExecuteAsync(
                @"UPDATE Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada
                  SET INT57068543=2, StrProp6='Por confirmar', STATUS=2, STRPROP7=CAST(@u+' '+CONVERT(varchar(19),GETDATE(),120) AS varchar(60))
                  WHERE idEntrante=@id",
                new { id = idEntrante, u = usuario });
    }
}
