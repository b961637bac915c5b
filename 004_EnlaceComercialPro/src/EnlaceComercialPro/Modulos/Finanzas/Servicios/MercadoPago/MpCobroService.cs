/*
 * Lists issued income invoices that still have a balance, creates one payment-provider charge per
 * invoice, sends its payment link, and updates the charge from the provider's payment data. Every
 * method opens its own SqlConnection from the current connection string, and each charge is a row
 * in MP_COBRO. CrearCobroAsync holds a per-invoice application lock while it checks the invoice,
 * creates the provider preference and inserts the row. SincronizarCobroAsync (manual) and
 * ProcesarPagoWebhookAsync (notifications) both pass through ProcesarPagoAsync, which decides
 * whether a payment marks the charge paid, rejected or cancelled, or leaves it in revision. The
 * webhook signature is checked separately by ValidarFirmaWebhook.
 */
using System.Net;
using System.Net.Mail;
using System.Security.Cryptography;
using System.Text;
using Dapper;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http.Extensions;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services;
using SynoBex.Modulos.Finanzas.Servicios.MercadoPago;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago
{
    /// <summary>
    /// Caso de uso de CARTERA.COBROS: crear el cobro a partir de un CFDI de la session activa,
    /// generar el link de pago, conciliar pagos (sync + webhook) y validar la firma del webhook.
    /// </summary>
    public class MpCobroService : IMpCobroService
    {
        /// <summary>
        /// Returns 1 when tablaFrdInfo has the collection-status column and 0 when it does not. The
        /// listing and ExisteCobroEnlace use it so the same queries run on databases with or
        /// without that column.
        /// </summary>
        private const string SqlExisteColumnaCobranza =
            "SELECT CASE WHEN COL_LENGTH('dbo.tablaFrdInfo', 'Frd_StatusCodigoCobranza') IS NULL THEN 0 ELSE 1 END";

        /// <summary>
        /// Reads one full MP_COBRO row by Id. Used by sync, link sending and the re-read after
        /// sync.
        /// </summary>
        private const string SqlLeerCobro =
            "SELECT * FROM dbo.MP_COBRO WITH (NOLOCK) WHERE Id = @cobroId";

        private readonly IConnectionStringAccessor _cs;
        private readonly IMercadoPagoClient _mp;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly ILogger<MpCobroService> _log;
        private readonly Microsoft.AspNetCore.Http.IHttpContextAccessor _http;
        private readonly IWebHostEnvironment _env;
        private readonly BridgeHttpClientFactory _bridge;

        /// <summary>
        /// The connection string is fetched from the accessor on every use, so each method connects
        /// to whatever the accessor returns at call time.
        /// </summary>
        private string Conn => _cs.GetConexionIBC();
        public string ConexionActual => Conn;

        public MpCobroService(IConnectionStringAccessor cs, IMercadoPagoClient mp,
            Microsoft.Extensions.Configuration.IConfiguration config, ILogger<MpCobroService> log,
            Microsoft.AspNetCore.Http.IHttpContextAccessor http, IWebHostEnvironment env,
            BridgeHttpClientFactory bridge)
        { _cs = cs; _mp = mp; _config = config; _log = log; _http = http; _env = env; _bridge = bridge; }

        /// <summary>
        /// Passes the connection string and CrearClienteBridge as a factory, so MpRegistroCobro
        /// builds its own HTTP client with a 60-second timeout when it needs one.
        /// </summary>
        public Task<MpRegistroResultado> RegistrarCobroBritevexAsync(int cobroId, string usuario, string ip) =>
            MpRegistroCobro.RegistrarAsync(Conn, CrearClienteBridge, cobroId, usuario, ip, _log);

        /// <summary>
        /// True when a non-blank webhook secret is configured. When it is false,
        /// ValidarFirmaWebhook accepts notifications only in the Development environment.
        /// </summary>
        public bool WebhookSecretConfigurado =>
            !string.IsNullOrWhiteSpace(_config["MercadoPago:WebhookSecret"]);

        /// <summary>
        /// Facturas INGRESO timbradas de la session Britevex activa. Incluye el
        /// ultimo cobro MP (si existe) con su estado.
        /// Si hay busqueda lo filtra por texto.
        /// </summary>
        public async Task<List<MpFacturaCobrable>> ListarFacturasAsync(string? busqueda, int meses)
        {
            // Keeps the lookback window between 1 and 60 months. For example, 0 becomes 1 and 120
            // becomes 60.
            meses = Math.Clamp(meses, 1, 60);
            // The text filter is added only for a non-blank search. Each LIKE uses '@' as its
            // escape character, which matches the escaping applied to the parameter further down.
            // Without a search, @busqueda is still sent but no clause refers to it.
            string filtroTexto = string.IsNullOrWhiteSpace(busqueda)
                ? ""
                : @"AND (fi.BusinessEntityName LIKE '%' + @busqueda + '%' ESCAPE '@'
                            OR be.Name LIKE '%' + @busqueda + '%' ESCAPE '@'
                            OR fr.FiscalMetadataUUID LIKE '%' + @busqueda + '%' ESCAPE '@'
                            OR CAST(fr.DocID AS NVARCHAR(20)) LIKE '%' + @busqueda + '%' ESCAPE '@')";

            // The SQL is a template. Its comment placeholders are replaced below depending on
            // which schema objects exist. It returns at most 300 rows, newest first. DiasVencidos
            // counts days since the invoice date.
            string sql = $@"
SELECT TOP 300
    fr.DocID AS DocumentID, fr.FiscalMetadataUUID AS UUID, fi.DocFolio,
    fi.BusinessEntityName, fi.RFC,
    CONVERT(varchar(10), fi.DocDate, 23) AS FechaFactura,
    DATEDIFF(day, fi.DocDate, GETDATE()) AS DiasVencidos,
    fi.DocTotalAmount AS Total, c.Currency AS Moneda,
    u.Email,
    /*ESTATUS_COBRANZA*/ AS EstatusCobranza
    /*COBRO_COLS*/
FROM dbo.tablaFrdInfo fr WITH (NOLOCK)
JOIN dbo.DocumentInfo fi WITH (NOLOCK) ON fi.DocID = fr.DocID
JOIN dbo.BusinessEntity be WITH (NOLOCK) ON be.ID = fi.BusinessEntityID
JOIN dbo.Catalog c WITH (NOLOCK) ON c.ID = fi.DocCurrencyID
LEFT JOIN dbo.SystemUsers u WITH (NOLOCK) ON u.UserID = be.SalesPersonID
/*COBRO_APPLY*/
WHERE fr.DocumentType = (SELECT TOP 1 dt.ID FROM dbo.doctype dt WITH (NOLOCK) WHERE dt.DocTypeName = 'FACTURA DE INGRESO'
              AND dt.Active = 1)
  AND fr.Frd_IdEstatusTimbrado = N'39A7DD57-9E93-4CDF-88DB-3892771210C2'
  AND fr.FiscalMetadataUUID IS NOT NULL AND be.IsEmpresa = 1
  AND fi.DocDate >= DATEADD(month, -@meses, GETDATE())
  {filtroTexto}
  /*COBRO_FILTRO*/
ORDER BY fi.DocDate DESC";

            await using var db = new SqlConnection(Conn);
            await db.OpenAsync();

            // When the column is missing, a typed NULL is put in its place so the EstatusCobranza
            // alias still exists for mapping.
            bool hayCobranza = await db.ExecuteScalarAsync<int>(SqlExisteColumnaCobranza) == 1;
            sql = sql.Replace("/*ESTATUS_COBRANZA*/",
                hayCobranza ? "fr.Frd_StatusCodigoCobranza" : "CAST(NULL AS nvarchar(50))");

            // When MP_COBRO exists, OUTER APPLY attaches only the newest charge per invoice
            // (highest Id), and the filter hides invoices whose newest charge is 'pagado'. An
            // invoice whose newest charge is cancelled still appears, even if an older one was
            // paid. When the table is missing, all three placeholders become empty and the query
            // lists invoices only.
            bool hayTablaCobro = await db.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN OBJECT_ID(N'dbo.MP_COBRO', N'U') IS NULL THEN 0 ELSE 1 END") == 1;
            sql = sql.Replace("/*COBRO_COLS*/", hayTablaCobro
                        ? @",
    cobro.Id AS CobroId, cobro.Estado, cobro.InitPoint, cobro.FechaPago,
    cobro.PaymentId, cobro.MetodoPago, cobro.FechaCreado, cobro.Monto AS MontoCobro"
                        : "")
                     .Replace("/*COBRO_APPLY*/", hayTablaCobro
                        ? "OUTER APPLY (SELECT TOP 1 * FROM dbo.MP_COBRO x WITH (NOLOCK) WHERE x.DocumentID = fr.DocID ORDER BY x.Id DESC) cobro"
                        : "")
                     .Replace("/*COBRO_FILTRO*/", hayTablaCobro
                        ? "AND (cobro.Id IS NULL OR cobro.Estado <> 'pagado')"
                        : "");

            // Busqueda textual: los comodines del usuario se escapan
            string? patron = busqueda?.Replace("%", "@%").Replace("_", "@_").Replace("[", "@[");
            // The escaped pattern is sent as @busqueda. For example, "10%_a" becomes "10@%@_a", so
            // '%' and '_' match literally. A null search sends null.
            var resultado = (await db.QueryAsync<MpFacturaCobrable>(sql, new { busqueda = patron, meses })).ToList();

            return resultado;
        }

        /// <summary>
        /// Crea (o recupera) el cobro de una factura: re-valida la factura contra la
        /// session activa, crea la Preference en MP y guarda el
        /// registro en MP_COBRO. Idempotente: si ya existe un cobro vigente con el mismo monto lo regresa.
        /// Lanza InvalidOperationException con mensaje listo para mostrar en UI.
        /// </summary>
        public async Task<MpCobro> CrearCobroAsync(int documentId, string usuario)
        {
            // Fails before any connection is opened when the payment client reports that it is not
            // configured.
            if (!_mp.Configurado)
                throw new InvalidOperationException("MercadoPago no esta configurado (falta el AccessToken en appsettings).");

            await using var db = new SqlConnection(Conn);
            await db.OpenAsync();

            // 1) Candado por factura: evita dos cobros simultaneos del mismo documento
            string recurso = $"MP_COBRO_DOC_{documentId}";
            // sp_getapplock returns 0 or 1 when the lock is granted and a negative value on
            // timeout (10 s here) or error. The owner is the session, so the lock is not tied to a
            // transaction. It is held for the rest of this method and released in the finally
            // block on this same connection.
            int guard = await db.ExecuteScalarAsync<int>(
                @"DECLARE @r int;
EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 10000;
SELECT @r;", new { res = recurso });
            // The throw happens before the try block, so a lock that was never granted is never
            // released.
            if (guard < 0)
                throw new InvalidOperationException("Ya se esta generando un cobro para esta factura; intenta de nuevo en unos segundos.");

            try
            {
                // 2) Cobro previo ya pagado o en revision
                string? estadoPrevio = await db.QueryFirstOrDefaultAsync<string>(
                    @"SELECT TOP 1 Estado FROM dbo.MP_COBRO WITH (NOLOCK)
WHERE DocumentID = @documentId AND Estado IN ('pagado', 'revision')
ORDER BY Id DESC", new { documentId });
                if (estadoPrevio != null)
                    throw new InvalidOperationException(estadoPrevio == "pagado"
                        ? "La factura ya tiene un cobro pagado por MercadoPago."
                        : "La factura tiene un cobro en revision; resuelvelo antes de generar otro.");

                // Re-reads the invoice with the same stamping-status value the listing uses, so a
                // document that no longer matches it is reported as not found.
                var factura = await db.QueryFirstOrDefaultAsync<MpFacturaCobrable>(
                    @"SELECT fr.DocID AS DocumentID, fr.FiscalMetadataUUID AS UUID, fi.DocFolio,
       fi.BusinessEntityName, fi.RFC, c.Currency
FROM dbo.tablaFrdInfo fr WITH (NOLOCK)
JOIN dbo.DocumentInfo fi WITH (NOLOCK) ON fi.DocID = fr.DocID
JOIN dbo.Catalog c WITH (NOLOCK) ON c.ID = fi.DocCurrencyID
WHERE fr.DocID = @documentId
  AND fr.Frd_IdEstatusTimbrado = N'39A7DD57-9E93-4CDF-88DB-3892771210C2'", new
                    {
                        documentId
                    });
                if (factura == null)
                    throw new InvalidOperationException("Factura no encontrada.");

                if (string.IsNullOrWhiteSpace(factura.UUID))
                    throw new InvalidOperationException("La factura no tiene timbre fiscal; no se puede cobrar.");

                // Also blocks invoices that the collection-status column already marks as
                // 'Cobrado'.
                bool cobrada = await ExisteCobroEnlace(db, documentId);
                if (cobrada)
                    throw new InvalidOperationException("La factura ya fue cobrada.");

                var currencyTrim = (factura.Currency ?? "").Trim();

                // A blank currency, or one containing "peso" in any case, becomes MXN. Anything
                // else is trimmed and upper-cased: " usd " becomes "USD", which the next check
                // rejects.
                string moneda = string.IsNullOrWhiteSpace(factura.Currency) || currencyTrim
                                     .Contains("peso", StringComparison.OrdinalIgnoreCase) ? "MXN"
                              : currencyTrim.ToUpperInvariant();

                if (moneda != "MXN") // solo pesos
                    throw new InvalidOperationException($"La moneda '{factura.Currency}' no es pesos y no se puede cobrar por este medio.");

                // Null means there was no DocumentInfo row. A balance of one cent or less counts
                // as fully paid.
                decimal? saldo = await SaldoPendienteAsync(db, documentId);
                if (saldo == null)
                    throw new InvalidOperationException("Factura no encontrada.");

                if (saldo.Value <= 0.01m)
                    throw new InvalidOperationException("La factura ya no tiene saldo pendiente.");

                // Math.Round on a decimal rounds half to even by default. For example, 1234.567
                // becomes 1234.57 and 1234.565 becomes 1234.56.
                var montoCobro = Math.Round(saldo.Value, 2);

                // 3) Idempotencia: cobro pendiente vigente con el mismo monto se regresa tal cual
                var existente = await db.QueryFirstOrDefaultAsync<MpCobro>(
                    @"SELECT TOP 1 * FROM dbo.MP_COBRO WITH (NOLOCK)
WHERE DocumentID = @documentId AND Estado = 'pendiente'
ORDER BY Id DESC", new
                    {
                        documentId
                    });
                // Only the newest pending charge is compared. If it still has a link and its
                // amount is within one cent of the current balance, it is returned unchanged and
                // no new preference is created.
                if (existente != null)
                {
                    int vigente = await db.ExecuteScalarAsync<int>(
                        @"SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.MP_COBRO WITH (NOLOCK)
WHERE Id = @Id AND Estado = 'pendiente' AND InitPoint IS NOT NULL) THEN 1 ELSE 0 END",
                        new { existente.Id });
                    if (vigente == 1 && Math.Abs(existente.Monto - montoCobro) <= 0.01m)
                        return existente;

                    // Otherwise every pending charge of the invoice is cancelled, not just the
                    // newest one, so at most one pending charge remains after the insert below.
                    int cancelados = await db.ExecuteAsync(
                        "UPDATE dbo.MP_COBRO SET Estado = 'cancelado' WHERE DocumentID = @documentId AND Estado = 'pendiente'",
                        new { documentId });
                    _log.LogWarning("MP cobro doc {DocumentId}: {Cancelados} cobro(s) pendiente(s) cancelado(s) (monto {MontoAnterior} -> {MontoNuevo})",
                        documentId, cancelados, existente.Monto, montoCobro);
                }

                // 4) Crear preferencia en MP con referencia correlacionable
                string externalRef = $"CFDI-{documentId}-{Guid.NewGuid().ToString("N")[..8]}";
                // The reference has the form CFDI-{documentId}-{8 hex characters}. The webhook
                // later finds the charge by this value. When a redirect base URL and a current
                // request both exist, the request's full display URL is appended as a "host"
                // parameter, using '&' if the base already has a query string and '?' otherwise.
                string? baseUrl = _config["MercadoPago:RedireccionBaseUrl"];
                var req = _http.HttpContext?.Request;
                var reqHost = req?.GetDisplayUrl();
                if (!string.IsNullOrWhiteSpace(baseUrl) && !string.IsNullOrWhiteSpace(reqHost))
                    baseUrl = baseUrl + (baseUrl.Contains('?') ? "&" : "?") + "host=" + Uri.EscapeDataString(reqHost);

                // May be null. It is passed to the provider as is.
                string? notifUrl = _config["MercadoPago:NotificationUrlBase"];

                // The provider preference is created while the lock is still held, and before the
                // row is inserted. The title is the folio and client name, trimmed.
                var pref = await _mp.CrearPreferenciaAsync(
                    $"Factura {factura.DocFolio} — {factura.BusinessEntityName}".Trim(),
                    montoCobro, moneda, externalRef, baseUrl, notifUrl);

                // 5) Guardar el cobro
                int id = await db.ExecuteScalarAsync<int>(
                    @"INSERT INTO dbo.MP_COBRO (DocumentID, Uuid, Folio, Cliente, Rfc, Monto, Moneda, PreferenceId,
                           ExternalReference, InitPoint, Usuario, Estado, FechaCreado)
OUTPUT INSERTED.Id
VALUES (@DocumentID, @Uuid, @Folio, @Cliente, @Rfc, @Monto, @Moneda, @PreferenceId,
        @ExternalReference, @InitPoint, @Usuario, 'pendiente', GETDATE())", new
                    {
                        factura.DocumentID,
                        Uuid = factura.UUID,
                        Folio = factura.DocFolio,
                        Cliente = factura.BusinessEntityName,
                        Rfc = factura.RFC,
                        Monto = montoCobro,
                        Moneda = moneda,
                        PreferenceId = pref.Id,
                        ExternalReference = externalRef,
                        InitPoint = pref.InitPoint,
                        Usuario = usuario
                    });

                // From here on the charge exists both at the provider and in MP_COBRO as
                // 'pendiente'.
                _log.LogInformation("MP cobro {CobroId} registrado: factura {Folio}, monto {Monto}, preference {PreferenceId}",
                    id, factura.DocFolio, montoCobro, pref.Id);

                // The returned object is built from in-memory values. Estado and FechaCreado are
                // not filled in, even though the row has them.
                return new MpCobro
                {
                    Id = id,
                    DocumentID = factura.DocumentID,
                    Uuid = factura.UUID,
                    Folio = factura.DocFolio,
                    Cliente = factura.BusinessEntityName,
                    Rfc = factura.RFC,
                    Monto = montoCobro,
                    Moneda = moneda,
                    PreferenceId = pref.Id,
                    ExternalReference = externalRef,
                    InitPoint = pref.InitPoint
                };
            }
            finally
            {
                // Release errors are swallowed so they cannot replace the result or the exception
                // already leaving the try block.
                try
                {
                    await db.ExecuteAsync(
                        "EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session';",
                        new { res = recurso });
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Indica si la factura ya aparece cobrada en la cobranza de Britevex.
        /// </summary>
        private static async Task<bool> ExisteCobroEnlace(SqlConnection db, int documentId)
        {
            // Without the collection-status column, no invoice is considered collected by this
            // check.
            if (await db.ExecuteScalarAsync<int>(SqlExisteColumnaCobranza) == 0)
                return false;

            return await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM dbo.tablaFrdInfo WITH (NOLOCK)
WHERE DocID = @documentId AND Frd_StatusCodigoCobranza = 'Cobrado'", new { documentId }) > 0;
        }

        /// <summary>Saldo pendiente de la factura; null si la factura no existe.</summary>
        private static async Task<decimal?> SaldoPendienteAsync(SqlConnection db, int documentId)
        {
            // The balance is the total minus the paid amount, with a null paid amount counted as
            // 0. For example, 1000 - 400 = 600. It returns null when the document row is missing.
            return await db.QueryFirstOrDefaultAsync<decimal?>(
                @"SELECT fi.DocTotalAmount - ISNULL(fi.DocPaidAmount, 0)
FROM dbo.DocumentInfo fi WITH (NOLOCK)
WHERE fi.DocID = @documentId", new { documentId });
        }

        /// <summary>
        /// Maps the provider payment status to a charge state, then applies safeguards that can
        /// downgrade an approval to 'revision'. It writes the payment fields unless the charge is
        /// already in revision. Both sync and webhook call it with a charge read beforehand, so it
        /// works on that snapshot.
        /// </summary>
        private async Task ProcesarPagoAsync(SqlConnection db, MpCobro cobro, MpPago pago)
        {
            // Unmapped provider statuses keep the current Estado. For those, the update below only
            // refreshes the payment columns.
            string estado = pago.Status switch
            {
                "approved" => "pagado",
                "rejected" => "rechazado",
                "cancelled" => "cancelado",
                "refunded" => "reembolsado",
                "charged_back" => "reembolsado",
                _ => cobro.Estado
            };

            // Nada que cambiar: el mismo pago ya aplicado
            if (cobro.Estado == "pagado" && cobro.PaymentId == pago.Id && estado == "pagado")
                return;

            // Reverso (devolucion, contracargo o rechazo) de un cobro ya pagado o en revision
            if ((cobro.Estado == "pagado" || cobro.Estado == "revision")
                && (estado == "reembolsado" || estado == "cancelado" || estado == "rechazado"))
            {
                // A reversal is applied only when it belongs to the payment already recorded on
                // the charge. Reversals of other payments are logged and ignored.
                if (cobro.PaymentId != pago.Id)
                {
                    _log.LogWarning("MP cobro {CobroId}: el reverso no corresponde al pago aplicado ({PaymentIdCobro}); estado {Status} del pago {PaymentId} ignorado",
                        cobro.Id, cobro.PaymentId, pago.Status, pago.Id);
                    return;
                }

                // For a reversal only EstadoPagoMp changes. Estado stays 'pagado' or 'revision'
                // for someone to handle by hand.
                int marcados = await db.ExecuteAsync(
                    @"UPDATE dbo.MP_COBRO SET EstadoPagoMp = @Status, FechaActualizado = GETDATE()
WHERE Id = @Id AND PaymentId = @PaymentId",
                    new { pago.Status, cobro.Id, PaymentId = pago.Id });
                if (marcados > 0)
                    _log.LogWarning("MP cobro {CobroId}: el pago {PaymentId} paso a {Status} (fac {Folio}); revisar la cobranza",
                        cobro.Id, pago.Id, pago.Status, cobro.Folio);
                return;
            }

            // An approval on a charge in 'vencido' (in any case) is not applied directly. It goes
            // to revision.
            if (estado == "pagado" && string.Equals(cobro.Estado, "vencido", StringComparison.OrdinalIgnoreCase))
            {
                _log.LogWarning("MP pago {PaymentId} aprobado para el cobro vencido {CobroId} (fac {Folio}); queda en revision",
                    pago.Id, cobro.Id, cobro.Folio);
                estado = "revision";
            }

            // The currency is compared only when the provider sends one. A charge with no currency
            // is compared as MXN.
            if (estado == "pagado" && !string.IsNullOrWhiteSpace(pago.CurrencyId))
            {
                if (!string.Equals(pago.CurrencyId.Trim(), (cobro.Moneda ?? "MXN").Trim(),
                                   StringComparison.OrdinalIgnoreCase))
                {
                    _log.LogWarning("MP pago en moneda {MonedaPago} distinta a la del cobro {MonedaCobro} (cobro {CobroId}); queda en revision",
                        pago.CurrencyId, cobro.Moneda, cobro.Id);
                    estado = "revision";
                }
            }

            // A one-cent tolerance applies. For a charge of 100.00, a payment of 99.98 gives 99.99
            // < 100 and goes to revision, while 99.99 gives 100.00 and stays 'pagado'.
            if (estado == "pagado" && pago.TransactionAmount + 0.01m < cobro.Monto)
            {
                _log.LogWarning("MP pago {Monto} menor al monto del cobro {MontoCobro} (cobro {CobroId}); queda en revision",
                    pago.TransactionAmount, cobro.Monto, cobro.Id);
                estado = "revision";
            }

            // Any refund of at least one cent on an approved payment sends it to revision.
            if (estado == "pagado" && pago.TransactionAmountRefunded > 0.009m)
            {
                _log.LogWarning("MP pago {PaymentId} con devolucion {Devuelto} (cobro {CobroId}); queda en revision",
                    pago.Id, pago.TransactionAmountRefunded, cobro.Id);
                estado = "revision";
            }

            if (estado == "pagado")
            {
                // Another charge of the same invoice already marked 'pagado' means this approval
                // would be a second payment.
                int otrosPagados = await db.ExecuteScalarAsync<int>(
                    @"SELECT COUNT(1) FROM dbo.MP_COBRO WITH (NOLOCK)
WHERE DocumentID = @Doc AND Id <> @Id AND Estado = 'pagado'",
                    new { Doc = cobro.DocumentID, cobro.Id });

                // A failed balance read is logged and leaves the balance null. The decision
                // continues with that null.
                decimal? saldoEnlace = null;
                try
                {
                    saldoEnlace = await SaldoPendienteAsync(db, cobro.DocumentID);
                }
                catch (Exception exLee)
                {
                    _log.LogWarning(exLee, "MP cobro {DocID}: no se pudo leer el saldo de la factura", cobro.DocumentID);
                }

                bool cobrada = false;
                try
                {
                    // The invoice counts as collected when its document row exists but no balance
                    // could be obtained, or when the collection-status column says 'Cobrado'. If
                    // this check throws, cobrada stays false.
                    cobrada = (await db.ExecuteScalarAsync<int>(
                                  "SELECT COUNT(1) FROM dbo.DocumentInfo WITH (NOLOCK) WHERE DocID = @Doc",
                                  new { Doc = cobro.DocumentID }) > 0 && !saldoEnlace.HasValue)
                              || await ExisteCobroEnlace(db, cobro.DocumentID);
                }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "MP cobro {DocID}: no se pudo verificar la cobranza de la factura", cobro.DocumentID);
                }

                if (cobrada)
                    _log.LogWarning("MP pago {PaymentId}: la factura {Folio} ya figura cobrada", pago.Id, cobro.Folio);

                // Any of these signs of prior collection turns the approval into revision instead
                // of 'pagado'.
                if (cobrada || otrosPagados > 0 || (saldoEnlace.HasValue && saldoEnlace.Value <= 0.01m))
                {
                    _log.LogWarning("MP pago {PaymentId} de la factura {Folio} queda en revision (otros pagados {OtrosPagados}, saldo {Saldo})",
                        pago.Id, cobro.Folio, otrosPagados, saldoEnlace);
                    estado = "revision";
                }
            }

            // Un cobro en revision no se toca automaticamente
            if (cobro.Estado == "revision")
            {
                // This is reached after the checks above, so a charge already in revision only
                // gets a log entry and its row is left unchanged.
                _log.LogInformation("MP cobro {CobroId} en revision; estado {Status} del pago {PaymentId} no aplicado",
                    cobro.Id, pago.Status, pago.Id);
                return;
            }

            // The "Estado <> 'revision'" condition also protects a row that moved to revision
            // after it was read. Metodo joins the type and method and trims the slashes:
            // "credit_card" and "visa" give "credit_card/visa", and a missing type gives "visa".
            int filas = await db.ExecuteAsync(
                @"UPDATE dbo.MP_COBRO
SET Estado = @estado, PaymentId = @PaymentId, EstadoPagoMp = @Status, MetodoPago = @Metodo,
    MontoPagado = @MontoPagado, FechaPago = @FechaPago, FechaActualizado = GETDATE()
WHERE Id = @Id AND Estado <> 'revision'", new
                {
                    estado,
                    PaymentId = pago.Id,
                    pago.Status,
                    Metodo = string.Concat(pago.PaymentTypeId, "/", pago.PaymentMethodId).Trim('/'),
                    MontoPagado = pago.TransactionAmount,
                    FechaPago = pago.DateApproved,
                    cobro.Id
                });

            // Zero rows means the row no longer exists or was put in revision since it was read.
            if (filas == 0)
                _log.LogInformation("MP cobro {CobroId}: sin cambios para el pago {PaymentId}", cobro.Id, pago.Id);
            else
                _log.LogInformation("MP cobro {CobroId} -> {Estado} (pago {PaymentId}, {Metodo})",
                    cobro.Id, estado, pago.Id, pago.PaymentTypeId);
        }

        /// <summary>
        /// Busca en MP los pagos de la referencia del cobro y aplica el aprobado
        /// (o el primero encontrado). Regresa el cobro actualizado.
        /// </summary>
        public async Task<MpCobro?> SincronizarCobroAsync(int cobroId)
        {
            // The connection is not opened explicitly. Dapper opens and closes a closed connection
            // around each call.
            await using var db = new SqlConnection(Conn);
            // The variable pago holds the MP_COBRO row, not a provider payment.
            var pago = await db.QueryFirstOrDefaultAsync<MpCobro>(
                SqlLeerCobro, new { cobroId });

            if (pago == null) return null;
            var pagos = await _mp.BuscarPagosPorReferenciaAsync(pago.ExternalReference);
            // An approved payment for the reference is preferred. Otherwise the first payment
            // returned is used. If there are no payments, nothing is processed and the row is
            // simply re-read.
            var pagoaprobado = pagos.FirstOrDefault(p => p.Status == "approved")
                               ?? pagos.FirstOrDefault();

            if (pagoaprobado != null)
                await ProcesarPagoAsync(db, pago, pagoaprobado);

            // Re-reads the row so the caller sees what was actually stored, including a downgrade
            // to revision or no change.
            return await db.QueryFirstOrDefaultAsync<MpCobro>(
                SqlLeerCobro, new { cobroId });
        }

        /// <summary>
        /// Procesa una notificacion webhook: si la referencia externa corresponde
        /// a un cobro nuestro, consulta el pago en MP y actualiza el cobro.
        /// </summary>
        public async Task<bool> ProcesarPagoWebhookAsync(long paymentId)
        {
            // The payment is fetched from the provider by its id instead of trusting the
            // notification body. A missing payment or an empty external reference makes the method
            // return false without touching the database.
            var pago = await _mp.ObtenerPagoAsync(paymentId);
            if (pago == null || string.IsNullOrEmpty(pago.ExternalReference))
                return false;

            await using var db = new SqlConnection(Conn);
            // Uses the newest charge with that external reference.
            var mpCobro = await db.QueryFirstOrDefaultAsync<MpCobro>(
                "SELECT TOP 1 * FROM dbo.MP_COBRO WITH (NOLOCK) WHERE ExternalReference = @r ORDER BY Id DESC",
                new { r = pago.ExternalReference });
            if (mpCobro == null)
            {
                _log.LogWarning("MP webhook: pago {PaymentId} con referencia {Referencia} sin cobro registrado",
                    paymentId, pago.ExternalReference);
                return false;
            }

            // Returns true whenever a matching charge exists, even if ProcesarPagoAsync ended up
            // changing nothing.
            await ProcesarPagoAsync(db, mpCobro, pago);
            return true;
        }

        /// <summary>
        /// Valida la firma HMAC del webhook de MP (cabecera x-signature), segun
        /// https://www.mercadopago.com.mx/developers/es/docs/your-integrations/notifications/webhooks:
        /// el manifiesto firmado es `id:{dataIdLowercase};request-id:{xRequestId};ts:{ts};`
        /// y se firma con el secreto de la aplicacion. Comparacion de tiempo constante + ventana
        /// anti-replay de 5 min. Sin secreto configurado solo se acepta en entorno de desarrollo.
        /// </summary>
        public bool ValidarFirmaWebhook(string? xSignature, string? xRequestId, string? dataId)
        {
            // Without a secret no signature check is done: every call is accepted in Development
            // and rejected everywhere else.
            var secreto = (_config["MercadoPago:WebhookSecret"] ?? "").Trim();
            if (string.IsNullOrWhiteSpace(secreto))
                return _env.IsDevelopment();

            if (string.IsNullOrWhiteSpace(xSignature)) return false;

            string? ts = null, v1 = null;
            // The header is a comma-separated list of key=value parts. Only ts and v1 are read,
            // other keys and malformed parts are skipped, and Split('=', 2) keeps any '=' inside a
            // value.
            foreach (var parte in xSignature.Split(','))
            {
                var kv = parte.Split('=', 2);
                if (kv.Length != 2) continue;
                if (kv[0].Trim() == "ts") ts = kv[1].Trim();
                else if (kv[0].Trim() == "v1") v1 = kv[1].Trim();
            }
            if (ts == null || v1 == null) return false;

            // Anti-replay: MP envia ts en milisegundos unix; aceptamos tambien segundos.
            if (!long.TryParse(ts, out var tsNum) || tsNum <= 0) return false;
            // Values below 100000000000 are treated as seconds. A 10-digit seconds value is
            // multiplied by 1000, and a 13-digit millisecond value is left as is.
            if (tsNum < 100000000000) tsNum *= 1000; // segundos -> milisegundos
            var ahora = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            // The window is 300000 ms in either direction around the server's UTC clock.
            if (Math.Abs(ahora - tsNum) > 5L * 60 * 1000) // +-5 min de margen anti-replay
            {
                _log.LogWarning("MP webhook: ts {Ts} fuera de la ventana anti-replay (ahora {Ahora})", tsNum, ahora);
                return false;
            }

            // The manifest uses the ts text exactly as received, not the normalised number. A null
            // dataId gives "id:;".
            string manifest = $"id:{dataId?.ToLowerInvariant()};request-id:{xRequestId};ts:{ts};";
            using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secreto));
            // The HMAC-SHA256 result is lower-case hex and is compared with the lower-cased v1.
            // FixedTimeEquals returns false when the lengths differ.
            var hash = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(manifest))).ToLowerInvariant();
            return CryptographicOperations.FixedTimeEquals(
                Encoding.UTF8.GetBytes(hash), Encoding.UTF8.GetBytes(v1.ToLowerInvariant()));
        }

        public async Task<(bool ok, string mensaje)> EnviarLinkAsync(int cobroId, string canal, string? destino,
             string? usuario, string? ip, SmtpEmailService smtp, IWhatsAppService wa)
        {
            // Channel names are matched case-insensitively after trimming. Only "email" and
            // "whatsapp" are accepted.
            canal = (canal ?? "").Trim().ToLowerInvariant();
            if (canal != "email" && canal != "whatsapp")
                return (false, "Canal de envio no valido.");

            await using var db = new SqlConnection(Conn);
            var cobro = await db.QueryFirstOrDefaultAsync<MpCobro>(
                SqlLeerCobro, new { cobroId });
            if (cobro == null) return (false, "Cobro no encontrado.");
            // Only 'pendiente' charges are sent, compared in any case.
            if (!string.Equals(cobro.Estado, "pendiente", StringComparison.OrdinalIgnoreCase))
                return (false, "El cobro esta en estado '" + cobro.Estado + "'; solo se envian cobros pendientes.");
            // The stored link must be an absolute https URI before it is put in a message.
            if (string.IsNullOrWhiteSpace(cobro.InitPoint)
                || !Uri.TryCreate(cobro.InitPoint, UriKind.Absolute, out var uriLink)
                || uriLink.Scheme != Uri.UriSchemeHttps)
                return (false, "El link de pago del cobro no es valido.");

            // The checks run in this order: missing invoice, already collected, no balance left,
            // and balance different from the charge. For example, a balance of 450.00 against a
            // charge of 500.00 is rejected, while 500.004 rounds to 500.00 and passes.
            decimal? saldo = await SaldoPendienteAsync(db, cobro.DocumentID);
            if (saldo == null) return (false, "Factura no encontrada.");
            bool cobrada = await ExisteCobroEnlace(db, cobro.DocumentID);
            if (cobrada)
                return (false, "La factura ya fue cobrada.");
            if (saldo.Value <= 0.01m)
                return (false, "La factura ya no tiene saldo pendiente.");
            if (Math.Abs(Math.Round(saldo.Value, 2) - cobro.Monto) > 0.01m)
                return (false, $"El saldo de la factura ({saldo.Value:N2}) no coincide con el monto del cobro ({cobro.Monto:N2}); genera un cobro nuevo.");

            // If the invoice has no business entity row, the tuple is default and every contact
            // field is null.
            var usr = await db.QueryFirstOrDefaultAsync<(string? Email, string? Movil, string? EmailAlterno, string? Telefono)>(
                @"SELECT be.Email, be.Movil, be.EmailAlterno, be.Telefono
FROM dbo.DocumentInfo fi WITH (NOLOCK)
JOIN dbo.BusinessEntity be WITH (NOLOCK) ON be.ID = fi.BusinessEntityID
WHERE fi.DocID = @doc", new { doc = cobro.DocumentID });

            // Uses es-MX number format. For example, 1234.5 becomes "1,234.50".
            string montoFmt = cobro.Monto.ToString("N2", new System.Globalization.CultureInfo("es-MX"));
            bool ok;
            string dest;
            if (canal == "email")
            {
                string? rEmail = !string.IsNullOrWhiteSpace(destino) ? destino
                                 : !string.IsNullOrWhiteSpace(usr.Email) ? usr.Email : usr.EmailAlterno;
                dest = (rEmail ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(x => x.Trim()).FirstOrDefault() ?? "";
                if (!ValidaEmail(dest))
                    return (false, string.IsNullOrWhiteSpace(destino)
                        ? "El cliente no tiene un correo valido registrado."
                        : "El correo capturado no es valido.");

                string asunto = "Link de pago de la factura " + cobro.Folio;
                // Every inserted value, including the link, is HTML-encoded in the HTML body. The
                // plain-text body uses the raw values.
                string html = $"<p>Estimado(a) {WebUtility.HtmlEncode(cobro.Cliente)}:</p><p>Le compartimos el link de pago de la factura <b>{WebUtility.HtmlEncode(cobro.Folio)}</b> por <b>${WebUtility.HtmlEncode(montoFmt)} {WebUtility.HtmlEncode(cobro.Moneda)}</b>.</p><p><a href=\"{WebUtility.HtmlEncode(cobro.InitPoint)}\">Pagar ahora</a></p><p>Si el enlace no abre, copie esta direccion en su navegador: {WebUtility.HtmlEncode(cobro.InitPoint)}</p>";
                string text = $"Factura {cobro.Folio}: ${montoFmt} {cobro.Moneda}. Link de pago: {cobro.InitPoint}";

                try
                {
                    // Si la cuenta del usuario falla cae a la cuenta de sistema.
                    ok = await smtp.EnviarConCuentaOSistemaAsync(null, dest, asunto, html, text);
                }
                catch (Exception ex)
                {
                    _log.LogError(ex, "MP cobro {CobroId}: fallo el envio del link por correo", cobroId);
                    ok = false;
                }
            }
            else
            {
                // A template name is required. The language defaults to es_MX when not configured.
                string nombre = (_config["WhatsApp:PlantillaLinkPago"] ?? "").Trim();
                if (string.IsNullOrEmpty(nombre))
                    return (false, "No hay plantilla de WhatsApp configurada para el link de pago.");
                string idioma = (_config["WhatsApp:PlantillaIdioma"] ?? "es_MX").Trim();

                // The phone comes from the captured destination if there is one, then Movil, then
                // Telefono.
                string tel = (!string.IsNullOrWhiteSpace(destino) ? destino
                              : !string.IsNullOrWhiteSpace(usr.Movil) ? usr.Movil : usr.Telefono) ?? "";

                // Only digits are kept, and a 10-digit number gets "52" in front. For example,
                // "123-456-7890" becomes "521234567890". Lengths from 11 to 16 digits are
                // accepted.
                string digitos = new string(tel.Where(char.IsDigit).ToArray());
                if (digitos.Length == 10) digitos = "52" + digitos;
                if (digitos.Length < 11 || digitos.Length > 16)
                    return (false, string.IsNullOrWhiteSpace(destino)
                        ? "El cliente no tiene un telefono movil valido registrado."
                        : "El telefono capturado no es valido.");
                dest = digitos;

                // Variables en orden: {{1}} cliente {{2}} folio {{3}} monto {{4}} url
                try
                {
                    // The arguments follow the template's variable order given in the comment
                    // above. The amount is sent with a "$" prefix.
                    ok = await wa.SendTemplateMessageAsync(
                        dest, nombre, idioma, new[] { cobro.Cliente ?? "", cobro.Folio ?? "", "$" + montoFmt, cobro.InitPoint });
                }
                catch (Exception ex)
                {
                    _log.LogError(ex, "MP cobro {CobroId}: fallo el envio del link por WhatsApp", cobroId);
                    ok = false;
                }
            }

            try
            {
                // Every attempt is audited, successful or failed, with the destination masked and
                // a note saying whether it was captured or came from the client's data. If the
                // audit write fails, the error is only logged and the send result is still
                // returned.
                await Auditoria.RegistrarAsync(db, usuario,
                    "MP cobro",
                    $"Cobro {cobroId} (fac {cobro.Folio}, doc {cobro.DocumentID}, {cobro.Monto:N2}) link por {canal} a {Enmascara(dest)} ({(string.IsNullOrWhiteSpace(destino) ? "dato del cliente" : "capturado")}): {(ok ? "enviado" : "FALLO")}",
                    ip);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "MP cobro {CobroId}: no se pudo escribir la auditoria del envio", cobroId);
            }

            // The destination in the success message is masked the same way as in the audit entry.
            return ok
                ? (true, canal == "email"
                    ? "Link enviado por correo a " + Enmascara(dest) + "."
                    : "Link enviado por WhatsApp a " + Enmascara(dest) + ".")
                : (false, canal == "email"
                    ? "No se pudo enviar el correo con el link de pago."
                    : "No se pudo enviar el WhatsApp con el link de pago.");
        }

        private static bool ValidaEmail(string s) //formato validacion antes de enviar
        {
            if (string.IsNullOrWhiteSpace(s) || s.Length > 254) return false;
            try { return new MailAddress(s).Address == s && s.Contains('.'); }
            catch { return false; }
        }

        private static string Enmascara(string? s)
        {
            if (string.IsNullOrEmpty(s)) return "";
            int arroba = s.IndexOf('@');
            if (arroba > 0)
                return string.Concat(arroba <= 2 ? s.Substring(0, 1) : s.Substring(0, 2), "***", s.Substring(arroba));
            if (s.Length > 4)
                return new string('*', s.Length - 4) + s.Substring(s.Length - 4);
            return "****";
        }

        /// <summary>
        /// Each call creates a new bridge client with a 60-second timeout.
        /// </summary>
        private HttpClient CrearClienteBridge() => _bridge.Create(TimeSpan.FromSeconds(60));

        /// <summary>
        /// Returns the trimmed text, or an empty string for null.
        /// </summary>
        internal static string Recortar(string? s) => (s ?? "").Trim();
    }
}
