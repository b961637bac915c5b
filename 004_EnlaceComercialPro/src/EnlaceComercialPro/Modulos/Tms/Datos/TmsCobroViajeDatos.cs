/*
 * Static data helpers for linking a customer invoice to a trip: each method runs one Dapper call
 * on a connection the caller supplies and owns, with no shared state beyond the SQL text
 * constants. The count queries look only at trips with Eliminado = 0 and leave out the trip passed
 * in, so a caller can refuse a UUID or document that another live trip already holds before
 * calling the linking procedures. UUID filters trim and upper-case the stored column but compare
 * it to the parameter exactly as given, so callers must pass an already trimmed, upper-case UUID
 * or no row will match.
 */
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos
{
    /// <summary>
    /// El CFDI que emite el COBRO al cliente (Ingreso) queda ligado al Viaje por el UUID.
    /// </summary>
    public static class TmsCobroViajeDatos
    {
        // Neto sin IVA de un documento: SubTotalWithDiscount si trae descuento aplicado; si no,
        // SubTotal − TotalDiscount, × Rate.
        private const string SqlCobroPorUuid = @"
SELECT TOP 1
       CAST(CASE WHEN ISNULL(d.SubTotalWithDiscount,0) > 0 THEN d.SubTotalWithDiscount
                 ELSE ISNULL(d.SubTotal,0) - ISNULL(d.TotalDiscount,0) END
            * CASE WHEN ISNULL(d.Rate,0) > 0 THEN d.Rate ELSE 1 END AS DECIMAL(18,2)) AS Neto,
       LTRIM(RTRIM(ISNULL(d.FolioPrefix,''))) AS FolioPrefix, LTRIM(RTRIM(ISNULL(d.Folio,''))) AS Folio,
       ISNULL(d.BusinessEntityID,0) AS BusinessEntityId
  FROM dbo.docDocumentCFD c WITH (NOLOCK)
  JOIN dbo.docDocument d WITH (NOLOCK) ON d.DocumentID = c.DocumentID
 WHERE UPPER(LTRIM(RTRIM(c.CFDIFolioFiscal))) = @u
   AND d.DeletedOn IS NULL AND d.CancelledOn IS NULL
   AND d.ModuleID <> 142
   AND EXISTS (SELECT 1 FROM dbo.engModule m WITH (NOLOCK) WHERE m.ModuleID = d.ModuleID AND m.ParentModuleID = 36)
   -- [1.4.352 TMS] Un Traslado (CFDI tipo T, DocumentTypeID 44) NO es cobro: sus partidas llevan el valor de la mercancía.
   AND NOT EXISTS (SELECT 1 FROM dbo.vwLBSDocumentMainParameters p WITH (NOLOCK) WHERE p.ModuleID = d.ModuleID AND p.DocumentTypeID = 44)
 ORDER BY d.DocumentID DESC";

        // Documentos CFDI que SÍ son cobro/egreso.
        private const string ModulosCobroEgreso = "21,77,274,1233,1242,1243";

        // El documento que compite (CFDI activo del catálogo de cobro/egreso).
        private const string SqlDocumentoCompetidor = @"
SELECT TOP 1 d.DocumentID AS DocumentId,
       LTRIM(RTRIM(ISNULL(d.FolioPrefix,''))) AS FolioPrefix, LTRIM(RTRIM(ISNULL(d.Folio,''))) AS Folio,
       CAST(CASE WHEN d.CancelledOn IS NULL THEN 0 ELSE 1 END AS bit) AS Cancelado,
       UPPER(LTRIM(RTRIM(ISNULL((SELECT TOP 1 c.CFDIFolioFiscal FROM dbo.docDocumentCFD c WITH (NOLOCK)
                                  WHERE c.DocumentID = d.DocumentID AND LTRIM(RTRIM(ISNULL(c.CFDIFolioFiscal,''))) <> ''), '')))) AS Uuid,
       -- [1.4.352 TMS] Traslado (tipo 44) → cobro 0 (su CFDI va en $0; las partidas traen el valor de la mercancía).
       CAST(CASE WHEN EXISTS (SELECT 1 FROM dbo.vwLBSDocumentMainParameters p WITH (NOLOCK) WHERE p.ModuleID = d.ModuleID AND p.DocumentTypeID = 44) THEN 0
                 ELSE (CASE WHEN ISNULL(d.SubTotalWithDiscount,0) > 0 THEN d.SubTotalWithDiscount
                            ELSE ISNULL(d.SubTotal,0) - ISNULL(d.TotalDiscount,0) END)
                      * CASE WHEN ISNULL(d.Rate,0) > 0 THEN d.Rate ELSE 1 END END AS DECIMAL(18,2)) AS Neto,
       ISNULL(d.BusinessEntityID,0) AS BusinessEntityId,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM dbo.docTransport t WITH (NOLOCK) WHERE t.DocumentID = d.DocumentID AND t.DeletedOn IS NULL) THEN 1 ELSE 0 END AS bit) AS TieneCartaPorte
  FROM dbo.docDocument d WITH (NOLOCK)
 WHERE d.DocumentID = @id AND d.DeletedOn IS NULL
   AND d.ModuleID IN (21,77,274,1233,1242,1243)";

        /// <summary>¿Hay OTRO viaje ya ligado a este UUID? (un UUID no se pega en 2 viajes).</summary>
        public static Task<int> ViajesConUuidAsync(IDbConnection db, string uuid, int viajeId)
            => db.ExecuteScalarAsync<int>(@"
SELECT COUNT(1) FROM dbo.engViaje WITH (NOLOCK)
 WHERE UPPER(LTRIM(RTRIM(ISNULL(UUIDCobro,'')))) = @u AND ViajeId <> @id AND Eliminado = 0",
                new { u = uuid, id = viajeId });

        /// <summary>El CFDI ya pegado como cobro en otro viaje. null = libre.</summary>
        public static Task<TmsCfdiEmitido?> CfdiEmitidoAsync(IDbConnection db, string uuid)
            => db.QueryFirstOrDefaultAsync<TmsCfdiEmitido>(@"
SELECT TOP 1 v.ViajeId, ISNULL(v.ClienteId,0) AS ClienteId,
       ISNULL(NULLIF(dbo.F_SB_PERSONALDATA(0, 55, v.ClienteId, 131), ''), N'Cliente ' + CAST(v.ClienteId AS NVARCHAR(20))) AS Empresa,
       LTRIM(RTRIM(ISNULL(v.Referencia, CONVERT(NVARCHAR(20), v.ConsecutivoViaje)))) AS Referencia
  FROM dbo.engViaje v WITH (NOLOCK)
 WHERE v.Eliminado = 0 AND UPPER(LTRIM(RTRIM(ISNULL(v.UUIDCobro,'')))) = @u",
                new { u = uuid });

        // El cliente LIGADO al documento de un viaje = el receptor del CFDI.
        private const string SqlClienteDelViaje = "\nSELECT TOP 1 entityReceptor.LBSBusinessEntityID\n  FROM dbo.engViaje v WITH (NOLOCK)\n  JOIN dbo.docDocument d WITH (NOLOCK) ON d.DocumentID = v.DocumentID\n  JOIN dbo.docDocumentCFD c WITH (NOLOCK) ON c.DocumentID = v.DocumentID\n  LEFT JOIN dbo.engEntityCFD entityReceptor WITH (NOLOCK)\n         ON entityReceptor.BusinessEntityID = d.BusinessEntityID AND entityReceptor.UBication = c.SATCFDIReceptorRegimenFiscalID\n WHERE v.ViajeId = @id AND entityReceptor.LBSBusinessEntityID IS NOT NULL";

        // El cliente guardado en el viaje; 0 si no hay.
        public static async Task<long> ClienteDelViajeAsync(IDbConnection db, int viajeId)
        {
            // SqlClienteDelViaje goes from the trip to its document and that document's CFD row,
            // then to engEntityCFD on both the document's business entity and the receptor fiscal
            // regime; the NOT NULL filter on LBSBusinessEntityID makes that LEFT JOIN behave like
            // an inner join. No row comes back, and the scalar is null, when the trip does not
            // exist, has no DocumentID, has no CFD row, or no entity row matches that pair. For
            // example, a trip whose DocumentID is NULL fails the first join and yields null.
            long? clienteId = await db.ExecuteScalarAsync<long?>(SqlClienteDelViaje, new { id = viajeId });
            // GetValueOrDefault turns the null from any of those cases into 0, so 0 is the only
            // way this method reports that no client was found. Callers must treat 0 as none
            // rather than as a client id. A found receptor id passes through unchanged as a long.
            return clienteId.GetValueOrDefault();
        }

        // El cliente LIGADO al viaje; 0 si no hay.
        public static async Task<long> ClienteDelViajeVivoAsync(IDbConnection db, int viajeId)
        {
            // Runs the same SqlClienteDelViaje query with the same parameter, so the client here
            // is also the CFDI receptor derived through the trip's document, not the
            // engViaje.ClienteId column that CfdiEmitidoAsync reads. The query has no Eliminado
            // filter, so a trip marked deleted still returns the receptor of its linked document.
            long? clienteId = await db.ExecuteScalarAsync<long?>(SqlClienteDelViaje, new { id = viajeId });
            // As in ClienteDelViajeAsync, a missing row, missing document or unmatched receptor
            // regime all come back as 0, so a result of 0 cannot tell these cases apart.
            return clienteId.GetValueOrDefault();
        }

        /// <summary>Pega el CFDI de cobro al viaje.</summary>
        public static Task<int> VincularAsync(IDbConnection db, int viajeId, string uuid, string? folio,
            decimal monto, bool permitirCerrado, string lockres)
            => db.ExecuteScalarAsync<int>("usp_TMS_PegaCobroViaje",
                new { id = viajeId, u = uuid, f = folio, monto, cerrado = permitirCerrado ? 1 : 0, lockres });

        // Info del documento del cobro (descuentos, impuestos y equipo).
        private const string SqlInfoDocumento = @"
