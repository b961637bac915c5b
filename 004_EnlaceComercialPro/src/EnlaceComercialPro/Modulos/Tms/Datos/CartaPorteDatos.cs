/*
 * Reads the waybill editor's data with Dapper over a connection the caller supplies and keeps.
 * Each method runs one query and returns, and the class holds only constants, so calls are
 * independent and can come in any order. Saved waybill sections are keyed by the cfdi row Id.
 * Generation data is keyed by a Document Id and is read from Document, DocumentItem, Item and
 * Partner.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

/// <summary>
/// Acceso a datos de la Carta Porte. Rellenar/validar/hash se quedan en C#.
/// </summary>
public static partial class CartaPorteDatos
{
    /// <summary>
    /// Kept as a single comma-separated string, so any caller that needs the values one by one has
    /// to split it.
    /// </summary>
    public const string ModulosOrigenMerc = "21,157,158,967";

    // Bloque de campos de ubicación (domicilio fiscal) del partner; se entrega con los
    // alias canónicos que lee CpUbicDatos.ANegocio. Reutilizado por las consultas de
    // documento de venta (origen/destino) y por la lista de entidades del editor.
    private const string BloqueDomicilio = """
        ISNULL(a.ZipCode,'') AS Cp, ISNULL(a.StateProvinceCode,'') AS EstadoCode, ISNULL(a.MunicipalityCode,'') AS MunicipioCode,
                           ISNULL(a.CityCode,'') AS ColoniaCode, ISNULL(a.ProvinceCode,'') AS LocalidadCode, ISNULL(a.Street,'') AS Calle,
                           ISNULL(a.ExtNumber,'') AS NumeroExterior, ISNULL(a.IntNumber,'') AS NumeroInterior, ISNULL(NULLIF(a.CountryCode,''),'MEX') AS Pais
        """;

    // ---------------- Catálogos locales del editor ----------------

    public static async Task<List<object>> VehiculosEditorAsync(IDbConnection db)
        => (await db.QueryAsync("""
            SELECT Id, Nombre, NumPermisoSCT, AnioModelo, NumeroPlacas, Aseguradora, PolizaSeguro,
                   ConfigVehicular, PesoBrutoVehicular, UnidadPeso FROM cp_vehiculo WHERE Activo=1 ORDER BY Id DESC
            """)).Cast<object>().ToList();

    /// <summary>
    /// Like the vehicle list, only rows with Activo=1 are returned, newest Id first; rows come back
    /// as dynamic objects, so callers read columns under their SQL names.
    /// </summary>
    public static async Task<List<object>> UbicacionesEditorAsync(IDbConnection db)
        => (await db.QueryAsync("""
            SELECT Id, Nombre, RfcRemitenteDestinatario, NombreRemitenteDestinatario, NumRegIdTrib, ResidenciaFiscal,
                   CodigoPostal, NumEstacion, NombreEstacion, NumAutorizacionPermisoSCT, TipoPermiso, NumClaveInterior,
                   DistanciaRecorrida_Km, TipoRegimenAduaneroOarance, RegimenAduaneroOarance,
                   DocOCartaAduanera, NumPedimentoOCartaAduanera, DescUbicacion FROM cp_ubicacion WHERE Activo=1 ORDER BY Id DESC
            """)).Cast<object>().ToList();

    /// <summary>
    /// Every active figure type is listed here, whereas FiguraGuardadaAsync loads only the saved
    /// figure with TipoFigura '01'.
    /// </summary>
    public static async Task<List<object>> OperadoresEditorAsync(IDbConnection db)
        => (await db.QueryAsync("""
            SELECT Id, Nombre, RFC, NumLicencia, ResidenciaFiscalFigura, NumRegIdTribFigura,
                   CodigoPlanPrevision, NumPermiso, TipoFigura, NumSeguroRespCivil, AseguraRespCivil
            FROM cp_figura_transporte WHERE Activo=1 ORDER BY Id DESC
            """)).Cast<object>().ToList();

    /// <summary>
    /// Capped at the 200 highest Ids among waybill invoices; UUID is taken from IdCCPAutogenerado
    /// and becomes an empty string when null, so callers never get null in that column.
    /// </summary>
    public static async Task<List<object>> ListaAsync(IDbConnection db)
        => (await db.QueryAsync("""
            SELECT TOP 200 Id, Folio, TipoCfdi, ISNULL(IdCCPAutogenerado,'') AS UUID, RfcEmisor, RfcReceptor, Total,
                   Estatus, FechaCreacion, FechaTimbrado
            FROM cfdi WHERE EsCartaPorte=1 ORDER BY Id DESC
            """)).Cast<object>().ToList();

    /// <summary>
    /// ExecuteScalar reads the first column of the first row, so the result is null both when no
    /// cfdi row has this Id and when its CartaPorte11Xml is null.
    /// </summary>
    public static Task<string?> XmlComplementoAsync(IDbConnection db, long id)
        => db.ExecuteScalarAsync<string?>("SELECT CartaPorte11Xml FROM cfdi WHERE Id=@id", new { id });

    // ---------------- Carga del formulario ----------------

    public static Task<CpCabeceraRow?> CabeceraAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync<CpCabeceraRow>("SELECT * FROM cfdi WHERE Id=@id", new { id });

    /// <summary>
    /// Locations come back sorted by Orden ascending; an invoice with none saved yields an empty
    /// list, not null.
    /// </summary>
    public static async Task<List<CpUbicRow>> UbicacionesGuardadasAsync(IDbConnection db, long id)
        => (await db.QueryAsync<CpUbicRow>("SELECT * FROM cfdi_cp_ubicacion WHERE CfdiId=@id ORDER BY Orden", new { id })).ToList();

    /// <summary>
    /// Goods follow the same rule: ascending Orden, empty list when nothing is saved for the
    /// invoice.
    /// </summary>
    public static async Task<List<CpMercRow>> MercanciasGuardadasAsync(IDbConnection db, long id)
        => (await db.QueryAsync<CpMercRow>("SELECT * FROM cfdi_cp_mercancia WHERE CfdiId=@id ORDER BY Orden", new { id })).ToList();

    /// <summary>
    /// Only a figure with TipoFigura '01' is loaded, and the result is null when the invoice has
    /// none.
    /// </summary>
    public static Task<CpFigRow?> FiguraGuardadaAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync<CpFigRow>(
            "SELECT TOP 1 * FROM cfdi_cp_figura WHERE CfdiId=@id AND TipoFigura='01'", new { id });

    /// <summary>
    /// Null when no autotransport section was saved for this invoice.
    /// </summary>
    public static Task<CpAutoRow?> AutotransporteGuardadoAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync<CpAutoRow>("SELECT TOP 1 * FROM cfdi_cp_autotransporte WHERE CfdiId=@id", new { id });

    // ---------------- Origen para generar ----------------

    public static Task<(string? RFC, string? RegimenFiscal)> EmisorAsync(IDbConnection db)
        => db.QueryFirstOrDefaultAsync<(string?, string?)>(
            "SELECT TOP 1 RFC, RegimenFiscal FROM EMPRESA WHERE TipoRegimen='CFDI40'");

    /// <summary>
    /// The {dom} placeholder is replaced with BloqueDomicilio before the query runs, so the
    /// customer's address arrives under the aliases CpUbicDatos.ANegocio reads, with Pais falling
    /// back to 'MEX' when CountryCode is null or empty. The inner join means a document whose
    /// PartnerId has no Partner row returns null, the same as a missing document. Origin and
    /// destination partners come back only as ids.
    /// </summary>
    public static Task<CpDocHeadRow?> DocumentoVentaAsync(IDbConnection db, long documentId)
        => db.QueryFirstOrDefaultAsync<CpDocHeadRow>("""
            SELECT d.Id, ISNULL(d.Serie,'') AS Serie, ISNULL(d.FolioNumber,0) AS FolioNumber,
                   d.PartnerId, ISNULL(a.TaxId,'') AS Rfc, ISNULL(a.Name,'') AS Nombre,
                   ISNULL(NULLIF(a.Tax_RegimenFiscalCode,''),'') AS RegimenFiscal, ISNULL(a.FiscalAddress,'') AS DomFiscal,
                   {dom},
                   d.OriginPartnerId, d.DestinationPartnerId
            FROM Document d INNER JOIN Partner a ON a.Id=d.PartnerId WHERE d.Id=@documentId
            """.Replace("{dom}", BloqueDomicilio), new { documentId });

    /// <summary>
    /// Only lines with IsActive=1 and SuspensionState=0 are read, in line Id order. A null Weight,
    /// OriginalQuantity or ScaleWeight arrives as 0; for example, an item with no stored weight
    /// yields Weight 0 rather than null. ClaveSTCC, BienesTransp and WeightCodeSAT keep their
    /// nulls.
    /// </summary>
    public static async Task<List<CpDocItemRow>> PartidasVentaAsync(IDbConnection db, long documentId)
        => (await db.QueryAsync<CpDocItemRow>("""
            SELECT di.ItemId, i.ClaveSTCC, i.BienesTransp, i.Description,
                   ISNULL(i.Weight,0) AS Weight, i.WeightCodeSAT,
                   ISNULL(di.OriginalQuantity,0) AS OriginalQuantity, ISNULL(di.ScaleWeight,0) AS ScaleWeight
            FROM DocumentItem di INNER JOIN Item i ON i.Id=di.ItemId
            WHERE di.DocumentId=@documentId AND di.IsActive=1 AND di.SuspensionState=0 ORDER BY di.Id
            """, new { documentId })).ToList();

    /// <summary>Búsqueda de documentos de venta mexicanos por serie (tr), folio ("222"/"tr222") o texto en factura/cliente.</summary>
    public static async Task<List<object>> DocumentosVentaBuscarAsync(IDbConnection db, long beid, string texto, string qLike,
                                               string qSerie, long? qNum)
        => (await db.QueryAsync(@"
            SELECT TOP 20 d.Id, ISNULL(d.Serie,'') AS Serie, ISNULL(d.FolioNumber,0) AS FolioNumber, d.DocumentDate,
                   ISNULL(a.TaxId,'') AS Rfc, ISNULL(a.Name,'') AS Cliente, ISNULL(d.InvoiceNo,'') AS Invoice
            FROM Document d INNER JOIN Partner a ON a.Id=d.PartnerId
            WHERE d.IsActive=1 AND d.BranchCompanyId=@beid AND d.DocumentTypeId IN (4,95)
              AND (@texto='' OR ISNULL(d.InvoiceNo,'') LIKE @qLike OR ISNULL(a.Name,'') LIKE @qLike
                   OR (@qSerie<>'' AND d.Serie=@qSerie AND (@qNum IS NULL OR d.FolioNumber=@qNum)))
            ORDER BY d.DocumentDate DESC", new { beid, texto, qLike, qSerie, qNum })).Cast<object>().ToList();
}
