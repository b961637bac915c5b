/*
 * Provides the database reads and writes used when an existing invoice is edited. Every method is
 * a stateless Dapper call that takes an open connection and an optional transaction, so a caller
 * can run a whole edit (header, fiscal rows, lines and totals) inside one transaction. Optional
 * fiscal columns of cfd_documents are found through information_schema by ColumnasAsync and
 * EsquemaCfdAsync, and the resulting EsquemaCfd record decides which columns the dynamic INSERT
 * and UPDATE statements name. Line items follow a fixed chain: InsertarPartidaAsync returns the
 * new item id, and that id keys the discount, SAT, tax and withholding rows written after it.
 * AcumularRetencionSatAsync only affects an item whose documents_details_sat row
 * GuardarPartidaSatAsync has already written, and InsertarResumenImpuestosAsync only adds rows, so
 * BorrarResumenImpuestosAsync is what clears an earlier summary.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Acceso a datos de los endpoints de modificación de factura
/// (<c>FacturasModificarApi</c>): lectura de cabecera, CFD y catálogos; edición
/// de cabecera, partidas y facturación electrónica (CFD, SAT, impuestos,
/// retenciones).
/// </summary>
/// <remarks>
/// Las columnas opcionales se detectan con <c>INFORMATION_SCHEMA.columns</c>
/// antes de construir el UPDATE/INSERT dinámico.
/// </remarks>
public static partial class FacturasModificarDatos
{
    /// <summary>
    /// Consulta el estado fiscal CFD (<c>cfd_documents</c>) del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<object?> EstadoCfdAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<object?>(
            "SELECT status, uuid, cancel_status, has_xml, has_pdf FROM cfd_documents WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Tipo de documento local del comprobante.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<object?> TipoDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<object?>(
            "SELECT document_type FROM documents WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Indica si el cliente existe en el catálogo <c>clients</c>.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="clienteId">Id del cliente.</param>
    public static Task<int?> ClienteExisteAsync(IDbConnection db, IDbTransaction? tx, long clienteId) =>
        db.QueryFirstOrDefaultAsync<int?>(
            "SELECT 1 FROM clients WHERE client_id = @cli",
            new { cli = clienteId }, tx);

    /// <summary>
    /// Nombres de las columnas de una tabla (para la actualizacion dinamica).
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="tabla">Nombre de la tabla.</param>
    public static async Task<HashSet<string>> ColumnasAsync(IDbConnection db, IDbTransaction? tx, string tabla)
    {
        // Column names are read from information_schema.columns for the given table, restricted to
        // the 'dbo' schema. If no table of that name exists there, the query returns no rows
        // and the method returns an empty set, so every lookup against it answers false.
        var nombres = await db.QueryAsync<string>(
            "SELECT column_name FROM information_schema.columns WHERE table_schema = 'dbo' AND table_name = @t",
            new { t = tabla }, tx);
        // The set ignores case, so a lookup such as Contains("UsoCFDI") still matches a column
        // stored as usocfdi or USOCFDI. Names that differ only by case collapse into a single
        // entry.
        return nombres.ToHashSet(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Indica si una tabla existe.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="tabla">Nombre de la tabla.</param>
    public static async Task<bool> TablaExisteAsync(IDbConnection db, IDbTransaction? tx, string tabla)
    {
        // The query yields 1 when information_schema.tables has a row for the name in the 'dbo'
        // schema, and no row otherwise. QueryFirstOrDefaultAsync turns the missing row into a null
        // int?.
        var encontrada = await db.QueryFirstOrDefaultAsync<int?>(
            "SELECT 1 FROM information_schema.tables WHERE table_schema = 'dbo' AND table_name = @t",
            new { t = tabla }, tx);
        // A null result means the table was not found and gives false. Any returned row gives
        // true.
        return encontrada.HasValue;
    }

    /// <summary>
    /// Holds one flag for each optional column of cfd_documents, true when that column exists.
    /// EsquemaCfdAsync builds it. InsertarCfdAsync and ActualizarCfdAsync read it so they only name
    /// columns that are present, and one instance can serve both calls within the same edit.
    /// </summary>
    public sealed record EsquemaCfd(bool UsoCFDI, bool ReceptorUsoCFDI, bool RegimenFiscalReceptor, bool DomicilioFiscalReceptor, bool Exportacion);

    /// <summary>
    /// Resuelve las columnas opcionales de la tabla CFD.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    public static async Task<EsquemaCfd> EsquemaCfdAsync(IDbConnection db, IDbTransaction? tx)
    {
        // This query runs on every call, so the schema is checked fresh each time instead of being
        // cached. The table name is passed as a bound parameter.
        var columnas = await ColumnasAsync(db, tx, "cfd_documents");
        // Each flag is a case-insensitive membership test on the column set. If the table is
        // missing from the 'dbo' schema, all five flags come back false.
        return new EsquemaCfd(
            columnas.Contains("UsoCFDI"),
            columnas.Contains("ReceptorUsoCFDI"),
            columnas.Contains("RegimenFiscalReceptor"),
            columnas.Contains("DomicilioFiscalReceptor"),
            columnas.Contains("Exportacion"));
    }

    /// <summary>
    /// Id interno de la moneda a partir de su código.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="codigo">Código de la moneda.</param>
    public static Task<long?> MonedaPorCodigoAsync(IDbConnection db, IDbTransaction? tx, string codigo) =>
        db.QueryFirstOrDefaultAsync<long?>(
            "SELECT moneda_id FROM monedas WHERE currency = @code",
            new { code = codigo }, tx);

    /// <summary>
    /// Describes a partial header edit, where null means leave the column unchanged.
    /// ActualizarCabeceraAsync also treats zero or negative ids and a zero TipoCambio as no change,
    /// so these fields cannot reset a column to zero or NULL. Titulo is the exception: only null
    /// skips it, and an empty string is written.
    /// </summary>
    public sealed record CabeceraCambios(DateTime? Fecha, string? Titulo, long? ClienteId, long? VendedorId, long? AlmacenId, long? CondicionPagoId, long? MonedaId, decimal? TipoCambio);

    /// <summary>
    /// Actualiza solo los campos de cabecera que el cliente mando.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="c">Cambios de cabecera del documento.</param>
    public static Task<int> ActualizarCabeceraAsync(IDbConnection db, IDbTransaction? tx, long documentId, CabeceraCambios c)
    {
        // The SET fragments and the parameter bag are filled together. Every fragment added here
        // references a parameter that is added to p in the same step.
        var sets = new List<string>();
        var p = new DynamicParameters();
        // The document id is always bound because the WHERE clause needs it even when only one
        // field changes.
        p.Add("documentId", documentId);

        // The date is not range-checked. Any non-null value is written as given.
        if (c.Fecha is { } fecha) { sets.Add("fecha = @fecha"); p.Add("fecha", fecha); }
        // Only null skips the title. An empty or blank string is written and replaces the stored
        // title.
        if (c.Titulo is not null) { sets.Add("titulo = @titulo"); p.Add("titulo", c.Titulo); }
        // Client, vendor, warehouse, payment-condition and currency ids follow the same rule: only
        // positive values are written. A value of 0 or less is ignored, so these columns can never
        // be cleared through this method.
        if (c.ClienteId is { } clienteId && clienteId > 0) { sets.Add("client_id = @clienteId"); p.Add("clienteId", clienteId); }
        if (c.VendedorId is { } vendedorId && vendedorId > 0) { sets.Add("vendorId = @vendedorId"); p.Add("vendedorId", vendedorId); }
        if (c.AlmacenId is { } almacenId && almacenId > 0) { sets.Add("almacenId = @almacenId"); p.Add("almacenId", almacenId); }
        if (c.CondicionPagoId is { } condicionPagoId && condicionPagoId > 0) { sets.Add("condicion_pago_id = @condicionPagoId"); p.Add("condicionPagoId", condicionPagoId); }
        if (c.MonedaId is { } monedaId && monedaId > 0) { sets.Add("moneda_id = @monedaId"); p.Add("monedaId", monedaId); }
        // A single parameter feeds two columns, so exchange_rate and tipo_cambio always receive
        // the same value. For example, 17.25 adds "exchange_rate = @tipoCambio, tipo_cambio =
        // @tipoCambio". A value of exactly 0 is skipped, while a negative value is written.
        if (c.TipoCambio is { } tipoCambio && tipoCambio != 0m) { sets.Add("exchange_rate = @tipoCambio"); sets.Add("tipo_cambio = @tipoCambio"); p.Add("tipoCambio", tipoCambio); }

        // With nothing to set, the method returns a completed task of 0 and never contacts the
        // database, because an UPDATE with an empty SET list would be invalid SQL. Callers
        // therefore get 0 both here and when the document id matches no row.
        if (sets.Count == 0) return Task.FromResult(0);

        // Only the fixed column fragments built above are joined into the SQL, and all values
        // travel as parameters. For example, changing the title and currency gives "UPDATE
        // documents SET titulo = @titulo, moneda_id = @monedaId WHERE document_id = @documentId".
        var sql = "UPDATE documents SET " + string.Join(", ", sets) + " WHERE document_id = @documentId";
        // The result is the affected-row count from ExecuteAsync, inside the caller's transaction
        // when tx is given.
        return db.ExecuteAsync(sql, p, tx);
    }

    /// <summary>
    /// ¿Existe ya la fila CFD asociada al documento?
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> CfdFilasAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM cfd_documents WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Datos fiscales del cliente del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<object?> DatosFiscalesClienteAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<object?>(
            "SELECT c.RFC AS Rfc FROM clients c INNER JOIN documents d ON d.client_id = c.client_id " +
            "WHERE d.document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Inserta la fila CFD; las columnas opcionales se agregan solo si
    /// existen en la tabla.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="esq">Esquema CFD al que se ajusta el payload.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="rfc">RFC.</param>
    /// <param name="metodoPago">Método de pago fiscal.</param>
    /// <param name="formaPago">Forma de pago fiscal.</param>
    /// <param name="usoCfdi">Uso fiscal CFDI.</param>
    /// <param name="regimen">Régimen fiscal.</param>
    /// <param name="exportacion">Clave de exportación.</param>
    public static Task<int> InsertarCfdAsync(IDbConnection db, IDbTransaction? tx, EsquemaCfd esq,
        long documentId, string rfc, string metodoPago, string formaPago,
        string? usoCfdi, string? regimen, string? exportacion)
    {
        // This list and the one that follows run in parallel, and the column at each index
        // receives the value at the same index. Any column appended later must add its value at
        // the same position.
        var columnas = new List<string>
        {
            "document_id", "Tax_Number_Or_EImpo_Type", "Pay_Method", "Way_To_Pay",
            "Cfdi_Version", "Tax_Regime_And_Tax_Code", "Tax_Regime",
        };
        // The first four entries are bound parameters. The last three are SQL literals written
        // as-is into Cfdi_Version, Tax_Regime_And_Tax_Code and Tax_Regime, so those columns always
        // receive these fixed values on insert.
        var parametros = new List<string>
        {
            "@documentId", "@rfc", "@metodoPago", "@formaPago",
            "'4.0'", "'NA'", "'0000'",
        };
        // The parameter bag only holds names the SQL references. Optional parameters are added
        // further down, only when their column is included.
        var extra = new DynamicParameters();
        extra.Add("documentId", documentId);
        extra.Add("rfc", rfc);
        extra.Add("metodoPago", metodoPago);
        extra.Add("formaPago", formaPago);

        // When both use-of-CFDI columns exist, ReceptorUsoCFDI wins and UsoCFDI is left out, so
        // the value is stored only once. A null usoCfdi is still inserted, as NULL.
        if (esq.ReceptorUsoCFDI)
        {
            columnas.Add("ReceptorUsoCFDI");
            parametros.Add("@usoCfdi");
            extra.Add("usoCfdi", usoCfdi);
        }
        else if (esq.UsoCFDI)
        {
            columnas.Add("UsoCFDI");
            parametros.Add("@usoCfdi");
            extra.Add("usoCfdi", usoCfdi);
        }
        // The regimen is added only when its column exists and the value is not null, empty or
        // whitespace. Otherwise the column is left out of the INSERT and receives whatever default
        // the table defines.
        if (esq.RegimenFiscalReceptor && !string.IsNullOrWhiteSpace(regimen))
        {
            columnas.Add("RegimenFiscalReceptor");
            parametros.Add("@regimen");
            extra.Add("regimen", regimen);
        }
        // Exportacion is included whenever the column exists, even when the value is null, in
        // which case NULL is inserted.
        if (esq.Exportacion)
        {
            columnas.Add("Exportacion");
            parametros.Add("@exportacion");
            extra.Add("exportacion", exportacion);
        }

        // Example: if only ReceptorUsoCFDI and Exportacion exist and regimen is blank, the
        // statement names nine columns, with @usoCfdi and @exportacion after the seven fixed
        // entries. There is no existence check, and CfdFilasAsync is the method that reports
        // whether a row is already present.
        var sql = $"INSERT INTO cfd_documents ({string.Join(", ", columnas)}) VALUES ({string.Join(", ", parametros)})";
        return db.ExecuteAsync(sql, extra, tx);
    }

    /// <summary>
    /// Actualiza la fila CFD con los campos recibidos, limitado a las
    /// columnas opcionales detectadas.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="esq">Esquema CFD al que se ajusta el payload.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="metodoPago">Método de pago fiscal.</param>
    /// <param name="formaPago">Forma de pago fiscal.</param>
    /// <param name="usoCfdi">Uso fiscal CFDI.</param>
    /// <param name="regimen">Régimen fiscal.</param>
    /// <param name="exportacion">Clave de exportación.</param>
    public static Task<int> ActualizarCfdAsync(IDbConnection db, IDbTransaction? tx, EsquemaCfd esq,
        long documentId, string? metodoPago, string? formaPago, string? usoCfdi, string? regimen, string? exportacion)
    {
        // As in the header update, each SET fragment is paired with its own parameter. The WHERE
        // clause always uses the document id.
        var sets = new List<string>();
        var p = new DynamicParameters();
        p.Add("documentId", documentId);

        // A null payment method or payment form leaves the stored value unchanged. An empty string
        // is written as given.
        if (metodoPago is not null) { sets.Add("Pay_Method = @metodoPago"); p.Add("metodoPago", metodoPago); }
        if (formaPago is not null) { sets.Add("Way_To_Pay = @formaPago"); p.Add("formaPago", formaPago); }
        // A use-of-CFDI value goes into ReceptorUsoCFDI when that column exists, and into UsoCFDI
        // otherwise. If neither column exists, the value is dropped without any error.
        if (usoCfdi is not null)
        {
            if (esq.ReceptorUsoCFDI) { sets.Add("ReceptorUsoCFDI = @usoCfdi"); p.Add("usoCfdi", usoCfdi); }
            else if (esq.UsoCFDI) { sets.Add("UsoCFDI = @usoCfdi"); p.Add("usoCfdi", usoCfdi); }
        }
        // Unlike InsertarCfdAsync, a blank but non-null regimen is written here. Only null or a
        // missing column skips it.
        if (regimen is not null)
        {
            if (esq.RegimenFiscalReceptor) { sets.Add("RegimenFiscalReceptor = @regimen"); p.Add("regimen", regimen); }
        }
        // Exportacion is written only when it is non-null and the column exists. Otherwise it is
        // dropped without any error.
        if (exportacion is not null)
        {
            if (esq.Exportacion) { sets.Add("Exportacion = @exportacion"); p.Add("exportacion", exportacion); }
        }

        // When every input is null or has no matching column, the method returns 0 without running
        // SQL. Callers cannot tell this apart from an update that matched no row.
        if (sets.Count == 0) return Task.FromResult(0);

        // Only fixed column fragments are concatenated into the SQL, and all values are bound. The
        // statement affects every cfd_documents row that carries this document id.
        var sql = "UPDATE cfd_documents SET " + string.Join(", ", sets) + " WHERE document_id = @documentId";
        return db.ExecuteAsync(sql, p, tx);
    }

    /// <summary>
    /// Si el RFC vino vacio, copia el del cliente a la fila CFD.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> CompletarRfcVacioAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(
            @"UPDATE cfd_documents SET Tax_Number_Or_EImpo_Type =
                COALESCE(NULLIF(LTRIM(RTRIM(Tax_Number_Or_EImpo_Type)), ''),
                         (SELECT c.RFC FROM clients c INNER JOIN documents d
                                       ON d.client_id = c.client_id
                          WHERE d.document_id = @id))
              WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Régimen guardado en <c>documents_sat</c>.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<string?> RegimenGuardadoAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT regimen_fiscal FROM documents_sat WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Régimen y datos fiscales del cliente del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<object?> RegimenClienteAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<object?>(
            "SELECT cli.RegimenFiscalReceptor AS RegimenFiscalReceptor, cli.RFC AS Rfc, cli.Name AS Alias " +
            "FROM clients cli INNER JOIN documents d ON d.client_id = cli.client_id " +
            "WHERE d.document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// ¿Existe ya la fila SAT asociada al documento?
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> CfdiSatFilasAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM documents_sat WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>Inserta un documento de SAT.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="regimen">Régimen fiscal.</param>
    public static Task<int> InsertarRegimenSatAsync(IDbConnection db, IDbTransaction? tx, long documentId, string regimen)
    {
        // Both values are bound as parameters. The insert does not check whether a row already
        // exists, and the count from CfdiSatFilasAsync is what separates this path from
        // ActualizarRegimenSatAsync.
        var p = new DynamicParameters();
        p.Add("documentId", documentId);
        p.Add("regimen", regimen);
        // Returns the affected-row count, which is 1 for a successful insert.
        return db.ExecuteAsync(
            "INSERT INTO documents_sat (document_id, regimen_fiscal) VALUES (@documentId, @regimen)",
            p, tx);
    }

    /// <summary>Actualiza el documento de SAT.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="regimen">Régimen fiscal.</param>
    public static Task<int> ActualizarRegimenSatAsync(IDbConnection db, IDbTransaction? tx, long documentId, string regimen) =>
        db.ExecuteAsync(
            "UPDATE documents_sat SET regimen_fiscal = @reg WHERE document_id = @id",
            new { id = documentId, reg = regimen }, tx);

    /// <summary>
    /// Completa el domicilio fiscal del emisor si está en blanco.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> CompletarEmisorAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(@"
UPDATE d
SET
	d.CfdFiscalAddress = COALESCE(NULLIF(LTRIM(RTRIM(d.CfdFiscalAddress)), ''),
		(SELECT TOP 1 Add2Address FROM warehouses e WHERE d.WarehouseID = e.AddressID))
FROM documents_sat d WHERE d.document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Actualiza la moneda de las partidas según el documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="monedaId">Id de la moneda.</param>
    public static Task<int> MonedaPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId, long monedaId) =>
        db.ExecuteAsync(
            "UPDATE documents_details SET moneda_id = @cur WHERE document_id = @id AND isApted = 1",
            new { cur = monedaId, id = documentId }, tx);

    /// <summary>Borrado de las partidas SAT del documento.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> BorrarPartidasSatAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(
            "DELETE FROM documents_details_sat WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Borra las filas hijas de las partidas del documento; los errores de
    /// cada tabla se ignoran.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static async Task BorrarHijasDePartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId)
    {
        // The three table names are fixed literals, and their rows are keyed by document_id. This
        // clears the tax, withholding and discount rows for every line of the document in a single
        // pass.
        foreach (var tabla in new[] { "impuestos_detalle", "retenciones_detalle", "documents_details_discounts" })
        {
            // Each DELETE runs in its own try block, so an exception from one table, such as a
            // table that is not present, does not stop the other two. Any exception is discarded,
            // and the method completes without reporting which deletes failed.
            try { await db.ExecuteAsync("DELETE FROM " + tabla + " WHERE document_id = @id", new { id = documentId }, tx); } catch { }
        }
    }

    /// <summary>Borrado del detalle de impuestos del documento.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> BorrarDetalleImpuestosAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(
            "DELETE FROM impuestos_detalle WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Tipos de impuesto con retención usados en las partidas del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<IEnumerable<(long DocumentId, int TaxTypeId)>> TiposConRetencionAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryAsync<(long DocumentId, int TaxTypeId)>(
            "SELECT DISTINCT d.product_id, d.tax_type_id FROM documents_details d INNER JOIN tax_types t ON t.tax_type_id = d.tax_type_id WHERE d.document_id = @id AND t.tax_types_is_withholding = 1",
            new { id = documentId }, tx);

    /// <summary>
    /// Borra las partidas de un documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> BorrarPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(
            "DELETE FROM documents_details WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>Moneda del documento.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<long?> MonedaDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<long?>(
            "SELECT moneda_id FROM documents WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Id del producto por su clave.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="clave">Clave.</param>
    public static Task<long?> ProductoPorClaveAsync(IDbConnection db, IDbTransaction? tx, string clave) =>
        db.QueryFirstOrDefaultAsync<long?>(
            "SELECT producto_id FROM productos WHERE clave = @k",
            new { k = clave }, tx);

    /// <summary>
    /// Datos de impuesto del producto.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="productId">Id del producto.</param>
    public static Task<object?> ImpuestoProductoAsync(IDbConnection db, IDbTransaction? tx, long productId) =>
        db.QueryFirstOrDefaultAsync<object?>(
            "SELECT tipo_id AS TipoImpuestoId, componentes_impimpuesto AS ComponenteImpuesto FROM productos WHERE producto_id = @pid",
            new { pid = productId }, tx);

    /// <summary>
    /// Tasa de un tipo de impuesto.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="taxTypeId">Clave del tipo de impuesto (tipos_impuestos).</param>
    public static Task<decimal?> TasaDelTipoAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId) =>
        db.QueryFirstOrDefaultAsync<decimal?>(
            "SELECT TOP 1 tax_perc_item FROM taxitems WHERE tax_type_id = @tt ORDER BY CAST(IsIVATransferred AS bit) DESC",
            new { tt = taxTypeId }, tx);

    /// <summary>
    /// Tasa de IVA trasladado de un tipo de impuesto.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="taxTypeId">Clave del tipo de impuesto (tipos_impuestos).</param>
    public static Task<decimal?> TasaIvaTrasladadoAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId) =>
        db.QueryFirstOrDefaultAsync<decimal?>(
            "SELECT TOP 1 tax_perc_item FROM taxitems WHERE tax_type_id = @tt ORDER BY IsIVATransferred DESC, tax_perc_item DESC",
            new { tt = taxTypeId }, tx);

    /// <summary>
    /// Retenciones de un tipo de impuesto.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="taxTypeId">Clave del tipo de impuesto (tipos_impuestos).</param>
    public static Task<IEnumerable<(long DocumentId, int TaxTypeId, string TaxName, decimal TaxPerc)>> RetencionesDelTipoAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId) =>
        db.QueryAsync<(long DocumentId, int TaxTypeId, string TaxName, decimal TaxPerc)>(
            "SELECT DISTINCT CONVERT(bigint, taxitem_id), tax_type_id, tax_name, tax_perc_item FROM taxitems WHERE tax_type_id = @tt AND tax_kind_component IN ('isr', 'iva')",
            new { tt = taxTypeId }, tx);

    /// <summary>
    /// Componentes de impuesto del catálogo.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    public static Task<IEnumerable<(int TaxTypeId, long MonedaId, int TaxWithholding, int TaxKind, decimal Rate, string? TaxName)>> ComponentesImpuestoAsync(IDbConnection db, IDbTransaction? tx) =>
        db.QueryAsync<(int TaxTypeId, long MonedaId, int TaxWithholding, int TaxKind, decimal Rate, string? TaxName)>(
            "SELECT DISTINCT moneda_id FROM taxitems WHERE tax_kind_component IN ('isr', 'iva') AND tax_type_id IN (SELECT tipo_id FROM productos_impuestos) UNION SELECT DISTINCT barco_id FROM taxitems WHERE tax_kind_component IN ('isr', 'iva') AND NOT EXISTS (SELECT 1 FROM productos_composicion p WHERE p.tax_type_id = t.tipo_id)",
            transaction: tx);

    // ─── Partida ───

    public sealed record PartidaFila(long DocumentId, long ProductId, string Descripcion, string Clave, decimal Cantidad, decimal Precio, decimal Total, int Linea, decimal TaxPerc, int TaxTypeId, long MonedaId, string ObjetoImpuesto, string ClaveUnidad, string Unidad, decimal DescuentoPerc, string Comentario);

    /// <summary>
    /// Inserta una partida y devuelve su id.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="f">Fila de partida a insertar.</param>
    public static Task<long> InsertarPartidaAsync(IDbConnection db, IDbTransaction? tx, PartidaFila f) =>
        db.ExecuteScalarAsync<long>(
            "INSERT INTO documents_details (document_id, product_id, clienteDescripcion, clave, cantidad, documents_details_price, total, documents_details_lin, documentsdetails_fbImpuesto, tipo_impuesto_id, moneda_id, producto_sat, documentsdetails_claveunidadproductomin, products_measure, documents_details_porcent_desc, doc_comment) OUTPUT INSERTED.item_id VALUES (@id, @prodId, @desc, @clave, @qty, @price, @total, @line, @taxPerc, @taxTypeId, @cur, @objImp, @claveUnidad, @unidad, @descuentoPerc, @comentario)",
            new
            {
                id = f.DocumentId,
                prodId = f.ProductId,
                desc = f.Descripcion,
                clave = f.Clave,
                qty = f.Cantidad,
                price = f.Precio,
                total = f.Total,
                line = f.Linea,
                taxPerc = f.TaxPerc,
                taxTypeId = f.TaxTypeId,
                cur = f.MonedaId,
                objImp = f.ObjetoImpuesto,
                claveUnidad = f.ClaveUnidad,
                unidad = f.Unidad,
                descuentoPerc = f.DescuentoPerc,
                comentario = f.Comentario,
            }, tx);

    /// <summary>Inserta un descuento.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="itemId">Id del item.</param>
    /// <param name="perc">Porcentaje.</param>
    /// <param name="importe">Importe.</param>
    public static Task<int> InsertarDescuentoAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, decimal perc, decimal importe) =>
        db.ExecuteAsync(
            "INSERT INTO documents_details_discounts (document_id, item_id, dtoPerc, dtoImporte) VALUES (@docId, @itemId, @perc, @amount)",
            new { docId = documentId, itemId, perc, amount = importe }, tx);

    /// <summary>
    /// One SAT row per invoice line. ItemId must be the id returned by InsertarPartidaAsync for
    /// that line. GuardarPartidaSatAsync binds these fields to documents_details_sat and also
    /// writes the constant 'fe' into cascade_sat_tax_type.
    /// </summary>
    public sealed record PartidaSatFila(long ItemId, decimal Cantidad, string Unidad, string Clave, string Descripcion, decimal Precio, decimal Importe, decimal IvaPerc, decimal IepsPerc, long ProductId, string ClaveProdServ, string ClaveUnidad, decimal Descuento, string ObjetoImpuesto);

    /// <summary>Guarda el documento de SAT de la partida.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="s">Fila SAT de la partida.</param>
    public static Task<int> GuardarPartidaSatAsync(IDbConnection db, IDbTransaction? tx, PartidaSatFila s) =>
        db.ExecuteAsync(
            "INSERT INTO documents_details_sat (item_id, cantidad, unidad, clave, clave_local, precio_unitario, importe, tasa_iva_local, tasa_ieps_local, product_id, product_sat_id, clave_unidad_sat, porc_descto, obj_imp, cascade_sat_tax_type) VALUES (@itemId, @qty, @unidad, @clave, @desc, @price, @importe, @ivaPerc, @iepsPerc, @prodId, @claveProdServ, @claveUnidad, @descuento, @objImp, 'fe')",
            new
            {
                itemId = s.ItemId,
                qty = s.Cantidad,
                unidad = s.Unidad,
                clave = s.Clave,
                desc = s.Descripcion,
                price = s.Precio,
                importe = s.Importe,
                ivaPerc = s.IvaPerc,
                iepsPerc = s.IepsPerc,
                prodId = s.ProductId,
                claveProdServ = s.ClaveProdServ,
                claveUnidad = s.ClaveUnidad,
                descuento = s.Descuento,
                objImp = s.ObjetoImpuesto,
            }, tx);

    /// <summary>
    /// Id del taxItem que corresponde a una tasa.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="pct">% a usar.</param>
    public static Task<long?> TaxItemPorTasaAsync(IDbConnection db, IDbTransaction? tx, decimal pct) =>
        db.QueryFirstOrDefaultAsync<long?>(
            "SELECT TOP 1 CONVERT(bigint, taxitem_id) FROM taxitems WHERE tax_type_id = 2 AND CONVERT(decimal(10,6), tax_perc_item) = CONVERT(decimal(10,6), @pct)",
            new { pct }, tx);

    /// <summary>
    /// Guarda el documento de impuesto.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="itemId">Id del item.</param>
    /// <param name="taxTypeId">Clave del tipo de impuesto (tipos_impuestos).</param>
    /// <param name="taxItemId">Id de la partida del impuesto.</param>
    /// <param name="importe">Importe.</param>
    /// <param name="taxName">Nombre del impuesto.</param>
    /// <param name="taxTypeName">Nombre del tipo de impuesto.</param>
    /// <param name="taxBase">Base del impuesto.</param>
    /// <param name="taxPerc">Porcentaje del impuesto.</param>
    public static Task<int> InsertarImpuestoAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, int taxTypeId, long taxItemId, decimal importe, string taxName, string taxTypeName, decimal taxBase, decimal taxPerc) =>
        db.ExecuteAsync(
            "INSERT INTO impuestos_detalle (document_id, documents_details_item_id, tax_type_id, tax_item_id, importe, impuesto, tipoimpuesto, base, porc) VALUES (@docId, @itemId, @taxTypeId, @taxItemId, @amount, @taxName, @taxTypeName, @taxBase, @taxPerc)",
            new { docId = documentId, itemId, taxTypeId, taxItemId, amount = importe, taxName, taxTypeName, taxBase, taxPerc }, tx);

    /// <summary>Guarda el documento de retención.</summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="itemId">Id del item.</param>
    /// <param name="taxTypeId">Clave del tipo de impuesto (tipos_impuestos).</param>
    /// <param name="taxItemId">Id de la partida del impuesto.</param>
    /// <param name="importe">Importe.</param>
    /// <param name="taxName">Nombre del impuesto.</param>
    /// <param name="taxTypeName">Nombre del tipo de impuesto.</param>
    /// <param name="taxBase">Base del impuesto.</param>
    /// <param name="taxPerc">Porcentaje del impuesto.</param>
    public static Task<int> InsertarRetencionAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, int taxTypeId, long taxItemId, decimal importe, string taxName, string taxTypeName, decimal taxBase, decimal taxPerc) =>
        db.ExecuteAsync(
            "INSERT INTO retenciones_detalle (document_id, documents_details_item_id, tax_type_id, tax_item_id, importe, impuesto, tipoimpuesto, base, porc) VALUES (@docId, @itemId, @taxTypeId, @taxItemId, @amount, @taxName, @taxTypeName, @taxBase, @taxPerc)",
            new { docId = documentId, itemId, taxTypeId, taxItemId, amount = importe, taxName, taxTypeName, taxBase, taxPerc }, tx);

    /// <summary>
    /// Acumula la retencion en los campos de la fila SAT de la partida
    /// segun el componente (ISR o IVA).
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="itemId">Id del item.</param>
    /// <param name="esIsr">Indica si la retención a acumular es del ISR.</param>
    /// <param name="pct">% a usar.</param>
    /// <param name="importe">Importe.</param>
    public static Task<int> AcumularRetencionSatAsync(IDbConnection db, IDbTransaction? tx, long itemId, bool esIsr, decimal pct, decimal importe)
    {
        // The column pair is chosen only by the boolean, so the SQL is built from two fixed name
        // pairs and never from caller text.
        string pctCol = esIsr ? "withholding_isr_perc" : "withholding_iva_perc";
        // Amount columns pair with the percentage columns above: ISR goes to withholding_isr_perc
        // and withholding_isr, and anything else goes to withholding_iva_perc and withholding_iva.
        string impCol = esIsr ? "withholding_isr"      : "withholding_iva";
        // The percentage is overwritten, but the amount is added to the stored value, with ISNULL
        // treating an empty value as 0. For example, two ISR withholdings of 10.00 and 5.00 at 10
        // percent leave withholding_isr = 15.00 and withholding_isr_perc = 10. If
        // GuardarPartidaSatAsync has not yet written the item's SAT row, the IF EXISTS guard skips
        // the update and nothing is stored.
        return db.ExecuteAsync(
            $"IF EXISTS (SELECT 1 FROM documents_details_sat WHERE item_id = @itemId) " +
            $"UPDATE documents_details_sat SET {pctCol} = @p, {impCol} = ISNULL({impCol}, 0) + @m WHERE item_id = @itemId",
            new { p = pct, m = importe, itemId }, tx);
    }

    /// <summary>
    /// Suma de los pagos vigentes del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<decimal?> PagosVigentesAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteScalarAsync<decimal?>(
            "SELECT SUM(p.pay_amount) FROM payments p WHERE p.document_id = @id AND (p.PayReversed = 0 OR p.PayReversed IS NULL)",
            new { id = documentId }, tx);

    /// <summary>
    /// Carries every column that ActualizarTotalesAsync writes in one UPDATE. All seven fields are
    /// always written, so the caller must fill each one, and any field left at its default stores 0
    /// or null. TotalLetra goes to Letra and Retenciones goes to withholdings.
    /// </summary>
    public sealed record Totales(decimal SubTotal, decimal Impuestos, decimal Descuento, decimal Total, decimal Saldo, string TotalLetra, decimal Retenciones);

    /// <summary>
    /// Actualiza los totales y el saldo de un documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    /// <param name="t">Totales del documento.</param>
    public static Task<int> ActualizarTotalesAsync(IDbConnection db, IDbTransaction? tx, long documentId, Totales t) =>
        db.ExecuteAsync(
            "UPDATE documents SET documents_subtotal = @sub, documentsImpuesto = @tax, documents_dto = @disc, total = @tot, Saldo = @bal, Letra = @letras, withholdings = @ret WHERE document_id = @id",
            new
            {
                id = documentId,
                sub = t.SubTotal,
                tax = t.Impuestos,
                disc = t.Descuento,
                tot = t.Total,
                bal = t.Saldo,
                letras = t.TotalLetra,
                ret = t.Retenciones,
            }, tx);

    /// <summary>
    /// Borra el resumen de impuestos del documento.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<int> BorrarResumenImpuestosAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(
            "DELETE FROM summaries_impuestos_details WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Traslados del documento por tasa.
    /// </summary>
    /// <param name="db">Conexión a la base de datos.</param>
    /// <param name="tx">Transacción envolvente, o <c>null</c>.</param>
    /// <param name="documentId">Id del documento.</param>
    public static Task<IEnumerable<(decimal PorcTasa, decimal BaseAcumulada, string? TaxName)>>
        TrasladosPorTasaAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryAsync<(decimal PorcTasa, decimal BaseAcumulada, string? TaxName)>(
            @"SELECT b.porc                            AS PorcTasa,
                b.base                             AS BaseAcumulada,
                ti.tax_name                        AS TaxName
              FROM impuestos_detalle b
              INNER JOIN taxitems        ti ON ti.taxitem_id = b.tax_item_id
              WHERE b.document_id = @id
              ORDER BY base DESC, porc DESC",
            new { id = documentId }, tx);

    /// <summary>
    /// Inserta el resumen de impuestos: tres renglones de traslado y el total federal.
    /// </summary>
    public static Task<int> InsertarResumenImpuestosAsync(IDbConnection db, IDbTransaction? tx,
        long documentId, IReadOnlyList<(string Name, decimal Perc)> renglones, decimal totalFederal)
    {
        // The count is checked before any parameter is built or any SQL is sent. Any count other
        // than three throws ArgumentException, and nothing reaches the database.
        if (renglones.Count != 3)
            throw new ArgumentException(
                "InsertarResumenImpuestosAsync espera exactamente 3 renglones de traslado.", nameof(renglones));
        // The parameters are named nm0 to nm2 and pc0 to pc2 by index, matching the placeholders
        // in the VALUES list. Renglones[0] fills the first row, and so on.
        var p = new DynamicParameters();
        p.Add("documentId", documentId);
        // The loop bound is fixed at 3 rather than taken from renglones.Count, which is safe only
        // because of the check above.
        for (int i = 0; i < 3; i++)
        {
            p.Add($"nm{i}", renglones[i].Name);
            p.Add($"pc{i}", renglones[i].Perc);
        }
        // The federal total is bound separately because it fills the fourth row.
        p.Add("totalFederal", totalFederal);
        // A single statement inserts four rows: three rows with si_iva 'S', each carrying a name
        // and a percentage, then one row with si_iva 'SR', a NULL name and the federal total in
        // taximpuesto_porc. Existing rows for the document are not removed, so calling this twice
        // without BorrarResumenImpuestosAsync in between leaves duplicate rows.
        return db.ExecuteAsync(
            @"INSERT INTO summaries_impuestos_details (document_id, si_iva, taximpuesto, taximpuesto_porc)
              VALUES (@documentId, 'S', @nm0, @pc0),
                     (@documentId, 'S', @nm1, @pc1),
                     (@documentId, 'S', @nm2, @pc2),
                     (@documentId, 'SR', NULL, @totalFederal)",
            p, tx);
    }
}
