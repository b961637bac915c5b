/*
 * Reads and writes accounting entries in the BRITEVEX_ADMINPAQ log tables for stamped sales
 * invoices: header rows in PolizasLog tied to a portal document, and their lines in
 * PolizasMovsLog. Headers are found either by documento_origen converted to a number or by the
 * referencia text DOC-{id}, which InsertarPolizaAsync writes, so the lookups find rows it
 * inserted. The writes run in the caller's transaction, and InsertarPolizaAsync returns the header
 * id that each InsertarMovimientoAsync call needs. Headers are read only when plStatus and
 * plStatusWeb are both 'A'.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using System.Data;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static partial class FacturasPolizaDatos
{
    /// <summary>
    /// Written as usuario_id on every header inserted by InsertarPolizaAsync.
    /// </summary>
    public const long UsuarioBritevex = 1;

    /// <summary>Póliza bandera generada del documento, null si no tiene.</summary>
    public static Task<dynamic?> PolizaDelDocumentoAsync(IDbConnection db, long documentId)
    {
        // Picks the newest active header whose documento_origen converts to this id; non-numeric
        // values become NULL and never match. The left joins leave serie null when the linked
        // admDocumentos row or its SERIECOMERCIO property is missing.
        const string sql = """
            SELECT TOP 1 pl.log_poliza_id AS polizaId, dp.sValor AS serie, pl.plantilla,
                   pl.tipo_cambio AS tipoCambio
              FROM dbo.documentos d
              JOIN BRITEVEX_ADMINPAQ.dbo.PolizasLog pl
                ON pl.plStatus='A' AND pl.plStatusWeb='A'
               AND TRY_CONVERT(bigint, pl.documento_origen) = d.id
              LEFT JOIN BRITEVEX_ADMINPAQ.dbo.admDocumentos doc
                ON doc.CID = pl.admDocumentoID
              LEFT JOIN BRITEVEX_ADMINPAQ.dbo.admDocumentosProps dp
                ON dp.CIDDOCUMENTO = doc.CIDDOCUMENTO
               AND dp.sIDPropiedad = 'SERIECOMERCIO'
             WHERE d.id = @documentId
             ORDER BY pl.log_poliza_id DESC;
            """;
        return db.QueryFirstOrDefaultAsync<dynamic?>(new CommandDefinition(sql, new { documentId }));
    }

    public static Task<IEnumerable<dynamic>> MovimientosAsync(IDbConnection db, long polizaId)
    {
        // Lines come back in their stored orden; the sequence is empty when the header has none.
        const string sql = """
            SELECT num_cta AS numCta, debe, haber, concepto, nombre_cta AS nombreCta,
                   num_cta_alias AS numCtaAlias, debe_me AS debeMe, haber_me AS haberMe,
                   moneda, tipo_cambio AS tipoCambio, diario, referencia, catalog_id AS catalogId
              FROM BRITEVEX_ADMINPAQ.dbo.PolizasMovsLog
             WHERE log_poliza_id = @pid
             ORDER BY orden;
            """;
        return db.QueryAsync<dynamic>(new CommandDefinition(sql, new { pid = polizaId }));
    }

    /// <summary>Definiciones vivas de transferencia de venta en la BD (las que la pantalla usa hoy).</summary>
    public static async Task<List<PolizaVentaReglas.Definicion>> DefinicionesVivasAsync(IDbConnection db)
    {
        const string sql = """
            SELECT id, ml_comando1, ml_comando2, ml_comando3
              FROM BRITEVEX_ADMINPAQ.dbo.NomDefiMovLog
             WHERE plantilla = 'TransferenciaP' OR web = 'T'
            """;
        // The tuple is filled by column position, so the SELECT order id, ml_comando1,
        // ml_comando2, ml_comando3 must stay aligned with Id, C1, C2, C3.
        var filas = await db.QueryAsync<(int Id, string? C1, string? C2, string? C3)>(sql);
        return filas.Select(r => new PolizaVentaReglas.Definicion(r.Id, r.C1, r.C2, r.C3)).ToList();
    }

    /// <summary>
    /// Póliza bandera ya generada para el documento (buscada por su referencia) con el DefId y el
    /// Concepto que trae; null si no hay.
    /// </summary>
    public static Task<PolizaExistente?> PolizaExistenteAsync(IDbConnection db, IDbTransaction? tx, long documentId,
        int defId)
    {
        // DefId is the text of concepto after its first colon converted to int, e.g. 'B:1234'
        // gives 1234; with no colon or non-numeric text it is NULL. Rows whose DefId equals @defId
        // sort first, then by newer id, so an older header for the requested definition wins over
        // a newer one for another.
        const string sql = """
            SELECT TOP 1 pl.log_poliza_id AS PolizaId,
                   TRY_CONVERT(int,
                       CASE WHEN CHARINDEX(':', pl.concepto) > 0
                            THEN SUBSTRING(pl.concepto, CHARINDEX(':', pl.concepto) + 1,
                                           LEN(pl.concepto))
                       END) AS DefId,
                   pl.concepto AS Definicion
              FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog pl
             WHERE pl.plStatus='A' AND pl.plStatusWeb='A'
               AND pl.referencia = @refExpected
             ORDER BY CASE WHEN TRY_CONVERT(int,
                           CASE WHEN CHARINDEX(':', pl.concepto) > 0
                                THEN SUBSTRING(pl.concepto, CHARINDEX(':', pl.concepto) + 1,
                                               LEN(pl.concepto))
                           END) = @defId THEN 0 ELSE 1 END,
                      pl.log_poliza_id DESC
            """;
        // tx is optional here, unlike in the writes, so the lookup can run inside the caller's
        // transaction or without one.
        return db.QueryFirstOrDefaultAsync<PolizaExistente?>(new CommandDefinition(sql,
            new { refExpected = $"DOC-{documentId}", defId }, tx));
    }

    public static Task<dynamic?> DocumentoAsync(IDbConnection db, IDbTransaction tx, long id,
        string? filtroFacturaCliente)
    {
        // filtroFacturaCliente is placed verbatim after the WHERE conditions, so it must be a
        // complete fragment continuing them (aliases d and c are available), or null, which
        // interpolates as nothing. Only stamped documents with tipo_doc 2 and a client row in
        // catalogos are returned; otherwise null.
        string sql = $"""
            SELECT c.codigo, d.serie, d.folio, d.tipo_doc, d.fecha_emision
              FROM dbo.documentos d
              JOIN dbo.catalogos c ON c.id = d.cliente_id
             WHERE d.id = @id AND d.tipo_doc = 2 AND d.estatus = 'TIMBRADO'
             {filtroFacturaCliente}
            """;
        return db.QueryFirstOrDefaultAsync<dynamic?>(new CommandDefinition(sql, new { id }, tx));
    }

    public static Task<string?> PlantillaConceptoAsync(IDbConnection db, int defId)
    {
        const string sql = "SELECT ml_concepto FROM BRITEVEX_ADMINPAQ.dbo.NomDefiMovLog WHERE id = @defId";
        // Returns null when no definition has that id.
        return db.ExecuteScalarAsync<string?>(new CommandDefinition(sql, new { defId }));
    }

    public static Task<long> InsertarPolizaAsync(IDbConnection db, IDbTransaction tx,
        PolizaNueva p)
    {
        // plDia comes from @fecha, while year and month come from Ejercicio and Periodo as given;
        // the document id is stored as text in documento_origen and again inside referencia.
        // SCOPE_IDENTITY returns the id generated by this INSERT in the same batch, read back as
        // the new header id.
        const string sql = $"""
            INSERT INTO BRITEVEX_ADMINPAQ.dbo.PolizasLog(plTipoPoliza, plNumero, plAno, plMes, plDia,
                plTCXM, plConcepto, plCodigoBeneficiario, plImporteTotal, plImporteTotal_ME,
                plModificacionManual, plModificacionWeb, plidFuncionalidad, plidFuncionalidadWeb,
                advanced_numeration, plPlantillaPoliza, plStatus, plStatusWeb,
                documento_origen, fecha_registro, is_private, empresa, plantilla, tipo_cambio,
                usuario_id, diario_id, web, sistema_origen, referencia)
            VALUES (@tipo, @num, @ejercicio, @periodo, DAY(@fecha),
                'M', @concepto, @entity, 0, 0,
                'N', 'N', 0, 0,
                'N', 'N', 'A', 'A',
                CAST(@docId AS nvarchar(255)), @fecha, 'N', @empresaId, '', 1,
                @creadoPor, @diario, 'N', 'NORRABEX', @reference);
            SELECT SCOPE_IDENTITY();
            """;
        return db.QuerySingleAsync<long>(new CommandDefinition(sql, new
        {
            reference = $"DOC-{p.DocumentId}",
            tipo = p.Tipo, num = p.Num, fecha = p.Fecha, concepto = p.Concepto, entity = p.Entidad,
            ejercicio = p.Ejercicio, periodo = p.Periodo, empresaId = p.EmpresaId, diario = p.Diario,
            creadoPor = UsuarioBritevex, defId = p.DefId, docId = p.DocumentId
        }, tx));
    }

    public static Task<long> InsertarMovimientoAsync(IDbConnection db, IDbTransaction tx,
        long polizaId, string numCta, string nombreCta, string? numCtaAlias, string concepto,
        decimal debe, decimal haber, double debeME, double haberME, string moneda,
        double tipoCambio, long diario, long catalogId, string referencia)
    {
        // Each line is tied to its header through @pid and returns its own new id the same way;
        // local-currency amounts are decimal, while the foreign-currency amounts and the rate are
        // double.
        const string sql = """
            INSERT INTO BRITEVEX_ADMINPAQ.dbo.PolizasMovsLog(num_cta, nombre_cta, debe, haber, concepto,
                            moneda, tipo_cambio, num_cta_alias, debe_me, haber_me, useIVA, log_poliza_id,
                            diario, tipo_calculo, centro_costos, id_request, antifraude, id_imp_global,
                            catalog_id, referencia)
            VALUES (@numCta, @nombreCta, @debe, @haber, @conc, @moneda, @tc, @numCtaAlias,
                    @debeME, @haberME, 0, @pid, @diario, 0, 0, 0, 0, 0, @catId, @referencia);
            SELECT SCOPE_IDENTITY();
            """;
        return db.QuerySingleAsync<long>(new CommandDefinition(sql, new
        {
            pid = polizaId,
            numCta, nombreCta, numCtaAlias, conc = concepto,
            debe, haber, debeME, haberME, moneda,
            tc = tipoCambio, diario, catId = catalogId, referencia
        }, tx));
    }

    // --- Tipos -----------------------------------------------------------------------------------

    /// <summary>Póliza bandera que apunta al documento de origen.</summary>
    public sealed record PolizaExistente(long PolizaId, int DefId, string? Definicion);

    /// <summary>Datos para insertar el encabezado de una póliza en BRITEVEX (PolizasLog).</summary>
    public sealed record PolizaNueva(long DocumentId, int Tipo, long Num, DateTime Fecha, string Concepto,
        string Entidad, int Ejercicio, int Periodo, long EmpresaId, long Diario, int DefId);
}
