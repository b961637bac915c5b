/*
 * Members of ComprasFlujoController that the VencimientoYUuid, Solicitar, ConfigGlobal and AutorizacionVale pieces call and that stand in no piece,
 * written from their callers: the authorization schema check and row lock, the purchase and payment
 * reads and writes of payment authorization, the approval request of a purchase order, and the
 * document's payment term and CFDI UUID. Their statements are not in the source (ComprasFlujoSql,
 * compile-only), so these reads and writes do not run here.
 */
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>
    /// A null scalar compares as false, so only a positive count passes. AutorizacionVale calls
    /// this with a null transaction, before it opens one.
    /// </summary>
    private static async Task<bool> AutorizacionSchemaOkAsync(SqlConnection cn, SqlTransaction? tx) =>
        await cn.ExecuteScalarAsync<int?>(ComprasFlujoSql.AutorizacionEsquema, transaction: tx) > 0;

    /// <summary>
    /// AutorizacionVale returns this when the schema check fails. It answers 503, not 500, with the
    /// usual ok false and error body.
    /// </summary>
    private IActionResult AutSchemaFaltaResult() =>
        StatusCode(503, new { ok = false, error = "Falta el esquema de autorizaciones de compras en la base de datos." });

    /// <summary>Bloquea (UPDLOCK) la fila de la compra dentro de la transacción; false si ya no está vigente.</summary>
    private static async Task<bool> LockAutorizacionAsync(SqlConnection cn, SqlTransaction tx, long id) =>
        await cn.ExecuteScalarAsync<long?>(ComprasFlujoSql.AutorizacionLock, new { id }, tx) is > 0;

    /// <summary>Expresión del saldo real sobre el alias dado; su texto no está en la fuente.</summary>
    private static string SaldoRealSql(string alias) => ComprasFlujoSql.SaldoReal(alias);

    /// <summary>
    /// Turns a blank or whitespace-only value into null and trims anything else, so "  hola "
    /// becomes "hola". AutorizacionVale runs the comment through this, so an empty comment is
    /// stored as null.
    /// </summary>
    private static string? NullIfEmpty(string? s) => string.IsNullOrWhiteSpace(s) ? null : s.Trim();

    /// <summary>
    /// Two blank names never count as the same user, so a purchase with no recorded capturing user
    /// is not blocked. Names match after trimming, ignoring case, so " Ana" and "ANA" are the same.
    /// </summary>
    private static bool MismoUsuario(string? a, string? b) =>
        !string.IsNullOrWhiteSpace(a) && !string.IsNullOrWhiteSpace(b)
        && string.Equals(a.Trim(), b.Trim(), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Tokens that are not numbers, or are zero or below, are dropped, and repeats keep their first
    /// position. For example, "3, x,0,3,7" gives 3,0,0,3,7, then 3,3,7, then 3,7. A null or blank
    /// input gives an empty list.
    /// </summary>
    private static List<long> ParseIdsCsv(string? csv) =>
        string.IsNullOrWhiteSpace(csv) ? new List<long>()
            : csv.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                .Select(s => long.TryParse(s, out var v) ? v : 0L).Where(v => v > 0).Distinct().ToList();

    // ── solicitar (pieza Solicitar) ──
    private static Task<dynamic?> LeerOcSolicitudAsync(SqlConnection cn, SqlTransaction tx, long idOc, string saldoSql) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.OcSolicitud(saldoSql), new { idOc }, tx);

    /// <summary>
    /// The result is null when the query yields no value. The read runs inside the caller's
    /// transaction, so it sees that transaction's own uncommitted writes.
    /// </summary>
    private static Task<int?> EstatusAutorizacionAsync(SqlConnection cn, SqlTransaction tx, long idOc) =>
        cn.ExecuteScalarAsync<int?>(ComprasFlujoSql.OcEstatusAutorizacion, new { idOc }, tx);

    private static Task<dynamic?> LeerParametrosCompraAsync(SqlConnection cn, SqlTransaction tx, long idOc, int tipo) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.OcParametrosCompra, new { idOc, tipo }, tx);

    /// <summary>
    /// Returns the affected row count from ExecuteAsync. The caller can use it to tell whether any
    /// order was rescheduled.
    /// </summary>
    private static Task<int> ReprogramarSolicitudAsync(SqlConnection cn, SqlTransaction tx, DateTime fecha, long idOc, long? nuevasOrdenes) =>
        cn.ExecuteAsync(ComprasFlujoSql.OcReprogramarSolicitud, new { fecha, idOc, nuevasOrdenes }, tx);

    private static Task RegistrarSolicitudAsync(SqlConnection cn, SqlTransaction tx, DateTime fecha, long idOc) =>
        cn.ExecuteAsync(ComprasFlujoSql.OcRegistrarSolicitud, new { fecha, idOc }, tx);

    // ── autorización de pago (.Aut) ──
    private static Task<dynamic?> QueryCompraAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId, string saldoSql) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.CompraAutorizacion(saldoSql), new { cotizacionId }, tx);

    /// <summary>
    /// The name may be null. AutorizacionVale passes it to MismoUsuario, where null never matches,
    /// so a missing capturing user blocks no one.
    /// </summary>
    private static Task<string?> ObtenerUsuarioCapturaAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId) =>
        cn.ExecuteScalarAsync<string?>(ComprasFlujoSql.CompraUsuarioCaptura, new { cotizacionId }, tx);

    /// <summary>
    /// AutorizacionVale reads Estatus, UsuarioAutoriza1, PagoId, PagoCreado and RelacionadosIds
    /// from this row. A null row leaves all of them null.
    /// </summary>
    private static Task<dynamic?> LeerAutorizacionPagoAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.AutorizacionPagoLeer, new { cotizacionId }, tx);

    /// <summary>
    /// A null scalar becomes 0. AutorizacionVale treats a threshold of 0 or less as double
    /// authorization turned off.
    /// </summary>
    private static async Task<decimal> LeerUmbralDobleAutorizacionAsync(SqlConnection cn, SqlTransaction tx) =>
        await cn.ExecuteScalarAsync<decimal?>(ComprasFlujoSql.UmbralDobleAutorizacion, transaction: tx) ?? 0m;

    /// <summary>
    /// AutorizacionVale commits right after this call and returns pendienteSegunda, so no payment
    /// is written on the first level.
    /// </summary>
    private static Task RegistrarPrimeraAutorizacionAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId, DateTime fecha, decimal monto, string usuario, string? comentario) =>
        cn.ExecuteAsync(ComprasFlujoSql.AutorizacionPrimera, new { cotizacionId, fecha, monto, usuario, comentario }, tx);

    /// <summary>
    /// A null result tells the caller the stored payment no longer applies to this purchase, and a
    /// new payment is created in its place.
    /// </summary>
    private static Task<long?> BuscarPagoVigenteAsync(SqlConnection cn, SqlTransaction tx, long pagoId, long cotizacionId) =>
        cn.ExecuteScalarAsync<long?>(ComprasFlujoSql.PagoVigente, new { pagoId, cotizacionId }, tx);

    /// <summary>
    /// The scalar read is the new payment id. The caller then uses it to update, link requisitions
    /// and save the authorization.
    /// </summary>
    private static Task<long> CrearPagoAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId, DateTime fecha, decimal porcentaje, decimal monto, long proveedorId, DateTime fechaReg) =>
        cn.ExecuteScalarAsync<long>(ComprasFlujoSql.PagoCrear, new { cotizacionId, fecha, porcentaje, monto, proveedorId, fechaReg }, tx);

    private static Task ActualizarPagoAsync(SqlConnection cn, SqlTransaction tx, long pagoId, DateTime fecha, decimal monto, decimal porcentaje) =>
        cn.ExecuteAsync(ComprasFlujoSql.PagoActualizar, new { pagoId, fecha, monto, porcentaje }, tx);

    /// <summary>
    /// Each row yields one id. AutorizacionVale marks these requisitions paid only when the list is
    /// non-empty, and appends them to the related ids.
    /// </summary>
    private static async Task<List<long>> LigarRqsPagoAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId, long pagoId) =>
        (await cn.QueryAsync<long>(ComprasFlujoSql.PagoLigarRequisiciones, new { cotizacionId, pagoId }, tx)).ToList();

    /// <summary>
    /// AutorizacionVale calls this only with a non-empty list of ids returned by LigarRqsPagoAsync
    /// in the same transaction.
    /// </summary>
    private static Task MarcarRqsPagadasAsync(SqlConnection cn, SqlTransaction tx, List<long> ids, long cotizacionId, long proveedorId) =>
        cn.ExecuteAsync(ComprasFlujoSql.RequisicionesMarcarPagadas, new { ids, cotizacionId, proveedorId }, tx);

    /// <summary>
    /// relacionados is the merged comma-joined id list, or null when empty. pagoCreado stays true
    /// once any call has created the payment.
    /// </summary>
    private static Task GuardarAutorizacionPagoAsync(SqlConnection cn, SqlTransaction tx, long cotizacionId, DateTime fecha, decimal monto, string usuario,
        string? comentario, long pagoId, bool pagoCreado, string? relacionados) =>
        cn.ExecuteAsync(ComprasFlujoSql.AutorizacionPagoGuardar,
            new { cotizacionId, fecha, monto, usuario, comentario, pagoId, pagoCreado, relacionados }, tx);

    // ── término de pago y UUID del documento (pieza VencimientoYUuid) ──
    private static async Task<bool> DocumentoExisteAsync(SqlConnection db, long docId) =>
        await db.ExecuteScalarAsync<int?>(ComprasFlujoSql.DocumentoExiste, new { docId }) > 0;

    /// <summary>
    /// Unlike the authorization helpers, the document members send no transaction and run directly
    /// on the given connection.
    /// </summary>
    private static Task<dynamic?> ObtenerTerminoPagoDocumentoAsync(SqlConnection db, long docId) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.DocumentoTerminoPago, new { docId });

    /// <summary>
    /// Returns the affected row count. Zero means no document row was changed.
    /// </summary>
    private static Task<int> ActualizarUuidDocumentoAsync(SqlConnection db, long docId, string uuid) =>
        db.ExecuteAsync(ComprasFlujoSql.DocumentoUuid, new { docId, uuid });

    private static Task<int> ActualizarUuidCfdProveedorAsync(SqlConnection db, long cfdId, string uuid) =>
        db.ExecuteAsync(ComprasFlujoSql.CfdProveedorUuid, new { cfdId, uuid });

    private static Task<int> VincularUuidDocumentoAsync(SqlConnection db, string uuid, long docId) =>
        db.ExecuteAsync(ComprasFlujoSql.DocumentoVincularUuid, new { uuid, docId });

    private static CfdiPayload ParseCfdi(string xml) => C.ConstruirPayloadCompra(TextoXmlCfdi(xml), 0, "");

    /// <summary>
    /// Total, Moneda and Uuid from the parsed payload are sent as total, moneda and uuid.
    /// </summary>
    private static Task<int> AjustarImportesCfdiAsync(SqlConnection db, long docId, CfdiPayload cfdi) =>
        db.ExecuteAsync(ComprasFlujoSql.DocumentoImportesCfdi, new { docId, total = cfdi.Total, moneda = cfdi.Moneda, uuid = cfdi.Uuid });

    /// <summary>
    /// Only the total is sent here, while AjustarImportesCfdiAsync also sends the currency and the
    /// UUID.
    /// </summary>
    private static Task<int> CuadrarTotalConCfdiAsync(SqlConnection db, long docId, CfdiPayload cfdi) =>
        db.ExecuteAsync(ComprasFlujoSql.DocumentoCuadrarTotal, new { docId, total = cfdi.Total });
}

public partial class ComprasFlujoController
{
    // ── flujo de cobro (pieza ConfigGlobal) ──
    private const int TimeoutSegBridge = 15;

    /// <summary>Guarda una clave de configuración (misma tabla y forma que las demás pantallas de configuración).</summary>
    private static Task UpsertConfig(SqlConnection db, string key, string value, string descripcion) =>
        db.ExecuteAsync(@"
                IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave=@k)
                    UPDATE ECP_Configuracion SET Valor=@v, Nombre=@n
                    WHERE Clave=@k
                ELSE
                    INSERT INTO ECP_Configuracion (Clave, Valor, Nombre, RequierePin)
                    VALUES (@k, @v, @n, 0)",
            new { k = key, v = value, n = descripcion });
}
