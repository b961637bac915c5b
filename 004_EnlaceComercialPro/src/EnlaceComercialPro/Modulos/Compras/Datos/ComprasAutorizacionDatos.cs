/*
 * Static Dapper calls against SQL Server that back the purchase-authorization flow. They read a
 * supplier document's balance and its authorization row under UPDLOCK, HOLDLOCK, then write the
 * PENDIENTE or AUTORIZADA state and create, update or suppress the matching payment-agenda rows.
 * The reverse path reads back the agenda id, the CreadaPorECP flag and the suppressed-id notes
 * stored at authorization. It then marks the agenda BAJA, returns SUPRIMIDA rows to PEND and
 * deletes the authorization row. Every method runs one statement on the passed connection, and the
 * locks outlast a single statement only when the caller passes the same open transaction to each
 * call in sequence.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Compras.Datos
{   // Datos de la autorización y agenda de pago de compras.
    // Reciben el IDbConnection abierto y no lo cierran; las escrituras usan la transacción recibida.

    public static class ComprasAutorizacionDatos
    {   // Comprueba que existan las tablas de autorización y agenda.

        public static async Task<bool> EsquemaOkAsync(IDbConnection db, IDbTransaction? tx)
        {   const string sql =
            "SELECT CASE WHEN OBJECT_ID(N'dbo.ECP_COMPRAS_AUTORIZACION') IS NOT NULL " +
            "AND OBJECT_ID(N'dbo.ECP_AGENDA_PAGO') IS NOT NULL THEN 1 ELSE 0 END";
            // ExecuteScalar reads the single CASE value, so the result is true only when both
            // OBJECT_ID lookups found a table; one missing table gives false.
            return await db.ExecuteScalarAsync<int>(sql, null, tx) == 1; }

        /// <summary>
        /// Returns 1 when the first row found in either view has SaldoRemanente above zero, and 0
        /// when it is zero or negative. With no matching row Dapper yields the int default 0, so a
        /// missing document reads the same as a settled one. The UPDLOCK, HOLDLOCK hints keep the
        /// rows that were read locked until the transaction ends.
        /// </summary>
        public static async Task<int> LockAsync(IDbConnection db, IDbTransaction? tx, long docId)
        {
            return await db.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN SaldoRemanente <= 0 THEN 0 ELSE 1 END " +
                "FROM dbo.ECP_VistaDocumentosFinProveedor WITH (UPDLOCK, HOLDLOCK) " +
                "WHERE IDDocumentoFinProveedorOP = @res " +
                "UNION ALL " +
                "SELECT CASE WHEN SaldoRemanente <= 0 THEN 0 ELSE 1 END " +
                "FROM dbo.ECP_VistaDocumentosFinProveedorCargo WITH (UPDLOCK, HOLDLOCK) " +
                "WHERE IDDocumentoFinProveedorCargoOP = @res", new { res = docId }, tx); }
        /// <summary>
        /// Takes the first column of whatever row this unfiltered read returns first and hands it
        /// back as text, leaving any numeric parsing to the caller. The result is null when the
        /// table is empty or the value is NULL, and the held lock keeps the threshold fixed for the
        /// rest of the transaction.
        /// </summary>
        public static async Task<string?> UmbralDobleAsync(IDbConnection db, IDbTransaction? tx)
            => await db.ExecuteScalarAsync<string>(
                "SELECT RangoDobleAutorizacionCompras FROM dbo.ECP_PARAMETROS " +
                "WITH (UPDLOCK, HOLDLOCK)", null, tx);

        /// <summary>
        /// The caller's saldoRealF text is placed verbatim as the first selected expression and
        /// aliased SaldoRemanente, so it must be a valid SQL expression over the view's columns.
        /// The dynamic row exposes SaldoRemanente, Total and ProveedorId, or is null when the
        /// document is not in the view.
        /// </summary>
        public static async Task<dynamic?> FacturaParaAutorizarAsync(
            IDbConnection db, IDbTransaction? tx, long docId, string saldoRealF)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT " + saldoRealF + " AS SaldoRemanente, TotalOP AS Total, " +
                "IDProveedorOP AS ProveedorId " +
                "FROM dbo.ECP_VistaDocumentosFinProveedor WITH (UPDLOCK, HOLDLOCK) " +
                "WHERE IDDocumentoFinProveedorOP = @d", new { d = docId }, tx);

        /// <summary>
        /// Reads the document's CreatedBy without a lock hint; null when the document row is
        /// missing.
        /// </summary>
        public static async Task<string?> CapturadoPorAsync(
            IDbConnection db, IDbTransaction? tx, long docId)
            => await db.ExecuteScalarAsync<string>(
                "SELECT CreatedBy FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR " +
                "WHERE IDDocumentoFinProveedorOP = @d", new { d = docId }, tx);

        /// <summary>
        /// Locks the document's authorization row, so a concurrent locked read of the same document
        /// waits until this transaction ends; null when no row exists.
        /// </summary>
        public static async Task<dynamic?> AutorizacionParaAutorizarAsync(
            IDbConnection db, IDbTransaction? tx, long docId)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT Estado, UsuarioCreo, AgendaPagoId FROM dbo.ECP_COMPRAS_AUTORIZACION " +
                "WITH (UPDLOCK, HOLDLOCK) WHERE DocumentoId = @d", new { d = docId }, tx);

        /// <summary>
        /// Sets Estado to PENDIENTE and records the first authorizer's date, amount, user and
        /// comment; the returned row count is 0 when the document has no authorization row.
        /// </summary>
        public static async Task<int> MarcarPendienteSegundaAsync(
            IDbConnection db, IDbTransaction? tx, long docId, DateTime fecha, decimal monto,
            string usuario, string comentario)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_COMPRAS_AUTORIZACION SET Estado=N'PENDIENTE', " +
                "FechaAutorizacion=@fecha, MontoAutorizado=@monto, UsuarioAutorizacion=@user, " +
                "Comentarios=@com " +
                "WHERE DocumentoId=@d", new { d = docId, fecha, monto, user = usuario, com = comentario }, tx);

        /// <summary>
        /// Returns agendaId only when that agenda belongs to docId and is not SUPRIMIDA; an id from
        /// another document, or a suppressed one, yields null.
        /// </summary>
        public static async Task<long?> AgendaVivaAsync(
            IDbConnection db, IDbTransaction? tx, long agendaId, long docId)
            => await db.QueryFirstOrDefaultAsync<long?>(
                "SELECT AgendaPagoId FROM dbo.ECP_AGENDA_PAGO WHERE AgendaPagoId = @id AND " +
                "DocumentoProveedorOPId = @d AND Estado <> N'SUPRIMIDA'",
                new { id = agendaId, d = docId }, tx);

        /// <summary>
        /// Inserts a PEND agenda with ExchangeRate 1, Amount copied from AmountToPay, and fixed
        /// OriginTypeId and Comentarios values. The trailing SCOPE_IDENTITY select runs in the same
        /// batch and returns the new AgendaPagoId as the scalar result.
        /// </summary>
        public static async Task<long> InsertarAgendaAsync(
            IDbConnection db, IDbTransaction? tx, long docId, DateTime fecha, decimal perc,
            decimal amount, long createdBy, DateTime fechaEmision)
            => await db.ExecuteScalarAsync<long>(
                "INSERT INTO dbo.ECP_AGENDA_PAGO (DocumentoProveedorOPId, FechaProgramada, " +
                "PercentageToPay, AmountToPay, Estado, CreatedBy, ExchangeRate, Amount, " +
                "FechaEmision, OriginTypeId, Comentarios) VALUES (@d, @fecha, @perc, @amount, " +
                "N'PEND', @user, 1, @amount, @femision, 6, N'AGENDA_AUTO_COMPRA') " +
                "SELECT CAST(SCOPE_IDENTITY() AS BIGINT)",
                new { d = docId, fecha, perc, amount, user = createdBy, femision = fechaEmision }, tx);

        /// <summary>
        /// Matches on AgendaPagoId only, and gives AmountToPay and Amount the same value, as on
        /// insert; returns the rows affected.
        /// </summary>
        public static async Task<int> ActualizarAgendaAsync(
            IDbConnection db, IDbTransaction? tx, long agendaId, DateTime fecha, decimal amount,
            decimal perc)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_AGENDA_PAGO SET FechaProgramada=@fecha, " +
                "AmountToPay=@amount, Amount=@amount, PercentageToPay=@perc WHERE AgendaPagoId=@id",
                new { fecha, amount, perc, id = agendaId }, tx);

        /// <summary>
        /// Lists the document's non-suppressed agendas other than keep, in the shape
        /// SuprimirAgendasAsync takes as ids; for keep 10 and live agendas 10, 11 and 12 the result
        /// is [11, 12].
        /// </summary>
        public static async Task<List<long>> OtrasAgendasVivasAsync(
            IDbConnection db, IDbTransaction? tx, long docId, long keep)
        {   var rows = await db.QueryAsync<long>(
                "SELECT AgendaPagoId FROM dbo.ECP_AGENDA_PAGO WHERE DocumentoProveedorOPId = @d " +
                "AND AgendaPagoId <> @keep AND Estado <> N'SUPRIMIDA'", new { d = docId, keep }, tx);
            return rows.ToList(); }

        /// <summary>
        /// Dapper expands ids into an IN list, and an empty list matches nothing. The
        /// DocumentoProveedorOPId filter leaves ids of other documents untouched, and
        /// DeletedBy/DeletedDate record who suppressed each row until RestaurarAgendasAsync clears
        /// them.
        /// </summary>
        public static async Task<int> SuprimirAgendasAsync(
            IDbConnection db, IDbTransaction? tx, List<long> ids, long docId, long usuarioId)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_AGENDA_PAGO SET Estado=N'SUPRIMIDA', DeletedBy=@u, DeletedDate=GETDATE() " +
                "WHERE AgendaPagoId IN @ids AND DocumentoProveedorOPId=@d",
                new { ids, d = docId, u = usuarioId }, tx);

        /// <summary>
        /// Final authorization: besides the AUTORIZADA state it stores the chosen agenda id,
        /// whether that agenda was created here, and the suppressed-id text. These are the values
        /// AutorizacionParaQuitarAsync reads back to undo the authorization.
        /// </summary>
        public static async Task<int> MarcarAutorizadaAsync(
            IDbConnection db, IDbTransaction? tx, long docId, DateTime fecha,
            decimal monto, string usuario, string comentario, long agendaId, bool creadaPorEcp,
            string suprimidasCsv)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_COMPRAS_AUTORIZACION SET Estado=N'AUTORIZADA', " +
                "FechaAutorizacion=@fecha, MontoAutorizado=@monto, UsuarioAutorizacion=@user, " +
                "Comentarios=@com, AgendaPagoId=@ag, CreadaPorECP=@creada, " +
                "AgendaSuprimidaNotas=@supr " +
                "WHERE DocumentoId=@d",
                new { d = docId, fecha, monto, user = usuario, com = comentario, ag = agendaId, creada = creadaPorEcp, supr = suprimidasCsv }, tx);

        /// <summary>
        /// Returns a dynamic row with CreatedBy and CreationDate, or null when the document row is
        /// missing; no lock is taken.
        /// </summary>
        public static async Task<dynamic?> FacturaCreadorAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT CreatedBy, CreationDate FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR " +
                "WHERE IDDocumentoFinProveedorOP = @d", new { d = docId }, tx);

        /// <summary>
        /// Counts the payment body rows that point at the document; any value above 0 means at
        /// least one payment line references it.
        /// </summary>
        public static async Task<int> PagosAplicadosAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.ECP_PAGOS_PROVEEDORES_BODY " +
                "WHERE DocumentoProveedorOPId = @d", new { d = docId }, tx);

        /// <summary>
        /// Reads, without a lock hint, the state plus the undo data written by
        /// MarcarAutorizadaAsync; null when no authorization row exists.
        /// </summary>
        public static async Task<dynamic?> AutorizacionParaQuitarAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT AgendaPagoId, CreadaPorECP, MontoAutorizado, AgendaSuprimidaNotas, Estado " +
                "FROM dbo.ECP_COMPRAS_AUTORIZACION " +
                "WHERE DocumentoId = @d", new { d = docId }, tx);

        /// <summary>
        /// Marks one agenda BAJA only if it belongs to docId. The Estado&lt;&gt;N'BAJA' condition
        /// makes a repeat call affect 0 rows and keeps the first DeletedBy and DeletedDate.
        /// </summary>
        public static async Task<int> BajaAgendaAsync(IDbConnection db, IDbTransaction? tx, long agendaId, long docId, long usuarioId)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_AGENDA_PAGO SET Estado=N'BAJA', DeletedBy=@u, DeletedDate=GETDATE() " +
                "WHERE AgendaPagoId=@id AND DocumentoProveedorOPId=@d AND Estado<>N'BAJA'",
                new { id = agendaId, d = docId, u = usuarioId }, tx);

        /// <summary>
        /// Returns only this document's SUPRIMIDA agendas to PEND and clears their deletion fields.
        /// Ids that are BAJA, already PEND or owned by another document are skipped, and an empty
        /// list changes nothing.
        /// </summary>
        public static async Task<int> RestaurarAgendasAsync(IDbConnection db, IDbTransaction? tx, List<long> ids, long docId)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_AGENDA_PAGO SET Estado=N'PEND', DeletedBy=NULL, DeletedDate=NULL " +
                "WHERE AgendaPagoId IN @ids AND DocumentoProveedorOPId=@d AND Estado=N'SUPRIMIDA'",
                new { ids, d = docId }, tx);

        /// <summary>
        /// Removes the authorization row entirely; returns 0 when none existed.
        /// </summary>
        public static async Task<int> BorrarAutorizacionAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.ExecuteAsync(
                "DELETE FROM dbo.ECP_COMPRAS_AUTORIZACION WHERE DocumentoId = @d", new { d = docId }, tx);
    
        /// <summary>
        /// Takes no transaction parameter and no lock hint; true only when the view holds the id
        /// with TipoDocumentoOP 'F'.
        /// </summary>
        public static async Task<bool> EsFacturaCompraVivaAsync(IDbConnection db, long docId)
            => await db.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.ECP_VistaDocumentosFinProveedor " +
                "WHERE IDDocumentoFinProveedorOP = @d AND TipoDocumentoOP = N'F') " +
                "THEN 1 ELSE 0 END", new { d = docId }) != 0;
        /// <summary>
        /// Because of the inner join to CPRS_PROVEEDORES, a document whose supplier row is missing
        /// returns null just like a missing document; otherwise the dynamic row exposes
        /// PlazoCredito.
        /// </summary>
        public static async Task<dynamic?> PlazoCreditoAsync(IDbConnection db, long docId)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT p.PlazoCredito FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR d " +
                "INNER JOIN dbo.CPRS_PROVEEDORES p ON p.IDProveedor = d.IDProveedorOP " +
                "WHERE d.IDDocumentoFinProveedorOP = @d", new { d = docId });

        /// <summary>
        /// Uses the same locked read and the same verbatim saldoRealF expression as
        /// FacturaParaAutorizarAsync, but returns only SaldoRemanente.
        /// </summary>
        public static async Task<dynamic?> FacturaSaldoAsync(
            IDbConnection db, IDbTransaction? tx, long docId, string saldoRealF)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT " + saldoRealF + " AS SaldoRemanente " +
                "FROM dbo.ECP_VistaDocumentosFinProveedor WITH (UPDLOCK, HOLDLOCK) " +
                "WHERE IDDocumentoFinProveedorOP = @d", new { d = docId }, tx);

        /// <summary>
        /// Yields 3 when the id is in the invoice table, 4 when it is only in the charge table, and
        /// null otherwise; the invoice check comes first, so an id present in both gives 3.
        /// </summary>
        public static async Task<int?> ModuloDocumentoAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.QueryFirstOrDefaultAsync<int?>(
                "SELECT CASE WHEN EXISTS " +
                "(SELECT 1 FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR WHERE IDDocumentoFinProveedorOP = @d) THEN 3 "
                + "WHEN EXISTS " +
                "(SELECT 1 FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR_CARGO WHERE IDDocumentoFinProveedorCargoOP = @d) THEN 4 " +                "ELSE NULL END", new { d = docId }, tx);

        /// <summary>
        /// Performs the same locked read as AutorizacionParaAutorizarAsync, holding the
        /// authorization row while the agenda date changes.
        /// </summary>
        public static async Task<dynamic?> AutorizacionParaReprogramarAsync(IDbConnection db, IDbTransaction? tx, long docId)
            => await db.QueryFirstOrDefaultAsync(
                "SELECT Estado, UsuarioCreo, AgendaPagoId FROM dbo.ECP_COMPRAS_AUTORIZACION WITH (UPDLOCK, HOLDLOCK) " +
                "WHERE DocumentoId = @d", new { d = docId }, tx);

        /// <summary>
        /// Moves one non-suppressed agenda of the document to nueva. With agendaId null, the
        /// comparison AgendaPagoId = NULL is never true, so no row changes and 0 is returned.
        /// </summary>
        public static async Task<int> ReprogramarAgendaAsync(
            IDbConnection db, IDbTransaction? tx, DateTime nueva, long docId, long? agendaId)
            => await db.ExecuteAsync(
                "UPDATE dbo.ECP_AGENDA_PAGO SET FechaProgramada = @nueva " +
                "WHERE AgendaPagoId = @ag AND DocumentoProveedorOPId = @d AND Estado <> N'SUPRIMIDA'",
                new { nueva, d = docId, ag = agendaId }, tx);

        /// <summary>
        /// Writes the new payment date to the invoice table when the id exists there, and otherwise
        /// to the charge table, in the same order ModuloDocumentoAsync checks. An id in neither
        /// table changes nothing and returns 0.
        /// </summary>
        public static async Task<int> FijarFechaPagoAsync(IDbConnection db, IDbTransaction? tx, DateTime nueva, long docId)
            => await db.ExecuteAsync(
                "IF EXISTS (SELECT 1 FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR WHERE IDDocumentoFinProveedorOP = @d) "
                + "UPDATE dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR SET FechaPagoC = @nueva, "
                + "LastModifiedDate = GETDATE() WHERE IDDocumentoFinProveedorOP = @d "
                + "ELSE IF EXISTS (SELECT 1 FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR_CARGO WHERE IDDocumentoFinProveedorCargoOP = @d) "
                + "UPDATE dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR_CARGO SET FechaPagoC = @nueva, "
                + "LastModifiedDate = GETDATE() WHERE IDDocumentoFinProveedorCargoOP = @d",
                new { nueva, d = docId }, tx);

    }
}
