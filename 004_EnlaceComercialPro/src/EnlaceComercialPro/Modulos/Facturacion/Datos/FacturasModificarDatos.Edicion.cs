/*
 * The members that SynoBex FacturasEdicionServicio (the invoice edit of POST editar) calls, under
 * the names that service uses, joined to the members of this class and of FacturasEdicionReglas that
 * do the same work under other names. Reads the class has no member for are written over the tables
 * its own statements use (cfd_documents, documents, clients, productos, summaries_impuestos_details,
 * DoctRow with the columns the service checks first). The edit-control read (lock, document type,
 * applied payment) and the ItemCFDiSAT delete name columns that are not in the source:
 * FacturasEdicionSql is a compile-only stand-in (every member ""), so those two do not run here.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services;
using SynoBex.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static partial class FacturasModificarDatos
{
    /// <summary>
    /// A public const is copied into each calling assembly at compile time, so code elsewhere that
    /// reads TipoDocumentoFactura keeps the old value until it is rebuilt.
    /// </summary>
    public const long TipoDocumentoFactura = 0;

    /// <summary>
    /// The EsquemaCfd returned here is the value that InsertarDocumentoCfdAsync and
    /// ActualizarDocumentoCfdAsync take as esq, so it has to be obtained before either write.
    /// </summary>
    public static Task<EsquemaCfd> VerificarEsquemaCfdDocAsync(IDbConnection db, IDbTransaction? tx) => EsquemaCfdAsync(db, tx);

    public static Task<bool> ExisteTablaAsync(IDbConnection db, IDbTransaction? tx, string tabla) => TablaExisteAsync(db, tx, tabla);

    public static Task<HashSet<string>> ObtenerColumnasAsync(IDbConnection db, IDbTransaction? tx, string tabla) => ColumnasAsync(db, tx, tabla);

    // -1 when the document does not exist.
    public static async Task<int> ObtenerEstatusDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId)
        => await TipoDocumentoAsync(db, tx, documentId) is null ? -1 : 0;

    /// <summary>
    /// There is no ORDER BY, so if a document has more than one cfd_documents row, the row returned
    /// is whichever one the server yields first. With no row, the result is null.
    /// </summary>
    public static Task<dynamic?> ObtenerDocumentoCfdAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(
            "SELECT uuid AS UUID, status AS Estatus FROM cfd_documents WHERE document_id = @id",
            new { id = documentId }, tx);

    public static Task<dynamic?> ObtenerControlEdicionAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(FacturasEdicionSql.ControlEdicion, new { id = documentId }, tx);

    /// <summary>
    /// The input is a long client id, but the result type is int?. The value is whatever
    /// ClienteExisteAsync returns for that id.
    /// </summary>
    public static Task<int?> ObtenerClienteIdAsync(IDbConnection db, IDbTransaction? tx, long clienteId) => ClienteExisteAsync(db, tx, clienteId);

    /// <summary>
    /// The long? result has to be unwrapped before it reaches ActualizarMonedaPartidasAsync, whose
    /// monedaId is a plain long.
    /// </summary>
    public static Task<long?> ObtenerMonedaIdPorCodigoAsync(IDbConnection db, IDbTransaction? tx, string codigo) => MonedaPorCodigoAsync(db, tx, codigo);

    /// <summary>
    /// This returns a count rather than a flag, so zero, one and several rows stay distinguishable
    /// to the caller.
    /// </summary>
    public static Task<int> ContarDocumentoCfdAsync(IDbConnection db, IDbTransaction? tx, long documentId) => CfdFilasAsync(db, tx, documentId);

    /// <summary>
    /// The inner join drops the row when the document has no matching client, so null means either
    /// no document or no client. The column comes back under the alias RFC.
    /// </summary>
    public static Task<dynamic?> ObtenerDatosReceptorAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(
            "SELECT c.RFC AS RFC FROM clients c INNER JOIN documents d ON d.client_id = c.client_id WHERE d.document_id = @id",
            new { id = documentId }, tx);

    public static bool EsRfcPublicoGeneral(string rfc) => FacturasEdicionReglas.EsRfcGenerico(rfc);

    /// <summary>
    /// Here rfc, metodoPago and formaPago are non-nullable, while usoCfdi, regimen and exportacion
    /// may be null. All of them are forwarded unchanged to InsertarCfdAsync.
    /// </summary>
    public static Task<int> InsertarDocumentoCfdAsync(IDbConnection db, IDbTransaction? tx, EsquemaCfd esq,
        long documentId, string rfc, string metodoPago, string formaPago, string? usoCfdi, string? regimen, string? exportacion)
        => InsertarCfdAsync(db, tx, esq, documentId, rfc, metodoPago, formaPago, usoCfdi, regimen, exportacion);

    /// <summary>
    /// Unlike the insert, every value here is nullable and there is no rfc parameter. An RFC left
    /// empty on the row can be filled by SincronizarReceptorDocumentoAsync.
    /// </summary>
    public static Task<int> ActualizarDocumentoCfdAsync(IDbConnection db, IDbTransaction? tx, EsquemaCfd esq,
        long documentId, string? metodoPago, string? formaPago, string? usoCfdi, string? regimen, string? exportacion)
        => ActualizarCfdAsync(db, tx, esq, documentId, metodoPago, formaPago, usoCfdi, regimen, exportacion);

    // The RFC left empty on the CFD row is taken from the document's client.
    public static Task<int> SincronizarReceptorDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId)
        => CompletarRfcVacioAsync(db, tx, documentId);

    // The SAT row of the document takes the client's regime (inserted or updated); nothing is
    // written when the client has none.
    public static async Task SincronizarRegimenDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId)
    {
        // This is null when RegimenClienteAsync finds no row, and the next line absorbs that case.
        dynamic? cliente = await RegimenClienteAsync(db, tx, documentId);
        // The null-conditional read plus ?? turns a missing row or a null column into an empty
        // string, and Trim strips the padding. For example, ' X1 ' becomes 'X1' and '   ' becomes
        // empty.
        string regimen = ((string?)cliente?.RegimenFiscalReceptor ?? "").Trim();
        // If the regime is empty after trimming, nothing is written, so an existing SAT row keeps
        // its previous regime.
        if (regimen.Length == 0) return;
        // A count of zero inserts a row; any other count, one or more, takes the update path.
        if (await CfdiSatFilasAsync(db, tx, documentId) == 0)
            await InsertarRegimenSatAsync(db, tx, documentId, regimen);
        else
            await ActualizarRegimenSatAsync(db, tx, documentId, regimen);
    }

    public static Task<int> ActualizarMonedaPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId, long monedaId)
        => MonedaPartidasAsync(db, tx, documentId, monedaId);

    public static Task<int> EliminarItemsCfdiSatAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteAsync(FacturasEdicionSql.EliminarItemsCfdiSat, new { id = documentId }, tx);

    /// <summary>
    /// Unlike the neighbouring deletes, this returns a bare Task, so no row count reaches the
    /// caller.
    /// </summary>
    public static Task EliminarImpuestosPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId) => BorrarHijasDePartidasAsync(db, tx, documentId);

    public static Task<int> EliminarPartidasSatAsync(IDbConnection db, IDbTransaction? tx, long documentId) => BorrarPartidasSatAsync(db, tx, documentId);

    public static Task<IEnumerable<(long DocumentId, int TaxTypeId)>> CatalogosRetencionPorProductoAsync(IDbConnection db, IDbTransaction? tx, long documentId)
        => TiposConRetencionAsync(db, tx, documentId);

    public static Task<int> EliminarPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId) => BorrarPartidasAsync(db, tx, documentId);

    public static Task<long?> ObtenerMonedaDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId) => MonedaDocumentoAsync(db, tx, documentId);

    public static (decimal? Tasa, decimal Traslado, decimal IepsCuota) NormalizarIvaIepsPartida(string? tipoImp, decimal? tasaIeps, decimal? taxPerc)
        => FacturasEdicionReglas.TasaElegida(tipoImp, tasaIeps, taxPerc);

    public static Task<long?> ObtenerProductoIdPorClaveAsync(IDbConnection db, IDbTransaction? tx, string clave) => ProductoPorClaveAsync(db, tx, clave);

    // The product's tax type; the rate and units are not kept on productos, so the caller's
    // defaults apply.
    public static Task<dynamic?> ObtenerProductoAsync(IDbConnection db, IDbTransaction? tx, long productId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(
            "SELECT tipo_id AS ImpuestoId FROM productos WHERE producto_id = @pid",
            new { pid = productId }, tx);

    public static decimal NormalizarTasa(decimal tasa) => FacturasEdicionReglas.TasaProductoComoFraccion(tasa);

    public static Task<decimal?> TasaImpuestoPorIdAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId) => TasaDelTipoAsync(db, tx, taxTypeId);

    /// <summary>
    /// The rate comes from TasaIvaTrasladadoAsync for the given taxTypeId. A null result passes
    /// through unchanged.
    /// </summary>
    public static Task<decimal?> TasaRetencionPorIdAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId) => TasaIvaTrasladadoAsync(db, tx, taxTypeId);

    /// <summary>
    /// Fields are mapped as follows: Tt from TaxTypeId, TaxId from the component's MonedaId,
    /// TaxType from TaxKind, EsRet from TaxWithholding, Tasa from Rate, and a null TaxName becomes
    /// an empty string. The Select is deferred, and ResolverTipoImpuestoPartida needs a List, so a
    /// ToList is required before passing the rules on.
    /// </summary>
    public static async Task<IEnumerable<(int Tt, long TaxId, int TaxType, int EsRet, decimal Tasa, string Tax)>> ListarReglasImpuestoAsync(IDbConnection db, IDbTransaction? tx)
        => (await ComponentesImpuestoAsync(db, tx))
            .Select(c => (c.TaxTypeId, c.MonedaId, c.TaxKind, c.TaxWithholding, c.Rate, c.TaxName ?? ""));

    public static int ResolverTipoImpuestoPartida(
        List<(int Tt, long TaxId, int TaxType, int EsRet, decimal Tasa, string Tax)> reglas, int tipoActual, decimal tasa, string? tipoImp, string partida)
        => FacturasEdicionReglas.TipoImpuestoCoherente(reglas, tipoActual, tasa, tipoImp, partida);

    public static Task<IEnumerable<(long DocumentId, int TaxTypeId, string TaxName, decimal TaxPerc)>> ListarRetencionesPorTipoAsync(IDbConnection db, IDbTransaction? tx, int taxTypeId)
        => RetencionesDelTipoAsync(db, tx, taxTypeId);

    /// <summary>
    /// Forwards the document, line, percentage and amount to InsertarDescuentoAsync. The row
    /// written is whatever that insert writes.
    /// </summary>
    public static Task<int> AjustarDescuentoPartidaCompensandoImpuestoAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, decimal perc, decimal importe)
        => InsertarDescuentoAsync(db, tx, documentId, itemId, perc, importe);

    public static Task<int> InsertarPartidaSatAsync(IDbConnection db, IDbTransaction? tx, PartidaSatFila s) => GuardarPartidaSatAsync(db, tx, s);

    /// <summary>
    /// The result is null when no tax item matches pct. InsertarImpuestoPartidaAsync and
    /// InsertarRetencionPartidaAsync both take a non-null long taxItemId, so the caller must
    /// resolve the null first.
    /// </summary>
    public static Task<long?> ObtenerIdImpuestoPorTasaAsync(IDbConnection db, IDbTransaction? tx, decimal pct) => TaxItemPorTasaAsync(db, tx, pct);

    /// <summary>
    /// This has the same parameter list as InsertarRetencionPartidaAsync. The two differ only in
    /// their target, InsertarImpuestoAsync versus InsertarRetencionAsync, so swapping the call
    /// swaps the kind of row written.
    /// </summary>
    public static Task<int> InsertarImpuestoPartidaAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, int taxTypeId, long taxItemId, decimal importe, string taxName, string taxTypeName, decimal taxBase, decimal taxPerc)
        => InsertarImpuestoAsync(db, tx, documentId, itemId, taxTypeId, taxItemId, importe, taxName, taxTypeName, taxBase, taxPerc);

    public static Task<int> InsertarRetencionPartidaAsync(IDbConnection db, IDbTransaction? tx, long documentId, long itemId, int taxTypeId, long taxItemId, decimal importe, string taxName, string taxTypeName, decimal taxBase, decimal taxPerc)
        => InsertarRetencionAsync(db, tx, documentId, itemId, taxTypeId, taxItemId, importe, taxName, taxTypeName, taxBase, taxPerc);

    public static (string Nombre, string Clave) ResolverNombreRetencion(int taxId, string taxName) => FacturasEdicionReglas.NombreRetencion(taxId, taxName);

    /// <summary>
    /// esIsr, pct and importe go straight to AcumularRetencionSatAsync, keyed by the line's itemId
    /// rather than by the document.
    /// </summary>
    public static Task<int> ActualizarRetencionPartidaSatAsync(IDbConnection db, IDbTransaction? tx, long itemId, bool esIsr, decimal pct, decimal importe)
        => AcumularRetencionSatAsync(db, tx, itemId, esIsr, pct, importe);

    public static Task<decimal?> ObtenerImporteAbonadoAsync(IDbConnection db, IDbTransaction? tx, long documentId) => PagosVigentesAsync(db, tx, documentId);

    /// <summary>
    /// The comparison is ordinal and case-sensitive. 'Moneda Nacional' goes to
    /// ConvertirPesos(importe), while 'moneda nacional' or 'MXN' go to ConvertirMoneda(importe,
    /// moneda) with the text unchanged.
    /// </summary>
    public static string ImporteConLetra(decimal importe, string moneda)
        => moneda == "Moneda Nacional" ? NumeroALetrasHelper.ConvertirPesos(importe) : NumeroALetrasHelper.ConvertirMoneda(importe, moneda);

    public static Task<int> EliminarImpuestosTotalesAsync(IDbConnection db, IDbTransaction? tx, long documentId) => BorrarResumenImpuestosAsync(db, tx, documentId);

    public static Task<IEnumerable<(decimal PorcTasa, decimal BaseAcumulada, string? TaxName)>> ListarImpuestosPartidasAsync(IDbConnection db, IDbTransaction? tx, long documentId)
        => TrasladosPorTasaAsync(db, tx, documentId);

    /// <summary>
    /// Null tax names become empty strings, and the traslados are copied into a new list before
    /// RenglonesResumenImpuestos sees them. The retention map is passed as is.
    /// </summary>
    public static List<(string Nombre, decimal P)> ConstruirImpuestosTotales(
        List<(decimal PorcTasa, decimal BaseAcumulada, string? TaxName)> traslados, IReadOnlyDictionary<string, decimal> retencionPorNombre)
        => FacturasEdicionReglas.RenglonesResumenImpuestos(
            traslados.Select(t => (t.PorcTasa, t.BaseAcumulada, t.TaxName ?? "")).ToList(), retencionPorNombre);

    // One 'S' row per summary line and the 'SR' row with the total, as InsertarResumenImpuestosAsync
    // writes them, for any number of lines.
    public static async Task<int> InsertarImpuestosTotalesAsync(IDbConnection db, IDbTransaction? tx,
        long documentId, IReadOnlyList<(string Nombre, decimal P)> renglones, decimal totalFederal)
    {
        // Holds the sum of the affected-row counts that Dapper reports for every insert.
        int filas = 0;
        // The awaits run one after another on the same connection and transaction. The 'S' rows go
        // in list order, one round trip each.
        foreach (var (nombre, p) in renglones)
            filas += await db.ExecuteAsync(
                "INSERT INTO summaries_impuestos_details (document_id, si_iva, taximpuesto, taximpuesto_porc) VALUES (@documentId, 'S', @nombre, @p)",
                new { documentId, nombre, p }, tx);
        // This insert runs after the loop even for an empty list. With three renglones the method
        // issues four inserts and normally returns 4; with none, it returns 1.
        filas += await db.ExecuteAsync(
            "INSERT INTO summaries_impuestos_details (document_id, si_iva, taximpuesto, taximpuesto_porc) VALUES (@documentId, 'SR', NULL, @totalFederal)",
            new { documentId, totalFederal }, tx);
        return filas;
    }

    /// <summary>
    /// The result is null both when no cfd_documents row exists and when its uuid is NULL.
    /// </summary>
    public static Task<string?> ObtenerUuidTimbradoAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT uuid FROM cfd_documents WHERE document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// Uses the same inner join as ObtenerDatosReceptorAsync, but also returns the regime and the
    /// name, under the aliases RegimenFiscal, Rfc and Nombre.
    /// </summary>
    public static Task<dynamic?> ObtenerClienteDocumentoAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(
            "SELECT cli.RegimenFiscalReceptor AS RegimenFiscal, cli.RFC AS Rfc, cli.Name AS Nombre " +
            "FROM clients cli INNER JOIN documents d ON d.client_id = cli.client_id WHERE d.document_id = @id",
            new { id = documentId }, tx);

    /// <summary>
    /// The arguments are swapped on the way through: RegimenDelCliente takes rfc first, then the
    /// client's regime.
    /// </summary>
    public static string? ResolverRegimenFiscal(string regimenCliente, string rfc) => FacturasEdicionReglas.RegimenDelCliente(rfc, regimenCliente);

    /// <summary>
    /// Pairs with the insert and update below: zero rows calls for InsertarRegimenDoctRowAsync, and
    /// any other count calls for ActualizarRegimenDoctRowAsync.
    /// </summary>
    public static Task<int> ContarRegimenDoctRowAsync(IDbConnection db, IDbTransaction? tx, long documentId) =>
        db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM DoctRow WHERE DocumentId = @id", new { id = documentId }, tx);

    public static Task<int> InsertarRegimenDoctRowAsync(IDbConnection db, IDbTransaction? tx, long documentId, string regimen) =>
        db.ExecuteAsync("INSERT INTO DoctRow (DocumentId, RegimenFiscal) VALUES (@id, @regimen)", new { id = documentId, regimen }, tx);

    /// <summary>
    /// Updates every DoctRow row that carries this DocumentId, so several rows all receive the same
    /// regime.
    /// </summary>
    public static Task<int> ActualizarRegimenDoctRowAsync(IDbConnection db, IDbTransaction? tx, long documentId, string regimen) =>
        db.ExecuteAsync("UPDATE DoctRow SET RegimenFiscal = @regimen WHERE DocumentId = @id", new { id = documentId, regimen }, tx);
}

/* Compile-only stand-in: these statements are not in the source; each answers "". */
internal static class FacturasEdicionSql
{
    /// <summary>
    /// Holds the statement text run by ObtenerControlEdicionAsync.
    /// </summary>
    internal static string ControlEdicion => "";
    /// <summary>
    /// Holds the statement text run by EliminarItemsCfdiSatAsync.
    /// </summary>
    internal static string EliminarItemsCfdiSat => "";
}
