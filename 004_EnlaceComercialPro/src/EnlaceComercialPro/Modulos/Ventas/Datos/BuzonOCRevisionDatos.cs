/*
 * Read queries behind the price review of a linked entry, plus the audit log. The review gathers
 * several inputs for one business entity: the latest stamped income CFDI, the customer sheet read
 * live from BussinessEntity.PropiedadExtra, and the last billed unit price per article. That last
 * price comes from ROW_NUMBER over DocDate and DocumentID in modules 5 and 6, with one document
 * optionally excluded. It also reads the agreed price-1 list price. Prices stored as text have
 * commas removed before casting, so '1,512.00' becomes 1512.00. The unit price is the stored price
 * divided by Units, and zero units gives NULL rather than a division error. Article lists use
 * Dapper's IN expansion.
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
    /// SQL de la REVISIÓN DE IMPORTES de una liga «ligada en Saint».
    /// La línea del CFDI previo sale del CFDI TIMBRADO más reciente que
    /// comparte código (Enlace.DocEncFiscal.UUID — NO por UID). Los precios
    /// del usuario y el estado de la revisión viven en Enlace —eso nunca
    /// vive aislado en la DB de la empresa—. Convención invariante: consultas
    /// por TEXTO (pueden pegarse a SSMS tal cual).
    /// </summary>
    public static class BuzonOCRevisionDatos
    {
        /// <summary>
        /// CFDI timbrado más reciente en esta base que comparte código con la
        /// liga: solo INGRESO VIVO (sin cancelar CFDI S/N, sin BORRAR NE con S/N).
        /// UID/UUID de DocEncFiscal traen relleno cuadrado ("ALMACEN   1.1 …"):
        /// se recortan antes de parsear.
        /// </summary>
        public static Task<(string FacturaId, string FechaHora, string PacCertificacion, string PacFolio)> UltimoCfdiTimbradoAsync(
            IDbConnection c, int beid)
            => c.QueryFirstOrDefaultAsync<(string, string, string, string)>(
                @"SELECT TOP 1
                     CAST(e.Serie AS varchar(30))+' '+CAST(e.Folio AS varchar(30)) AS FacturaId,
                     e.DocDate AS FechaHora,
                     RTRIM(f.UUID) AS PacCertificacion, RTRIM(f.UID) AS PacFolio
                   FROM Enlace.dbo.DocEnc e
                   JOIN Enlace.dbo.DocEncFiscal f ON f.DocumentID = e.DocumentID
                  WHERE e.ModuleID = 3 AND e.BussinessEntityID = @beid
                    AND ISNULL(e.DeletedOn,'1900-01-01') = '1900-01-01' AND e.CancelledOn IS NULL
                    AND RIGHT(RTRIM(f.UUID),12) IN
                        (SELECT RIGHT(RTRIM(c.UUID),12) FROM Enlace.dbo.DocEncFiscal c
                          WHERE c.DocumentID IN (SELECT d.DocumentID FROM Enlace.dbo.DocEnc d WHERE d.BussinessEntityID = @beid)
                            AND RTRIM(ISNULL(c.UUID,''))<>'')
                  ORDER BY e.DocDate DESC, e.DocumentID DESC",
                new { beid });

        /// <summary>
        /// <c>PropiedadExtra</c> del BE = la ficha del CLIENTE en su BD de
        /// trabajo (vendedor asignado, medio preferido, notas de embarque y
        /// facturación) — eBanking solo mantiene el enlace y los contactos.
        /// Se consulta en VIVO en cada visita del Análisis: la ficha
        /// puede cambiar y nunca se congela en la entrada. Ruta HISTÓRICA,
        /// jamás activa (no envía correos). Clave con espacio.
        /// </summary>
        public static Task<(string Vendedor, string MedioPreferido, string NotasCfdi)> CfdiFichaClienteAsync(
            IDbConnection c, int beid)
            => c.QueryFirstOrDefaultAsync<(string, string, string)>(
                @"SELECT ISNULL(JSON_VALUE(be.PropiedadExtra,'$.'+SPACE(1)+'TRABAJO_MDT_CODIGO_VENDEDOR'),'') AS Vendedor,
                         ISNULL(JSON_VALUE(be.PropiedadExtra,'$.'+SPACE(1)+'TRABAJO_MEDIO_PREFERIDO'),'') AS MedioPreferido,
                         NULLIF(JSON_QUERY(JSON_VALUE(be.PropiedadExtra,'$.'+SPACE(1)+'TRABAJO_NOTA_ENVIO_TIMBRADO')),'null') AS NotasCfdi
                   FROM Enlace.dbo.BussinessEntity be WHERE be.BussinessEntityID = @beid",
                new { beid });

        /// <summary>
        /// Último PRECIO UNITARIO facturado (no el total, no el IVA) en VENTAS
        /// por producto y cliente. Decimales normalizados con REPLACE(',',''):
        /// el formato en Renglon es "1,512.00" con coma y SQL Server no convierte
        /// con coma a menos que se pase esa cultura específicamente. Mod 5/6 al
        /// inicio matchean rápido vía índice sobre ModuleID.
        /// </summary>
        public static Task<IEnumerable<(long ArticleID, decimal UnitPrice, string Currency, DateTime DocDate)>> UltimosPreciosAsync(
            IDbConnection c, int beid, long[] ids, long? excluirDoc)
            => c.QueryAsync<(long, decimal, string, DateTime)>(@"
WITH ultima AS (
  SELECT ArticleID, CAST(REPLACE(UnitPrice,',','') AS decimal(18,4)) AS UnitPrice, Units, Currency, DocDate,
         ROW_NUMBER() OVER (PARTITION BY ArticleID ORDER BY DocDate DESC, DocumentID DESC) AS rn
    FROM Enlace.dbo.DocEnc
   WHERE BussinessEntityID = @beid AND ModuleID IN (5, 6)
     AND ArticleID IN @ids
     AND ISNULL(DeletedOn,'1900-01-01') = '1900-01-01' AND CancelledOn IS NULL
     AND TRY_CAST(REPLACE(UnitPrice,',','') AS decimal(38,10)) > 0
     AND (@excluir IS NULL OR DocumentID <> @excluir))
SELECT ArticleID,
       UnitPrice / NULLIF(CAST(REPLACE(Units,',','') AS decimal(38,10)),0) AS UnitPrice,
       Currency, DocDate
  FROM ultima WHERE rn = 1",
            new { beid, ids, excluir = excluirDoc });

        /// <summary>
        /// Precio pactado del producto: lista de precios pedida por Cabal
        /// ('' = única), precio 1, >0. Mezclar precios de otras listas
        /// contaminaría la base del delta.
        /// </summary>
        public static Task<IEnumerable<(long ArticleID, decimal Price)>> PreciosPactadosAsync(
            IDbConnection c, int beid, long[] ids)
            => c.QueryAsync<(long, decimal)>(@"
SELECT ArticleID, CAST(REPLACE(Price,',','') AS decimal(18,4)) AS Price
  FROM Enlace.dbo.ItemPrice
 WHERE BussinessEntityID = @beid AND TRY_CAST(REPLACE(Price,',','') AS decimal(38,10)) > 0
   AND PriceIndex = 1 AND ListPrice IN ('', 'Cliente')
   AND ArticleID IN @ids",
            new { beid, ids });

        /// <summary>
        /// Appends one audit row. SysDate comes from the server's GETDATE, so the log order follows
        /// the database clock, not the client's. Passing the caller's transaction makes the entry
        /// commit or roll back together with the writes it describes. Without one, the entry
        /// persists even if those writes fail. Accion 'REVISION' has a special meaning elsewhere:
        /// SaldoLineasAsync ignores it when taking the latest intervention date, so review entries
        /// never count as interventions.
        /// </summary>
        public static Task<int> InsertarBitacoraAsync(IDbConnection c, int idEntrante, string u, string a, string d, IDbTransaction tx = null)
            => c.ExecuteAsync(
                @"INSERT INTO Enlace.dbo.Context_Extra_OCBuzonBitacora(idEntrante,SysUser,SysDate,Accion,Detalle)
                  VALUES(@id,@u,GETDATE(),@a,@d)",
                new { id = idEntrante, u, a, d }, tx);

        /// <summary>
        /// Reads an entry's whole log, newest first. Rows with the same SysDate come back in no
        /// defined order. An entry without history yields an empty sequence, not null. It takes no
        /// transaction, so it reads committed data only. An entry written under a transaction that
        /// is still open on the same connection will therefore not be visible here.
        /// </summary>
        public static Task<IEnumerable<BuzonBitacora>> LeerBitacoraAsync(IDbConnection c, int idEntrante)
            => c.QueryAsync<BuzonBitacora>(
                @"SELECT SysUser,SysDate,Accion,Detalle
                  FROM Enlace.dbo.Context_Extra_OCBuzonBitacora
                  WHERE idEntrante=@id ORDER BY SysDate DESC",
                new { id = idEntrante });
    }
}
