/*
 * Data access for received tax invoices, used by two sides: the web side lists and looks up
 * invoices, and the 24-hour service ingests folder files, takes exclusive session locks, links
 * invoices to commercial documents, reconciles issued invoices and writes an audit entry. Every
 * method is a single Dapper call on a connection the caller passes in, or on one built from a
 * connection string, so the class keeps no state of its own. A lock taken with
 * TomarCandadoCompraAsync belongs to that connection's session, so the caller must release it
 * through the same open connection. RFC lookup, metadata database resolution and import SQL
 * wrapping are delegated to AdjuntarMetaDatos.
 */
using Dapper;
using System.Data;
using Microsoft.Data.SqlClient;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

/// <summary>
/// Acceso a datos de XML Recibidos: lado web (listado/descarga) y servicio 24h
/// (ingestión/liga/conciliación).
/// </summary>
public static class XmlRecibidosDatos
{
    /// <summary>
    /// Returns an unopened connection, and the caller owns its disposal.
    /// </summary>
    public static SqlConnection Conexion(string cs) => new(cs);

    /// <summary>
    /// Opens the connection before returning it, and the caller must dispose of it.
    /// </summary>
    public static async Task<SqlConnection> AbrirAsync(string cs) { var c = new SqlConnection(cs); await c.OpenAsync(); return c; }

    // ---------- Web (Contabilidad) ----------

    /// <summary>Listado paginado (puro): (filas, total filtrado).</summary>
    public static async Task<(IEnumerable<dynamic> Rows, int Total)> RecibidosAsync(
        string cs, string? search, int limit, int offset)
    {
        using var c = new SqlConnection(cs);
        // An empty filter lists every row, and the same text feeds both the page query and the
        // count, so the total always matches the filtered set.
        var where = "";
        // The search text is wrapped in % but not escaped, so any % or _ the user types also acts
        // as a wildcard.
        if (!string.IsNullOrWhiteSpace(search))
            where = " WHERE (UUID LIKE @search OR Emisor LIKE @search OR RfcEmisor LIKE @search)";
        // Newest emission date first. For example, offset 20 and limit 10 return rows 21 to 30 of
        // that order.
        var rows = await c.QueryAsync($@"SELECT ID, UUID, TipoComprobante, RfcEmisor, Emisor, Total, Moneda,
                FechaEmision, RutaXmlFisica, Status, FechaCarga
            FROM dbo.XmlRecibidos{where} ORDER BY FechaEmision DESC OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY",
            new { search = "%" + search + "%", limit, offset });
        // The count ignores offset and limit, so it is the full filtered total that the pager
        // needs. COUNT_BIG is read back as int.
        var total = await c.ExecuteScalarAsync<int>($"SELECT COUNT_BIG(*) FROM dbo.XmlRecibidos{where}", new { search = "%" + search + "%" });
        return (rows, total);
    }

    /// <summary>Nombre del XML para descargar y si existe el UUID.</summary>
    public static async Task<(bool found, string fileName)> XmlFileNameAsync(SqlConnection connection, string uuid)
    {
        // The UUID is compared exactly, with no wildcard.
        var row = await connection.QueryFirstOrDefaultAsync(
            "SELECT NombreArchivo FROM dbo.XmlRecibidos WHERE UUID = @UUID", new { UUID = uuid });
        // No row gives (false, ""). A row whose NombreArchivo is NULL gives (true, "").
        return row is null ? (false, "") : (true, Convert.ToString((object?)row.NombreArchivo) ?? "");
    }

    /// <summary>Ruta física configurada (catálogo §221); "" si no está.</summary>
    public static async Task<string> RutaXmlFisicaAsync(SqlConnection connection)
    {
        // Reads the raw JSONValue text of catalog 221 without parsing it.
        var json = await connection.QueryFirstOrDefaultAsync<string>(
            "SELECT JSONValue FROM dbo.ConfigSSC WHERE Catalogo=221;");
        return json ?? "";
    }

    /// <summary>
    /// Passes straight through to AdjuntarMetaDatos, so both sides get the company RFC the same
    /// way.
    /// </summary>
    public static Task<string> RfcEmpresaAsync(SqlConnection db) => AdjuntarMetaDatos.RfcEmpresaAsync(db);

    // ---------- Servicio 24h (ingestión + liga + conciliación) ----------

    /// <summary>can_id de la primera empresa propia registrada, o 0 si no hay ninguna.</summary>
    public static async Task<long> EmpresaPropiaIdAsync(SqlConnection connection)
        => await connection.QueryFirstOrDefaultAsync<long?>(
            "SELECT TOP(1) CAN_ID FROM comercial.CatalogoEmpresa ORDER BY CAN_ID;") is long id ? id : 0L;