WITH ing AS (
    SELECT u.UPFAssignmentID, u.Quantity, u.TotalLineAmount
      FROM dbo.tmsUPFAssignment u WITH (NOLOCK) WHERE u.DocumentID = @id AND u.DeletedOn IS NULL),
int1 AS (SELECT tppuID AS Pid, totallinea1, totallinea2, IVA, IVARetenido, Retenido
           FROM dbo.tmsDocumentIntegration WITH (NOLOCK) WHERE DocumentID = @id AND UPFAssignmentID IS NULL)
SELECT ddd.SubTotalWithDiscount AS SubConDesc, ddd.Subtotal AS SubSinDesc,
       ISNULL(NULLIF(ddd.TotalDiscount,0),0) AS Descuento,
       ISNULL(ddd.SubTotalWithDiscount,0)+ISNULL(ddd.TaxableAmount,0) AS AntesIva,
       ISNULL(ddd.TaxableAmount,0) AS TaxableAmount, ISNULL(ddd.TotalTaxes,0) AS TotalTaxes,
       ISNULL(ddd.ExentAmount,0) AS ExentAmount,
       CASE WHEN ISNULL(ddd.SubTotalWithDiscount,0)+ISNULL(ddd.TaxableAmount,0) > 0
            THEN ROUND(ISNULL(ddd.TotalTaxes,0)*ISNULL(ddd.ExentAmount,0)/(ISNULL(ddd.SubTotalWithDiscount,0)+ISNULL(ddd.TaxableAmount,0)),2) ELSE 0 END AS ExenIvaPartida,
       CASE WHEN ISNULL(ddd.SubTotalWithDiscount,0)+ISNULL(ddd.TaxableAmount,0) > 0
            THEN ROUND(ISNULL(ddd.TotalTaxes,0)*ISNULL(ddd.TaxableAmount,0)/(ISNULL(ddd.SubTotalWithDiscount,0)+ISNULL(ddd.TaxableAmount,0)),2) ELSE NULL END AS IvaDocMonedaMin,
       ISNULL(ddd.Taxes,0) AS IVA, ISNULL(ddd.Retentions,0) AS RetTotal, ddd.Total AS TotalCfdi,
       ddd.CancelledOn, ddd.EditedRows,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM dbo.docTransport t WITH (NOLOCK) WHERE t.DocumentID = ddd.DocumentID AND t.DeletedOn IS NULL) THEN 1 ELSE 0 END AS bit) AS TieneCartaPorte,
       LOWER(md.XMLNameSpace) AS ModuloNamespace,
       /* Precisión extra (opcional, escenarios complejos): clave de carga por ingreso
          (xml: tmsTransport/tmsTransportEntry/cartaporte31:Merncancias/@PesoBrutoVehicular) suplida por el
          BUSINESSENTITYID del viaje (tipo 55, id 1065083: clave = carga de los ingresos del viaje).
          Más precisa cuando hay varios choferes con carga conocida (empate por material SAT↔catálogo
          + ClaveCargaChofer). Fallback silencioso: sin carga conocida (mixto/vacía/tercero) o sin
          cruces suficientes ⇒ motor global (la conciliación por código SAT sigue aplicando siempre). */
       ISNULL((SELECT dbo.F_SB_PERSONALDATA(0, 55, vc.ChoferId, 1065083) FROM dbo.engViaje vc WITH (NOLOCK) WHERE vc.ViajeId = @viaje), '') AS ClavesCargaViaje,
       (SELECT TOP 1 pix.Precio FROM int1 pix WHERE pix.Pid = grp.Pid) AS TarifaTabulador,
       (SELECT TOP 1 pix.IvaRetenido FROM int1 pix WHERE pix.Pid = grp.Pid) AS IvaRetenidoInt,
       (SELECT ‹VIAJETMS›.F_GetExentoGEs_Xml_x₂(
                  ISNULL((SELECT SUM(pem.PesoTotal) FROM dbo.tmsUPFAssignment pem WITH (NOLOCK) WHERE pem.UPFAssignmentID IN (SELECT UPFAssignmentID FROM ing)),0),
                  ISNULL((SELECT TOP 1 Quantity FROM ing),0),
                  ((SELECT COUNT(*) FROM dbo.tmsUPFAssignment pu WITH (NOLOCK) WHERE pu.DocumentID = @id AND pu.DeletedOn IS NULL)),
                  ((SELECT COUNT(DISTINCT xix.Serie) FROM int1 xix CROSS APPLY (
                          SELECT CASE WHEN ISNULL(xix.totallinea1,0) <> 0 THEN dbo.F_GetExentoGEs_Xml_x₁(xix.totallinea1,1)
                                      WHEN ISNULL(xix.totallinea2,0) <> 0 THEN dbo.F_GetExentoGEs_Xml_x₁(xix.totallinea2,2) ELSE 200 END AS Cl) ng WHERE ng.Cl <> 200)),
                  (SELECT COUNT(DISTINCT iph.Serie) FROM dbo.docDocumentRowHolder iph WITH (NOLOCK)
                    WHERE iph.DocumentID = @id AND iph.DocumentPartID IS NULL AND iph.UPFAssignmentID IS NULL
                      AND ISNULL(iph.TaxableAmount,0)+ISNULL(iph.TaxAmount,0) <> 0 AND ISNULL(iph.BusinessEntityID,0) <> 0)
                ).value('(Impuestos/Traslado/@Exento)[1]', 'int')) AS ExentoNoIva_Emision,
       /* ¿La asignación de carga (choferId/choferUPF) insumos del costo es la del DOCUMENTO (Opción E)? */
       CAST(CASE WHEN EXISTS (SELECT TOP 1 1 FROM dbo.engViaje v0x WITH (NOLOCK) JOIN dbo.engChofer c0x WITH (NOLOCK) ON c0x.ChoferId = v0x.ChoferId AND c0x.Eliminado = 0
          WHERE v0x.ViajeId = @viaje AND ISNULL(dbo.F_SB_PERSONALDATA(0, 55, v0x.ChoferId, 61100119), '') IN ('true','1'))
          THEN CASE WHEN EXISTS (SELECT 1 FROM dbo.docDocumentRowHolder doc WITH (NOLOCK) WHERE doc.DocumentID = @id
              AND ISNULL(doc.BusinessEntityID, 0) = (SELECT ChoferId FROM dbo.engViaje vv WITH (NOLOCK) WHERE vv.ViajeId = @viaje)) THEN 1 ELSE 0 END
          ELSE CAST(CASE WHEN EXISTS (SELECT TOP 1 1 FROM dbo.docDocumentRowHolder doc WITH (NOLOCK) WHERE doc.DocumentID = @id AND ISNULL(doc.BusinessEntityID, 0) > 0
                         UNION ALL SELECT TOP 1 1 FROM dbo.docDocumentRowHolder doc WITH (NOLOCK) WHERE doc.DocumentID = @id AND doc.UPFAssignmentID > 0) THEN 1 ELSE 0 END AS bit) END AS CargaEnDocumento,
       /* [1.4.380] equipo que la Emisión traslada en THeader/Estado de Cuenta: el MISMO origen
          del origen vigente (segmento Ingreso en dbo.docLBSListTransportUnits → fallback vwHeader).
          El Total Propio cuenta el equipo con IDENTIFICACIÓN REAL (Chofer/Nombre de la unidad o el sintético
          distinto a la patente: la unidad de unidadId=16), NO el que cae al fallback de camión = patente
          del tiro (el Gind-2097: ese viaje traslada SÍ su unidad 16). */
       ISNULL((SELECT SUM(c.Insumo) FROM ( SELECT TOP 20
            CASE WHEN COALESCE(NULLIF(LTRIM(RTRIM(seg.TransportUnit_Number)),''), NULLIF(LTRIM(RTRIM(seg.TransportUnit_Alias)),''), NULLIF(LTRIM(RTRIM(seg.TransportUnit_Description)),'')) IS NULL THEN 0 ELSE 1 END AS Insumo
          FROM dbo.docLBSListTransportUnits seg WITH (NOLOCK) WHERE seg.DocumentID = ddd.DocumentID AND seg.DocumentTypeID = 21 ORDER BY seg.Id ) c),0)
          + CASE WHEN EXISTS (SELECT 1 FROM dbo.docLBSListTransportUnits seg WITH (NOLOCK) WHERE seg.DocumentID = ddd.DocumentID AND seg.DocumentTypeID = 21) THEN 0
                 WHEN ISNULL(NULLIF(LTRIM(RTRIM(v.TransportUnit_Number)),''), NULLIF(LTRIM(RTRIM(v.TransportUnit_Alias)),'')) IS NULL THEN 0 ELSE 1 END AS TmsEquipoSegmento
  FROM dbo.docDocument ddd WITH (NOLOCK)
  LEFT JOIN dbo.vwHeader h  WITH (NOLOCK) ON h.MaterialID = ddd.DocumentID
  LEFT JOIN dbo.vwItems iii WITH (NOLOCK) ON iii.MaterialID = ddd.DocumentID
  LEFT JOIN (SELECT g.PartID AS Pid FROM dbo.docDocumentRowHolder g WITH (NOLOCK)
             WHERE g.DocumentID = @id AND g.DocumentPartID IS NULL AND g.UPFAssignmentID IS NOT NULL
               AND ISNULL(g.TaxableAmount,0)+ISNULL(g.TaxAmount,0)+ISNULL(g.RetentionAmount,0) <> 0 GROUP BY g.PartID) grp ON 1=1
  LEFT JOIN dbo.engViaje v0 WITH (NOLOCK) ON v0.ViajeId = @viaje
  JOIN dbo.engModule md WITH (NOLOCK) ON md.ModuleID = ddd.ModuleID
 WHERE ddd.DocumentID = @id";

        /// <summary>Info del documento de cobro. null = no existe.</summary>
        public static Task<CartaPorteDocInfo?> InfoDocumentoAsync(IDbConnection db, long documentId)
            => db.QueryFirstOrDefaultAsync<CartaPorteDocInfo>(SqlInfoDocumento, new { id = documentId });

        /// <summary>Otro viaje que ya use ese CFDI (un CFDI no se pega en 2 viajes).</summary>
        public static Task<int> OtroViajeConDocumentoAsync(IDbConnection db, long documentId, int viajeId)
            => db.ExecuteScalarAsync<int>(@"
SELECT COUNT(1) FROM dbo.engViaje WITH (NOLOCK)
 WHERE DocumentID = @doc AND ViajeId <> @id AND Eliminado = 0",
                new { doc = documentId, id = viajeId });

        /// <summary>Amarra el documento de cobro al viaje.</summary>
        public static Task<int> LigarDocumentoAsync(IDbConnection db, int viajeId, long documentId)
            => db.ExecuteAsync("usp_TMS_PegaCobroViajeDoc",
                new { id = viajeId, doc = documentId });

        /// <summary>¿El CFDI quedó cancelado? (>0 = ya no pega).</summary>
        public static Task<int> CfdiCanceladoAsync(IDbConnection db, string uuid)
            => db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.docDocumentCFD c WITH (NOLOCK) JOIN dbo.docDocument d WITH (NOLOCK) ON d.DocumentID = c.DocumentID WHERE UPPER(LTRIM(RTRIM(c.CFDIFolioFiscal))) = @u AND d.CancelledOn IS NOT NULL",
                new { u = uuid });

        /// <summary>Limpia el cobro del viaje.</summary>
        public static Task<int> LimpiarCobroAsync(IDbConnection db, int viajeId, string uuid)
            => db.ExecuteAsync("usp_TMS_LimpiaCobroViaje",
                new { id = viajeId, u = uuid });
    }
}
