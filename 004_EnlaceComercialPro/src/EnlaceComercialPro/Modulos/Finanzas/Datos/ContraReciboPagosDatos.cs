/*
 * Wraps each SQL text of the automatic partial reconciliation in a thin Dapper call, mapping C#
 * arguments onto the parameter names the statements expect: idCR becomes @id, and clienteId
 * becomes @cli, @IdCliente or @ClienteId depending on the query. The caller supplies the
 * connection, so which calls share a session or transaction is decided outside this class. Only
 * InsertarAsync and CrearCrPagoSinAplicarAsync take the caller's transaction. TomarCandadoAsync
 * and LiberarCandadoAsync both take the resource string, so the release must be given the same
 * string that was taken.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>Consultas SQL de la conciliación parcial automática: acuse → factura → contrarrecibo.</summary>
public static class ContraReciboPagosDatos
{
    /// <summary>
    /// Returns null when no row matches the folio; rows come back as dynamic, so column names are
    /// only checked at run time.
    /// </summary>
    public static Task<dynamic?> ComprobanteAsync(IDbConnection db, string folio) => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.comprobante, new { folio });
    public static Task<int> RutaRegistradaAsync(IDbConnection db, string ruta) => db.ExecuteScalarAsync<int>(Sql.rutaRegistrada, new { ruta });

    public static Task<string?> FolioPagoDelCrAsync(IDbConnection db, int idCR) => db.QueryFirstOrDefaultAsync<string?>(Sql.repFolioPago, new { id = idCR });
    /// <summary>
    /// Timeouts are in seconds and vary per call: 15 here, 20 for AcusesDelClienteAsync, 60 for the
    /// reconciliation searches, and the default elsewhere.
    /// </summary>
    public static Task<string?> NombreClienteAsync(IDbConnection db, long clienteId) => db.QueryFirstOrDefaultAsync<string?>(Sql.repNombreCliente, new { cli = clienteId }, commandTimeout: 15);
    /// <summary>
    /// The client condition is spliced in only when clienteId has a value, so a null id searches
    /// every client; the ordering fragment goes last so it follows all conditions.
    /// </summary>
    public static Task<dynamic?> CrQueCasaConMontoAsync(IDbConnection db, decimal monto, int? clienteId) => db.QueryFirstOrDefaultAsync<dynamic?>($"{Sql.casaConMonto} {Sql.LStripD("dv1")} {(clienteId is null ? "" : "AND cr.ClienteId = @ClienteId")} {Sql.casaConMontoOrden}", new { Monto = monto, ClienteId = clienteId }, commandTimeout: 60);
    public static Task<IEnumerable<string>> AcusesDelClienteAsync(IDbConnection db, long clienteId) => db.QueryAsync<string>(Sql.acusesDelCliente, new { cli = clienteId }, commandTimeout: 20);
    public static Task<IEnumerable<dynamic>> FacturasPendientesEnCrAsync(IDbConnection db, int? clienteId) => db.QueryAsync<dynamic>($"{Sql.facturasPendientesEnCr} {Sql.LStripD("dv1")} AND (@ClienteId IS NULL OR cr2.ClienteId = @ClienteId)", new { ClienteId = clienteId }, commandTimeout: 60);
    public static Task<IEnumerable<dynamic>> FacturasSueltasAsync(IDbConnection db, long clienteId) => db.QueryAsync<dynamic>($"{Sql.facturasSueltas} {Sql.LStripD("dv1")}", new { IdCliente = clienteId }, commandTimeout: 60);
    /// <summary>
    /// QueryFirstOrDefaultAsync&lt;int&gt; yields 0 when no row comes back, so the caller cannot
    /// tell an empty result from a returned 0.
    /// </summary>
    public static Task<int> CrFacturasEmitidasLibreAsync(IDbConnection db, long clienteId) => db.QueryFirstOrDefaultAsync<int>(Sql.crFacturasEmitidasLibre, new { IdCliente = clienteId });
    /// <summary>
    /// QuerySingleAsync throws unless the statement returns exactly one row.
    /// </summary>
    public static Task<int> CrearCrFacturasEmitidasAsync(IDbConnection db, long clienteId) => db.QuerySingleAsync<int>(Sql.crearCrFacturasEmitidas, new { IdCliente = clienteId });
    public static Task<IEnumerable<dynamic>> DetalleAcuseAsync(IDbConnection db, int idCR) => db.QueryAsync<dynamic>(Sql.detalleAcuse, new { id = idCR });
    public static Task<dynamic?> FacturaDelClienteAsync(IDbConnection db, string folio, string folioLimpio, long clienteId) => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.facturaDelCliente, new { folio, folioLimpio, cli = clienteId }, commandTimeout: 15);
    public static Task<int> FacturasDelCrAsync(IDbConnection db, int idCR) => db.ExecuteScalarAsync<int>(Sql.facturasDelCr, new { id = idCR });
    /// <summary>
    /// Dapper expands the folios list into one parameter per element, which is how a list can feed
    /// an IN condition.
    /// </summary>
    public static Task<int> FoliosEnCrAsync(IDbConnection db, int idCR, List<string> folios) => db.ExecuteScalarAsync<int>(Sql.foliosEnCr, new { id = idCR, folios });

    // ── Candado por recurso ──
    public static Task<int> TomarCandadoAsync(IDbConnection db, string recurso) => db.ExecuteScalarAsync<int>(Sql.tomarCandado, new { res = recurso });
    public static Task LiberarCandadoAsync(IDbConnection db, string recurso) => db.ExecuteAsync(Sql.liberarCandado, new { res = recurso });

    // ── Pagos sin contrarrecibo ──
    public static Task<string?> PagoSinCrRecienteAsync(IDbConnection db, decimal monto, long clienteId) => db.QueryFirstOrDefaultAsync<string?>(Sql.pagoSinCrReciente, new { monto, cli = clienteId });

    /// <summary>
    /// Pass trx when this insert must commit or roll back together with CrearCrPagoSinAplicarAsync.
    /// </summary>
    public static Task InsertarAsync(IDbConnection db, int idCR, string folio, decimal monto,
        string ruta, string json, string usr, string empresa, DateTime? fechaOp, IDbTransaction? trx = null)
        => db.ExecuteAsync(Sql.insertar, new { id = idCR, folio, monto, ruta, json, usr, empresa, fechaOp }, trx);
    /// <summary>
    /// The transaction is mandatory here, and exactly one row must come back or QuerySingleAsync
    /// throws.
    /// </summary>
    public static Task<int> CrearCrPagoSinAplicarAsync(IDbConnection db, IDbTransaction trx, long clienteId) => db.QuerySingleAsync<int>(Sql.crearCrPagoSinAplicar, new { clienteId }, trx);

    public static Task<string?> RutaPagoAsync(IDbConnection db, string folio) => db.QueryFirstOrDefaultAsync<string?>(Sql.rutaPago, new { folio });

    // ── Pago por folio ──
    public static Task<int> BorrarAsync(IDbConnection db, string folio) => db.ExecuteAsync(Sql.borrar, new { folio });
    public static Task<dynamic?> PagoAsync(IDbConnection db, string folio) => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.pago, new { folio });
    /// <summary>
    /// The affected-row count is discarded, so a folio with no row updates nothing and raises no
    /// error.
    /// </summary>
    public static Task ActualizarAsync(IDbConnection db, string folio, decimal monto, string json)
        => db.ExecuteAsync(Sql.actualizar, new { monto, json, folio });
}