    // Candado: misma sesión dueña.
    public static Task<int> TomarCandadoCompraAsync(SqlConnection connection, string lockRes)
        => connection.ExecuteScalarAsync<int>(
            "DECLARE @r INT; EXEC @r = sys.sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Session', @LockTimeout=0; SELECT @r;",
            new { res = lockRes });

    /// <summary>
    /// The release must run on the same connection that took the lock, because the lock is owned by
    /// the session. It is skipped when APPLOCK_MODE reports NULL.
    /// </summary>
    public static Task SoltarCandadoCompraAsync(SqlConnection connection, string lockRes)
        => connection.ExecuteAsync(
            "IF APPLOCK_MODE('dbo', @res, 'Session') IS NOT NULL EXEC sys.sp_releaseapplock @Resource=@res, @LockOwner='Session';",
            new { res = lockRes });

    /// <summary>
    /// Returns null when the UUID is not on file. Otherwise it returns a dynamic row with ID, type
    /// and both RFCs.
    /// </summary>
    public static Task<object?> RegistroCfdiAsync(SqlConnection connection, string uuid)
        => connection.QueryFirstOrDefaultAsync(
            "SELECT ID, TipoComprobante, RfcEmisor, RfcReceptor FROM dbo.XmlRecibidos WHERE UUID=@uuid;", new { uuid });

    /// <summary>
    /// Documents marked DOC_ELIMINADO are treated as gone.
    /// </summary>
    public static async Task<bool> DocumentoVivoAsync(SqlConnection connection, long documentId)
        => await connection.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM comercial.documentos WHERE CAN_ID=@id AND DOC_ELIMINADO=0;", new { id = documentId }) > 0;

    /// <summary>
    /// True only when a document that is not deleted already carries this UUID as its fiscal folio.
    /// </summary>
    public static async Task<bool> FolioFiscalUsadoAsync(SqlConnection connection, string uuid)
        => await connection.ExecuteScalarAsync<int>(
            "SELECT CAST(CASE WHEN EXISTS(SELECT 1 FROM comercial.documentos WHERE DOC_FOLIO_FISCAL=@uuid AND DOC_ELIMINADO=0) THEN 1 ELSE 0 END AS INT);", new { uuid }) > 0;

    /// <summary>Partidas del CFDI del documento (DOM_CFDI_*).</summary>
    public static async Task<List<PartidaCfdiSat>> PartidasCfdiAsync(SqlConnection connection, long docSatId)
        => (await connection.QueryAsync(@"SELECT DOM_CFDI_CLAVE_SAT AS Clave, DOM_CFDI_CANTIDAD AS Cantidad,
                NULLIF(DOM_CFDI_DESCRIPCION,'') AS Descripcion, DOM_CFDI_P_UNITARIO AS PrecioUnitario,
                DOM_CFDI_IMPORTE_FINAL AS Subtotal, DOM_CFDI_UNIDAD AS Unidad FROM comercial.documentos_partidas WHERE can_id = @id;",
            new { id = docSatId }))
        .Select(i => new PartidaCfdiSat(i.Clave, i.Cantidad, i.Descripcion,
            i.PrecioUnitario, i.Subtotal, i.Unidad)).ToList();

    /// <summary>
    /// Returns the number of rows changed, which is 0 for an unknown UUID. An 'Archivado' row goes
    /// back to 'Activo', and every other status is left as it is.
    /// </summary>
    public static Task<int> LigarDocumentoAsync(SqlConnection connection, string uuid, long newDocId)
        => connection.ExecuteAsync(
            "UPDATE dbo.XmlRecibidos SET DocumentoComercialId=@newDocId, CargoStatus='Cargado', Status=CASE WHEN Status='Archivado' THEN 'Activo' ELSE Status END WHERE UUID=@uuid;",
            new { newDocId, uuid });

    /// <summary>
    /// Use this before InsertarCfdiCarpetaAsync, which does not check for duplicates itself.
    /// </summary>
    public static async Task<bool> UuidExisteAsync(SqlConnection connection, string uuid)
        => await connection.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.XmlRecibidos WHERE UUID=@UUID;", new { UUID = uuid }) != 0;

