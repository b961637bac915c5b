/*
 * Reads a saved waybill back from SQL Server into the models the Carta Porte flow fills: the
 * header, stops, goods, vehicle and driver, plus lookups in the product, unit, garment and
 * postal-code catalogs. CabeceraAsync is called first with the trip's document id. The TransportID
 * it returns as CartaPorteId is the key the stop, goods, vehicle and driver queries filter on. The
 * catalog methods take lists of codes collected by the caller, and Dapper expands each list into
 * an IN clause. Every method takes an open IDbConnection from the caller and only reads.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos
{
    /// <summary>
    /// Acceso a datos SQL-first del flujo de Carta Porte (CFDI de traslado con complemento CP 3.1).
    /// </summary>
    public static class CartaPorteSatDatos
    {
        /// <summary>
        /// Shared SELECT fragment for an address, so any query that splices it in must alias the
        /// company table as `a`. NULLIF turns an empty CountryCode into NULL, so both NULL and ''
        /// become 'MEX'.
        /// </summary>
        private const string DomicilioDeCp = @"ISNULL(a.ZipCode,'') AS Cp, ISNULL(a.StateProvinceCode,'') AS Estado, ISNULL(a.MunicipalityCode,'') AS Municipio,
                                 ISNULL(a.CityCode,'') AS Colonia, ISNULL(NULLIF(a.CountryCode,''),'MEX') AS Pais";

        /// <summary>
        /// Several waybills may exist for one document; ordering by TransportID DESC makes
        /// QueryFirstOrDefault return the highest id, or null when there is none. The inner join
        /// drops waybills with no matching Documents row.
        /// </summary>
        public static Task<CpSatCabeceraGuardada> CabeceraAsync(IDbConnection db, long documentId) =>
            db.QueryFirstOrDefaultAsync<CpSatCabeceraGuardada>(@"
                SELECT c.TransportID AS CartaPorteId, ISNULL(c.TransportIDType,'') AS TipoCp, ISNULL(c.Origin,'') AS Origen,
                       c.DocumentID AS ViajeId, ISNULL(c.TripFolio,'') AS Viaje, ISNULL(c.UUID,'') AS Uuid, ISNULL(c.PDFTimbrado,'') AS PdfTimbrado,
                       Doc.DocumentDate AS FechaEmision, ISNULL(Doc.DocumentStatus,'') AS EstatusViaje,
                       ISNULL(c.Confirmed,0) AS Confirmado, ISNULL(c.IsBilled,0) AS Facturado, ISNULL(c.Cancelled,0) AS Cancelado
                FROM TMS.CartaPorte c
                JOIN dbo.Documents Doc ON Doc.DocumentID = c.DocumentID
                WHERE c.DocumentID = @d
                ORDER BY c.TransportID DESC;", new { d = documentId });

        /// <summary>
        /// The LEFT JOIN keeps stops whose code matches no company; their address fields come back
        /// as '' and Pais as 'MEX'. Rows follow TransportTrafficDestinationID order.
        /// </summary>
        public static Task<IEnumerable<CpSatUbicacionGuardada>> UbicacionesAsync(IDbConnection db, long transportId) =>
            db.QueryAsync<CpSatUbicacionGuardada>(@"
                SELECT ISNULL(t.TransportTrafficDestinationTypeCode,'') AS Tipo, ISNULL(t.TransportTrafficDestinationRFCSCode,'') AS Rfc,
                       ISNULL(t.TransportTrafficDestinationName,'') AS Nombre, ISNULL(t.TransportTrafficDestinationNumberCode,'') AS Cliente,
                       ISNULL(a.Address,'') AS Calle, ISNULL(a.External_No,'') AS NumExterior, ISNULL(a.Internal_No,'') AS NumInterior,
                       " + DomicilioDeCp + @", t.TransportTrafficDestinationIniDate AS Llegada, t.TransportTrafficDestinationEndDate AS Salida
                FROM TMS.CartaPorteDestinos t LEFT JOIN TMS.Companies a ON a.Company_Code=t.TransportTrafficDestinationNumberCode
                WHERE t.TransportID=@t ORDER BY t.TransportTrafficDestinationID;", new { t = transportId });

        /// <summary>
        /// When columns are NULL, these defaults apply: packing '99', one package, and zero packing
        /// and gross weight.
        /// </summary>
        public static async Task<List<CpSatMercanciaGuardada>> MercanciasAsync(IDbConnection db, long transportId) =>
            (await db.QueryAsync<CpSatMercanciaGuardada>(@"
                SELECT ISNULL(m.MerchandiseBulkPackingCode,'99') AS TipoEmbalaje, ISNULL(m.MerchandiseAmount,1) AS Bultos,
                       ISNULL(m.PackingWeight,0) AS PesoEmbalaje, ISNULL(m.GrossTotalWeight,0) AS PesoBruto
                FROM TMS.CartaPorteMercancias m WHERE m.TransportID=@t ORDER BY m.MerchandiseID;", new { t = transportId })).ToList();

        /// <summary>
        /// Returns null when the waybill has no vehicle row; VINID is mapped to Placa.
        /// </summary>
        public static Task<CpSatAutotransporteGuardado> AutotransporteAsync(IDbConnection db, long transportId) =>
            db.QueryFirstOrDefaultAsync<CpSatAutotransporteGuardado>(@"
                SELECT ISNULL(PermissionSCTID,'') AS PermSct, ISNULL(VINID,'') AS Placa, ISNULL(VehicleTypeCode,'') AS ConfigVehicular,
                       ISNULL(GrossVehicleWeight,0) AS Bruto, ISNULL(AsegSeguroRespCivil,'') AS AseguraResponsabilidad, ISNULL(PolizaRespCivil,'') AS PolizaResponsabilidad
                FROM TMS.CartaPorteAutotransporte WHERE TransportID=@t;", new { t = transportId });

        /// <summary>
        /// Reshapes the first operator row into the stop model: SCT code goes into Rfc and license
        /// into Cliente, address fields are blank and Pais is 'MEX'. CURP and FolSal go into
        /// Llegada and Salida without ISNULL, so they can be null.
        /// </summary>
        public static Task<CpSatUbicacionGuardada> FiguraAsync(IDbConnection db, long transportId) =>
            db.QueryFirstOrDefaultAsync<CpSatUbicacionGuardada>(@"
                SELECT TOP 1 ISNULL(TransportPilotTransportFigureTypeCode,'') AS Tipo, ISNULL(TransportPilotSCTCode,'') AS Rfc, ISNULL(TransportPilotName,'') AS Nombre, ISNULL(TransportPilotLicense,'') AS Cliente,
                             '' AS Calle, '' AS NumExterior, '' AS NumInterior, '' AS Cp, '' AS Estado, '' AS Municipio, '' AS Colonia, 'MEX' AS Pais,
                             TransportPilotCurpCode AS Llegada, TransportPilotFolSalCode AS Salida
                FROM TMS.CartaPorteOperadores WHERE TransportID=@t;", new { t = transportId });

        /// <summary>
        /// The caller passes SAT product keys; Dapper sends one parameter per element of the list.
        /// </summary>
        public static async Task<List<CpSatProducto>> ProductosAsync(IDbConnection db, List<long> claves) =>
            (await db.QueryAsync<CpSatProducto>(@"
                SELECT Key_SAT AS Clave, Description AS Descripcion, ISNULL(MaterialPeligroso,'') AS MatPeligroso,
                       ISNULL(TipoMaterialPeligroso,'') AS TipoMatPeligroso, ISNULL(EmbalajePeligroso,'') AS EmbalajePeligroso
                FROM dbo.v_CatalogoProductoServicio WHERE Key_SAT IN @claves;", new { claves })).ToList();

        /// <summary>
        /// Each result is a single string "Key_SAT|Description|ClaveSCT", which the caller must
        /// split on '|'. A unit matches by either its key or its description, and a NULL ClaveSCT
        /// leaves the third field empty.
        /// </summary>
        public static Task<IEnumerable<string>> UnidadesAsync(IDbConnection db, List<string> unidades) =>
            db.QueryAsync<string>("SELECT Key_SAT+'|'+Description+'|'+ISNULL(ClaveSCT,'') FROM dbo.v_CatalogoUnidadMedida WHERE IsActive=1 AND (Key_SAT IN @unidades OR Description IN @unidades);", new { unidades });

        /// <summary>
        /// Every CTE keeps Rn=1 to remove duplicates: p has one row per garment code and unit
        /// within the groups, and m has one row per unit and product key. In r, each garment and
        /// unit keeps the order with the lowest DocumentCode. The WHERE on m1 keeps only garments
        /// whose unit has a product key, so Enlazado is always 1. A unit "PZA" linked to two keys
        /// gives two rows for the same garment. Garments absent from the orders still appear, with
        /// null DocumentNoFiscal and ObjetoImp.
        /// </summary>
        public static async Task<List<CpSatCombo>> CombosAsync(IDbConnection db, string[] grupos, List<string> pedidos) =>
            (await db.QueryAsync<CpSatCombo>(@"
                WITH p AS (
                    SELECT ROW_NUMBER() OVER (PARTITION BY GarmentCode, ISNULL(UnityMeasurementCode,'') ORDER BY GarmentCode) AS Rn,
                           GarmentCode AS Codigo, ISNULL(UnityMeasurementCode,'') AS Unidad
                    FROM dbo.v_CatalogoPrenda WHERE PrendaTipoGrupo IN @grupos
                ), p1 AS (SELECT * FROM p WHERE Rn=1),
                m AS (
                    SELECT ROW_NUMBER() OVER (PARTITION BY UnidadMedidaCodigo, ISNULL(ClaveProdServCodigo,'') ORDER BY UnidadMedidaCodigo) AS Rn,
                           UnidadMedidaCodigo AS UnidadMedidaCodigo, ISNULL(ClaveProdServCodigo,'') AS ClaveProdServCodigo
                    FROM dbo.v_CatalogoUnidadMedida
                ), m1 AS (SELECT UnidadMedidaCodigo, ClaveProdServCodigo FROM m WHERE Rn=1),
                r AS (
                    SELECT ROW_NUMBER() OVER (PARTITION BY PrendaCodigo, ISNULL(PrendaUnidad,'') ORDER BY DocumentCode) AS Rn,
                           PrendaCodigo AS PrendaCodigo, ISNULL(PrendaUnidad,'') AS PrendaUnidad,
                           MAX(ISNULL(document_No_fiscal,'')) AS DocumentNoFiscal, MAX(ISNULL(ObjetoImp,'')) AS ObjetoImp
                    FROM dbo.v_ValePedido WHERE DocumentCode IN @pedidos
                    GROUP BY PrendaCodigo, ISNULL(PrendaUnidad,''), DocumentCode
                ), r1 AS (SELECT PrendaCodigo, PrendaUnidad, DocumentNoFiscal, ObjetoImp FROM r WHERE Rn=1)
                SELECT p1.Codigo AS Codigo, m1.ClaveProdServCodigo AS ClaveSat, p1.Unidad AS Unidad,
                       MAX(r1.DocumentNoFiscal) AS DocumentNoFiscal, MAX(r1.ObjetoImp) AS ObjetoImp,
                       MAX(CASE WHEN m1.ClaveProdServCodigo IS NOT NULL THEN 1 ELSE 0 END) AS Enlazado
                FROM p1 LEFT JOIN m1 ON p1.Unidad = m1.UnidadMedidaCodigo
                LEFT JOIN r1 ON r1.PrendaCodigo = p1.Codigo AND r1.PrendaUnidad = p1.Unidad
                WHERE m1.ClaveProdServCodigo IS NOT NULL
                GROUP BY p1.Codigo, m1.ClaveProdServCodigo, p1.Unidad;", new { grupos, pedidos })).ToList();

        /// <summary>
        /// Codes missing from dbo.ZipCode are absent from the result. Estado is the state
        /// catalog's Estado matched on the zip code's StateProvinceCode, and it is null when
        /// that lookup fails. DISTINCT removes repeats caused by the joins.
        /// </summary>
        public static async Task<List<CpSatCodigoPostal>> CodigosPostalesAsync(IDbConnection db, List<string> cps) =>
            (await db.QueryAsync<CpSatCodigoPostal>(@"
                SELECT DISTINCT a.ZipCode AS Cp, ent.Estado AS Estado
                FROM dbo.ZipCode a
                LEFT JOIN dbo.v_CatalogoEntidadFederativa c ON a.StateProvinceCode = c.Estado
                LEFT JOIN dbo.v_CatalogoEntidadFederativa m ON a.StateProvinceCode = m.Estado
                LEFT JOIN dbo.v_CatalogoEntidadFederativa ent ON a.StateProvinceCode = ent.Estado
                LEFT JOIN dbo.v_CatalogoPais p ON ent.CatalogoPaisCodigo = p.Codigo
                WHERE a.ZipCode IN @cps;", new { cps })).ToList();
    }
}