    /// <summary>
    /// Folder rows get fixed values: EmpresaId 0, an empty physical path, size 0, origin 'CARPETA',
    /// status 'Activo', not reconciled, and NULL exchange rate and reference. ownedId goes into
    /// RfcReceptorPropio.
    /// </summary>
    public static Task InsertarCfdiCarpetaAsync(SqlConnection connection, CfdiCarpeta x, long ownedId, string fileName)
        => connection.ExecuteAsync(@"
INSERT INTO dbo.XmlRecibidos (EmpresaId, RfcReceptorPropio, UUID, TipoComprobante, RfcEmisor, RfcReceptor, Emisor, Receptor,
    FechaEmision, FechaTimbrado, Total, SubTotal, Descuento, Moneda, TipoCambio, Serie, Folio, Version, RutaXmlFisica,
    NombreArchivo, TamanoBytes, Origen, Status, Conciliado, Referencia)
VALUES (0, @OwnedId, @UUID, @TipoComprobante, @RFCEmisor, @RFCReceptor, @RazonSocial, @RazonSocial, @FechaE, @FechaC, @Total, @SubTotal, @Descuento, @Moneda, NULL,
    @Serie, @Folio, @Version, '', @FileName, 0, 'CARPETA', 'Activo', 0, NULL);",
            new
            {
                OwnedId = ownedId,
                UUID = x.Uuid,
                TipoComprobante = x.TipoComprobante,
                RFCEmisor = x.RfcEmisor,
                RFCReceptor = x.RfcReceptor,
                RazonSocial = x.RazonSocial,
                FechaE = x.FechaEmision,
                FechaC = x.FechaTimbrado,
                Total = x.Total,
                SubTotal = x.SubTotal,
                Descuento = x.Descuento,
                Version = x.Version,
                Serie = x.Serie,
                Folio = x.Folio,
                Moneda = x.Moneda,
                FileName = fileName
            });

    /// <summary>Concilia XmlRecibidos emitidos contra documentos del propio repositorio
    /// por folio fiscal exacto o serie+folio. Retorna (conciliados, adoptados).</summary>
    public static async Task<(int Conciliados, int Adoptados)> ConciliarEmitidosAsync(SqlConnection db)
    {
        // Runs as one batch. Steps 1 and 2 link pending Ingreso rows to live documents that are
        // not of type 'P'. Step 1 matches on UUID, and step 2 on serie+folio, where NULL and ''
        // count as equal. Step 2 sees only rows step 1 left unlinked. Step 3 works on rows whose
        // trimmed emitter equals @rfc. It first creates any missing clients from the receiver,
        // then one document per client and UUID, unless that client already has a document with
        // that folio. The final link by client, serie and folio runs only when no documents were
        // inserted. The timeout allows 300 seconds.
        var r = await db.QueryFirstAsync<(int Conciliados, int Adoptados)>("""
            DECLARE @rfc VARCHAR(20) = (SELECT TOP 1 RfcEmisor FROM dbo.XmlRecibidos WHERE TipoComprobante='Ingreso' AND DocumentoComercialId IS NULL);
            DECLARE @clienteDefault BIGINT = (SELECT TOP 1 CAN_ID FROM comercial.catalogo_cliente WHERE RFC=@rfc);
            DECLARE @conciliados INT = 0;
            -- 1) Por folio fiscal exacto (comprobante emitido por EC)
            UPDATE x SET DocumentoComercialId=d.CAN_ID, CargoStatus='Cargado', Referencia=NULL
            FROM dbo.XmlRecibidos x JOIN comercial.documentos d ON d.DOC_FOLIO_FISCAL=x.UUID
            WHERE x.TipoComprobante='Ingreso' AND x.DocumentoComercialId IS NULL AND d.DOC_ELIMINADO=0 AND d.DOC_TIPO_CFDI<>'P';
            SET @conciliados = @@ROWCOUNT;
            -- 2) Por serie+folio contra Ingresos de EC
            UPDATE x SET DocumentoComercialId=d.CAN_ID, CargoStatus='Cargado', Referencia=NULL
            FROM dbo.XmlRecibidos x JOIN comercial.documentos d ON d.DOC_FOLIO=x.Folio AND ISNULL(d.DOC_SERIE,'')=ISNULL(x.Serie,'')
            WHERE x.TipoComprobante='Ingreso' AND x.DocumentoComercialId IS NULL AND d.DOC_ELIMINADO=0 AND d.DOC_TIPO_CFDI<>'P';
            SET @conciliados = @conciliados + @@ROWCOUNT;
            -- 3) Adoptar los que citan al propio RFC como (efectivo) emisor y no están declarados — misma lógica de NOT EXISTS de arriba
            DECLARE @adoptados INT;
            INSERT INTO comercial.catalogo_cliente (CLI_RAZON_SOCIAL, RFC, CLI_ESTATUS)
            SELECT DISTINCT LEFT(LTRIM(RTRIM(x.Receptor)),300), LTRIM(RTRIM(x.RfcReceptor)), 1
            FROM dbo.XmlRecibidos x WHERE x.TipoComprobante='Ingreso' AND x.DocumentoComercialId IS NULL
              AND NULLIF(LTRIM(RTRIM(x.RfcEmisor)),'')=@rfc AND NULLIF(LTRIM(RTRIM(x.RfcReceptor)),'') IS NOT NULL
              AND NULLIF(LTRIM(RTRIM(x.Receptor)),'') IS NOT NULL
              AND NOT EXISTS (SELECT 1 FROM comercial.catalogo_cliente c WHERE c.RFC=x.RfcReceptor);
            INSERT INTO comercial.documentos (CSU_ID, DOC_TC_ID, CAN_ID, DOC_SERIE, DOC_FOLIO, DOC_FOLIO_FISCAL, CAN_ID_MONEDA, DOC_TOTAL, DOC_FECHA)
            SELECT MIN(c.CAN_ID), 1, MIN(c.CAN_ID), NULLIF(x.Serie,''), x.Folio, x.UUID, CAST(x.Moneda AS INT), x.Total, x.FechaEmision
            FROM dbo.XmlRecibidos x JOIN comercial.catalogo_cliente c ON c.RFC=x.RfcReceptor
            WHERE x.TipoComprobante='Ingreso' AND x.DocumentoComercialId IS NULL AND NULLIF(LTRIM(RTRIM(x.RfcEmisor)),'')=@rfc
              AND NOT EXISTS (SELECT 1 FROM comercial.documentos d WHERE d.CAN_ID=c.CAN_ID AND d.DOC_FOLIO=x.Folio)
            GROUP BY c.CAN_ID, x.UUID, x.Serie, x.Folio, x.FechaEmision, x.Total, x.Moneda;
            SET @adoptados = @@ROWCOUNT;
            IF @adoptados = 0
            UPDATE x SET DocumentoComercialId=d.CAN_ID, CargoStatus='Cargado', Referencia=NULL
            FROM dbo.XmlRecibidos x
            JOIN comercial.catalogo_cliente c ON c.RFC=x.RfcReceptor
            JOIN comercial.documentos d ON d.CAN_ID=c.CAN_ID AND d.DOC_FOLIO=x.Folio AND ISNULL(d.DOC_SERIE,'')=ISNULL(x.Serie,'')
            WHERE x.TipoComprobante='Ingreso' AND x.DocumentoComercialId IS NULL AND NULLIF(LTRIM(RTRIM(x.RfcEmisor)),'')=@rfc;
            SELECT @conciliados AS Conciliados, @adoptados AS Adoptados;
            """, commandTimeout: 300);
        // Conciliados adds up the rows linked in steps 1 and 2. Adoptados counts the documents
        // inserted in step 3.
        return r;
    }

    /// <summary>
    /// Catalog 219 and the action 'Conciliar' are fixed. Only the user and the detail text vary.
    /// </summary>
    public static Task BitacoraConciliacionAsync(SqlConnection db, string usuario, string detalle)
        => db.ExecuteAsync(
            "INSERT INTO dbo.LogCatalogo (Usuario, Catalogo, Accion, Detalle) VALUES (@u,219,'Conciliar',@d);",
            new { u = usuario, d = detalle });

    /// <summary>
    /// The metadata database name comes from the company RFC, and this value is what
    /// ImportarDesdeAddAsync takes as addMetaDb.
    /// </summary>
    public static Task<string> DbMetaAddAsync(SqlConnection db, string rfcEmpresa)
        => AdjuntarMetaDatos.ResolverPorRfcAsync(db, rfcEmpresa);

    public static async Task<int> ImportarDesdeAddAsync(SqlConnection db, string plantillaSelect, string addMetaDb, string rfcEmpresa)
    {
        // Every row in XmlRecibidos is deleted first, so the table ends up holding only what the
        // wrapped SELECT returns. That SELECT must yield the listed columns in that order.
        var sql = @"
DELETE FROM dbo.XmlRecibidos;
INSERT INTO dbo.XmlRecibidos (EmpresaId, RfcReceptorPropio, UUID, TipoComprobante, RfcEmisor, RfcReceptor, Emisor, Receptor, FechaEmision, FechaTimbrado, Total, SubTotal, Descuento, Moneda, TipoCambio, Serie, Folio, Version, RutaXmlFisica, NombreArchivo, TamanoBytes, Origen, Status, Conciliado, Referencia, DocumentoComercialId, CargoStatus)
" + AdjuntarMetaDatos.Envolver(plantillaSelect, addMetaDb);
        // @RFC is the only parameter passed, and the result is the combined row count of the
        // delete and the insert.
        var abrir = db.State == ConnectionState.Closed;
        if (abrir) await db.OpenAsync();
        try
        {
            using var tx = db.BeginTransaction();
            var n = await db.ExecuteAsync(sql, new { RFC = rfcEmpresa }, tx);
            tx.Commit();
            return n;
        }
        finally
        {
            if (abrir) db.Close();
        }
    }
}
