/*
 * Turns a paid payment-link charge into a financial operation on its invoice by posting a payment
 * to an internal HTTP service, and stores and reads the settings that drive that step.
 * RegistrarAsync opens its own connection and takes a per-charge application lock.
 * RegistrarInternoAsync then checks the charge, the invoice and the deposit account, sends the
 * payment and links the returned operation ID back to the charge row. The settings live in a
 * single row with Id 1, written by GuardarConfigAsync and read by LeerConfigAsync. Every entry
 * point first calls ListoAsync and stops with a message if the schema lacks the needed column.
 */
using System.Globalization;
using System.Text;
using System.Net.Http.Headers;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

/// <summary>
/// Stateless helpers that share the allowed payment-form set and the charge and invoice tables.
/// Failures come back as messages inside results rather than as exceptions, except for database
/// errors in the main path.
/// </summary>
public static class MpRegistroCobro
{
    // Forma de pago SAT de la liga.
    public const string FORMA_INTERMEDIARIO = "31";

    /// <summary>
    /// The allowed SAT payment forms, compared case-insensitively. Both the saved setting and the
    /// form used at registration time are checked against this set.
    /// </summary>
    private static readonly HashSet<string> FormasPermitidas = new(StringComparer.OrdinalIgnoreCase)
    {
        "01", "03", "04", "28", FORMA_INTERMEDIARIO, "99"
    };

    // Mapear método MP a forma SAT (catálogo c_FormaPago).
    public static string FormaPorMetodo(string metodo)
    {
        // Only the text before the first underscore counts, so "debvisa_x" becomes "debvisa" and
        // maps to "28". A null or unknown method falls through to "99".
        var m = (metodo ?? "").Split('_')[0].Trim().ToLowerInvariant();
        if (m is "debvisa" or "debmaster" or "debamex") return "28";
        if (m is "credvisa" or "credmaster" or "credamex" or "master") return "04";
        if (m is "transfer") return "03";
        if (m is "cash") return "01";
        return "99"; // otros / desconocido
    }

    /// <summary>
    /// Returns true only when the charge table already has the FinancialOperationID column; callers
    /// use it to refuse work on an unmigrated database.
    /// </summary>
    public static async Task<bool> ListoAsync(SqlConnection db) =>
        await db.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN COL_LENGTH('EnlaceComercialPro.CobroMercadoPago', 'FinancialOperationID') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>Lee la config de cobro.</summary>
    public static async Task<MpConfigCobro> LeerConfigAsync(SqlConnection db)
    {
        // On an unmigrated schema this returns a config with Listo false and skips the query, so
        // callers can test Listo instead of catching a missing-table error.
        if (!await ListoAsync(db))
            return new MpConfigCobro { Listo = false };
        // A missing row yields a default object, so a fresh install still reads as ready but with
        // empty settings.
        var cfg = await db.QueryFirstOrDefaultAsync<MpConfigCobro>(
            "SELECT TOP 1 * FROM EnlaceComercialPro.MercadoPagoCobroConfig WHERE Id = 1") ?? new MpConfigCobro();
        cfg.Listo = true;
        return cfg;
    }

    /// <summary>
    /// Lists the active accounts of entity 1, newest first, with currency and bank names joined in.
    /// The LEFT JOINs keep accounts that have no currency or bank.
    /// </summary>
    public static async Task<List<MpCuentaBancaria>> CuentasAsync(SqlConnection db) => (await db.QueryAsync<MpCuentaBancaria>(
            """
            SELECT ba.ID, ba.EntityID, ba.BankName, ba.InterbankKey, ba.BankAccountNumber,
                   c.NameE, bk.Name AS Banco
            FROM dbo.BusinessAccount ba
            LEFT JOIN dbo.Currency c ON c.ID = ba.CurrencyID
            LEFT JOIN dbo.CatBanks bk ON bk.ID = ba.BankID
            WHERE ba.[Status] = 1 AND ba.EntityID = 1
            ORDER BY ba.ID DESC
            """)).ToList();

    /// <summary>
    /// Valida y guarda la config de cobro. Devuelve null si todo bien, o el mensaje de error.
    /// FinancialEntityID elige la cuenta bancaria del depósito.
    /// </summary>
    public static async Task<string?> GuardarConfigAsync(SqlConnection db, MpConfigGuardarReq req, string usuario, string ip)
    {
        // The form code is trimmed and upper-cased before the check, so " 03 " is saved as "03";
        // anything outside FormasPermitidas is rejected.
        if (!await ListoAsync(db)) return "La base de datos no está migrada. Ejecuta el upgrade 2026.07.1115.";
        var fp = (req.FormaPago ?? "").Trim().ToUpperInvariant();
        if (fp != "99" && !FormasPermitidas.Contains(fp))
            return "Forma de pago no permitida (use 31 o un 0xx abierto).";

        // Both null and non-positive IDs count as no account. A positive ID must match an active
        // account of entity 1, the same filter CuentasAsync uses.
        if (req.FinancialEntityID is > 0)
        {
            var existe = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.BusinessAccount WHERE ID = @fe AND [Status] = 1 AND EntityID = 1",
                new { fe = req.FinancialEntityID.Value });
            if (existe == 0) return "La cuenta bancaria seleccionada no existe o está inactiva.";
        }
        else
        {
            // Normalises 0 or negative IDs to null so the saved row stores NULL rather than an
            // invalid ID.
            req.FinancialEntityID = null;
        }
        // Automatic registration needs an explicit deposit account, while manual use may leave it
        // empty and rely on the fallback in RegistrarInternoAsync.
        if (req.RegistroAutomatico && req.FinancialEntityID == null)
            return "Selecciona la cuenta bancaria del depósito (requerida para el registro automático).";

        // The MERGE keyed on Id 1 upserts the single settings row, so repeated saves update it
        // instead of adding rows.
        await db.ExecuteAsync("""
            MERGE EnlaceComercialPro.MercadoPagoCobroConfig AS t
            USING (SELECT 1 AS Id) AS s ON t.Id = s.Id
            WHEN MATCHED THEN UPDATE SET RegistroAutomatico=@auto, FinancialEntityID=@fe,
                 FormaPago=@fp, UpdatedBy=@u, UpdatedAt=SYSUTCDATETIME()
            WHEN NOT MATCHED THEN INSERT (Id, RegistroAutomatico, FinancialEntityID, FormaPago, UpdatedBy, UpdatedAt)
                 VALUES (1, @auto, @fe, @fp, @u, SYSUTCDATETIME());
            """, new { auto = req.RegistroAutomatico, fe = req.FinancialEntityID, fp,
                       u = Trunc(usuario, 100) });

        // The audit insert is best-effort: a failure here is swallowed so an already-saved config
        // is still reported as success.
        try { await db.ExecuteAsync("""INSERT INTO dbo.Log(Usuario,Proceso,Accion,Computadora,Fecha) VALUES (@u,@p,@a,@ip,GETDATE())""",
            new { u = usuario, p = "MP_CONFIG_COBRO",
                  a = $"auto={req.RegistroAutomatico} cuenta={req.FinancialEntityID} forma={fp}", ip });
        } catch { }
        return null;
    }

    /// <summary>
    /// Registra el cobro pagado como operación financiera, bajo un candado por cobro.
    /// </summary>
    public static async Task<MpRegistroResultado> RegistrarAsync(string conn, Func<HttpClient> bridge, int cobroId,
        string usuario, string ip, ILogger log, CancellationToken ct = default)
    {
        // The method owns this connection, because the session-owned lock below is tied to it and
        // is released before disposal.
        using var db = new SqlConnection(conn);
        await db.OpenAsync(ct);
        if (!await ListoAsync(db))
            return new MpRegistroResultado { Mensaje = "La base de datos no está migrada. Ejecuta el upgrade 2026.07.1115." };

        // The lock name holds the charge ID, so different charges register in parallel while two
        // requests for the same charge exclude each other.
        var recurso = $"MP_REGISTRO_COBRO_{cobroId}";
        // sp_getapplock with timeout 0 does not wait and returns a negative code when the lock is
        // already held, so a concurrent second request gets the "already registering" message at
        // once.
        if (await db.ExecuteScalarAsync<int>(
                "DECLARE @r INT; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
                new { res = recurso }) < 0)
            return new MpRegistroResultado { Mensaje = "El cobro ya se está registrando; intenta de nuevo en un momento." };

        try
        {
            var r = await RegistrarInternoAsync(db, bridge, cobroId, usuario, log, ct);
            try
            {
                // An existing registration (YaRegistrado) leaves ErrorRegistro untouched. A fresh
                // success clears it, and a failure stores the message cut to 500 characters.
                if (r.Ok && !r.YaRegistrado)
                    await db.ExecuteAsync(
                        "UPDATE EnlaceComercialPro.CobroMercadoPago SET ErrorRegistro = NULL WHERE Id = @cobroId",
                        new { cobroId });
                else if (!r.Ok)
                    await db.ExecuteAsync(
                        "UPDATE EnlaceComercialPro.CobroMercadoPago SET ErrorRegistro = @m WHERE Id = @cobroId",
                        new { cobroId, m = Trunc(r.Mensaje, 500) });

                // Idempotent repeats are not written to the audit log. Errors while saving the
                // outcome are only logged, so the caller still gets the real result.
                if (!r.YaRegistrado)
                    await db.ExecuteAsync("""INSERT INTO dbo.Log(Usuario,Proceso,Accion,Computadora,Fecha) VALUES (@u,@p,@a,@ip,GETDATE())""",
                        new { u = usuario, p = "MP_REGISTRO_COBRO",
                              a = $"cobro={cobroId} resultado={(r.Ok ? "OK" : "ERROR")} operacion={r.FinancialOperationID} mensaje={r.Mensaje}", ip });
            }
            catch (Exception ex)
            {
                log.LogWarning(ex, "No se pudo guardar el resultado del registro del cobro MP {CobroId}", cobroId);
            }
            return r;
        }
        finally
        {
            // Releases the session lock on every path, including exceptions. A failed release is
            // ignored, and closing the connection also ends a session-owned lock.
            try
            {
                await db.ExecuteAsync("EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session';", new { res = recurso });
            }
            catch { }
        }
    }

    private static async Task<MpRegistroResultado> RegistrarInternoAsync(SqlConnection db, Func<HttpClient> bridge, int cobroId,
        string usuario, ILogger log, CancellationToken ct)
    {
        // Returns early with a message, not an exception, for each business rule. Only a charge
        // whose state is "approved" and that has a positive payment ID reaches registration.
        var cobro = await db.QueryFirstOrDefaultAsync<CobroFila>(
            """
            SELECT Id, DocumentID, Folio, Monto, Estado, PaymentId, MetodoPago, MontoPagado, FechaPago, FinancialOperationID
            FROM EnlaceComercialPro.CobroMercadoPago
            WHERE Id = @cobroId
            """, new { cobroId });
        if (cobro == null)
            return new MpRegistroResultado { Mensaje = "El cobro no existe." };
        // The state comparison ignores case, but the "pending" wording applies only to the exact
        // lower-case value; every other state gets the generic message naming it.
        if (!string.Equals(cobro.Estado, "approved", StringComparison.OrdinalIgnoreCase))
            return new MpRegistroResultado
            {
                Mensaje = cobro.Estado == "pending"
                    ? "El cobro aún no ha sido pagado."
                    : "El cobro está en estado '" + cobro.Estado + "'; solo se registran cobros aprobados."
            };
        if (cobro.PaymentId is not > 0)
            return new MpRegistroResultado { Mensaje = "El cobro no tiene un pago de Mercado Pago asociado." };
        var paymentId = cobro.PaymentId.Value;

        // First duplicate guard: a stored operation ID counts only while that operation is still
        // active (Status 1). An inactive one falls through so the payment can be registered again.
        if (cobro.FinancialOperationID is long foPrevio && foPrevio > 0)
        {
            var vigente = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.FinancialOperation WHERE ID = @fo AND [Status] = 1",
                new { fo = foPrevio });
            if (vigente > 0)
                return new MpRegistroResultado
                {
                    Ok = true, YaRegistrado = true, FinancialOperationID = foPrevio,
                    Mensaje = "El cobro ya estaba registrado."
                };
        }

        // Second duplicate guard: the reference is derived from the payment ID, e.g. payment 12345
        // gives "MP-12345". An active operation with that reference, perhaps from an earlier run
        // that failed to save its link, is attached to the charge instead of posting again.
        var referencia = "MP-" + paymentId.ToString(CultureInfo.InvariantCulture);
        var existente = await db.QueryFirstOrDefaultAsync<long?>(
            "SELECT TOP 1 ID FROM dbo.FinancialOperation WHERE Reference = @referencia AND [Status] = 1 ORDER BY ID DESC",
            new { referencia });
        if (existente is long foExistente && foExistente > 0)
        {
            await db.ExecuteAsync(
                """
                UPDATE EnlaceComercialPro.CobroMercadoPago
                SET FinancialOperationID = @fo, RegistradoPor = @u, RegistradoAt = SYSUTCDATETIME()
                WHERE Id = @cobroId
                """, new { fo = foExistente, u = Trunc(usuario, 100), cobroId });
            return new MpRegistroResultado
            {
                Ok = true, FinancialOperationID = foExistente,
                Mensaje = "El pago ya existía como operación financiera; se vinculó al cobro."
            };
        }

        // The invoice query adapts to the schema: without the CancelacionEnProceso column it
        // reports 0 for that flag and drops the Cancelado filter.
        var conCancelacion = await db.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN COL_LENGTH('dbo.Document', 'CancelacionEnProceso') IS NULL THEN 0 ELSE 1 END") == 1;
        var factura = await db.QueryFirstOrDefaultAsync<FacturaFila>(
            $"""
            SELECT d.BusinessEntityID, ISNULL(d.Folio, '') AS Folio, ISNULL(d.UUID, '') AS Uuid,
                   ISNULL(d.PaymentMethod, '') AS MetodoPago,
                   {(conCancelacion ? "ISNULL(d.CancelacionEnProceso, 0)" : "0")} AS CancelacionEnProceso,
                   d.Balance AS Saldo
            FROM dbo.Document d
            WHERE d.ID = @doc{(conCancelacion ? " AND ISNULL(d.Cancelado, 0) = 0" : "")}
            """, new { doc = cobro.DocumentID });

        // The folio in messages prefers the invoice's own folio, then the charge's folio, then the
        // document ID as text.
        var folio = !string.IsNullOrWhiteSpace(factura?.Folio)
            ? factura.Folio
            : cobro.Folio ?? cobro.DocumentID.ToString(CultureInfo.InvariantCulture);

        // A null Saldo covers both no matching invoice row and a row whose Balance is NULL; both
        // are treated as missing or cancelled.
        if (factura?.Saldo == null)
            return new MpRegistroResultado { Mensaje = "La factura " + folio + " no existe o está cancelada." };
        if (string.IsNullOrWhiteSpace(factura.Uuid))
            return new MpRegistroResultado { Mensaje = "La factura " + folio + " no está timbrada." };
        if (factura.CancelacionEnProceso == 1)
            return new MpRegistroResultado { Mensaje = "La factura " + folio + " tiene una cancelación en proceso." };
        // Only invoices with method PPD are accepted, after trimming and ignoring case; an empty
        // method is shown as "(vacío)".
        if (!string.Equals(factura.MetodoPago.Trim(), "PPD", StringComparison.OrdinalIgnoreCase))
            return new MpRegistroResultado
            {
                Mensaje = $"La factura {folio} tiene método de pago {(string.IsNullOrWhiteSpace(factura.MetodoPago) ? "(vacío)" : factura.MetodoPago.Trim())}; solo se registran cobros de facturas PPD."
            };

        var monto = Math.Round(cobro.Monto, 2);
        if (monto <= 0m)
            return new MpRegistroResultado { Mensaje = "El monto del cobro no es válido." };
        // One cent of tolerance: with a balance of 100.00, a charge of 100.01 passes and 100.02 is
        // rejected. A balance of 0.01 or less gives the "no pending balance" message instead.
        if (factura.Saldo.Value + 0.01m < monto)
            return new MpRegistroResultado
            {
                Mensaje = !(factura.Saldo.Value <= 0.01m)
                    ? $"El saldo de la factura {folio} ({factura.Saldo.Value:N2}) es menor que el cobro ({monto:N2})."
                    : "La factura " + folio + " ya no tiene saldo pendiente."
            };

        // The configured account must still be active. With none configured, the newest active
        // account of entity 1 (highest ID) is used. If neither exists, registration stops.
        var cfg = await LeerConfigAsync(db);
        var cuentaId = cfg.FinancialEntityID.GetValueOrDefault();
        if (cuentaId > 0 && await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.BusinessAccount WHERE ID = @cuenta AND [Status] = 1 AND EntityID = 1",
                new { cuenta = cuentaId }) == 0)
            return new MpRegistroResultado { Mensaje = "La cuenta bancaria configurada no existe o está inactiva." };
        if (cuentaId <= 0)
            cuentaId = (await db.ExecuteScalarAsync<long?>(
                "SELECT TOP 1 ID FROM dbo.BusinessAccount WHERE [Status] = 1 AND EntityID = 1 ORDER BY ID DESC")).GetValueOrDefault();
        if (cuentaId <= 0)
            return new MpRegistroResultado { Mensaje = "No hay una cuenta bancaria activa para el depósito." };

        // A setting of "99" means derive the form from the charge's payment method. A stored form
        // outside FormasPermitidas, or a null one, also falls back to "99".
        var formaPago = string.Equals(cfg.FormaPago, "99", StringComparison.OrdinalIgnoreCase)
            ? FormaPorMetodo(cobro.MetodoPago)
            : FormasPermitidas.Contains(cfg.FormaPago ?? "") ? cfg.FormaPago : "99";

        // A missing payment date uses the current local time, and a future date is clamped to now,
        // so the payload date is never later than today.
        var fecha = cobro.FechaPago ?? DateTime.Now;
        if (fecha > DateTime.Now) fecha = DateTime.Now;

        // The payload applies the whole rounded amount to this one invoice, and the account ID is
        // sent as a string under bancoId.
        var payload = new
        {
            clienteId = factura.BusinessEntityID,
            monto,
            referencia,
            fechaPago = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            facturas = new[] { new { folio, documentId = (long)cobro.DocumentID, monto } },
            formaPago,
            monedaId = 3,
            tipoCambio = 1,
            bancoId = cuentaId.ToString(CultureInfo.InvariantCulture)
        };

        string cuerpo;
        bool httpOk;
        try
        {
            // The client comes from the bridge factory and is disposed after the call. The
            // relative path needs that client to carry a base address. Network errors and
            // timeouts, including the 60-second limit, become a "could not contact" message.
            using var http = bridge();
            http.Timeout = TimeSpan.FromSeconds(60);
            var resp = await http.PostAsync("api/finanzas/pagos",
                new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json"), ct);
            cuerpo = await resp.Content.ReadAsStringAsync(ct);
            httpOk = resp.IsSuccessStatusCode;
        }
        catch (Exception ex)
        {
            log.LogError(ex, "Error al enviar el registro del cobro MP {CobroId}", cobroId);
            return new MpRegistroResultado { Mensaje = "No se pudo contactar el servicio de registro de pagos." };
        }

        long foNuevo = 0;
        var okRespuesta = false;
        string? error = null;
        try
        {
            // An empty body is parsed as "{}", and any parse error is swallowed. Either way the
            // defaults (not ok, no ID) lead to a rejection below.
            using var doc = JsonDocument.Parse(string.IsNullOrWhiteSpace(cuerpo) ? "{}" : cuerpo);
            var root = doc.RootElement;
            if (root.ValueKind == JsonValueKind.Object)
            {
                if (root.TryGetProperty("ok", out var okEl) && okEl.ValueKind == JsonValueKind.True)
                    okRespuesta = true;
                if (root.TryGetProperty("financialOperationId", out var idEl) && idEl.ValueKind == JsonValueKind.Number)
                    idEl.TryGetInt64(out foNuevo);
                // Picks the first string field among error, message, mensaje and detail, in that
                // order, as the reason shown to the user.
                foreach (var campo in new[] { "error", "message", "mensaje", "detail" })
                {
                    if (error == null && root.TryGetProperty(campo, out var el) && el.ValueKind == JsonValueKind.String)
                        error = el.GetString();
                }
            }
        }
        catch { }

        // Success needs all three: an HTTP success status, "ok": true and a positive
        // financialOperationId. Anything else is logged with the body cut to 500 characters.
        if (!(httpOk && okRespuesta) || foNuevo <= 0)
        {
            log.LogWarning("Registro del cobro MP {CobroId} rechazado (HTTP ok={HttpOk}): {Respuesta}",
                cobroId, httpOk, Trunc(cuerpo, 500));
            return new MpRegistroResultado { Mensaje = TruncMsg(error) ?? "El servicio no pudo registrar el pago." };
        }

        // Stores the new operation ID on the charge, so the first duplicate guard finds it on the
        // next call.
        await db.ExecuteAsync(
            """
            UPDATE EnlaceComercialPro.CobroMercadoPago
            SET FinancialOperationID = @fo, RegistradoPor = @u, RegistradoAt = SYSUTCDATETIME(), ErrorRegistro = NULL
            WHERE Id = @cobroId
            """, new { fo = foNuevo, u = Trunc(usuario, 100), cobroId });
        log.LogInformation("Cobro MP {CobroId} (pago {PaymentId}) registrado como operación {FinancialOperationID} en la factura {Folio} por {Monto}",
            cobroId, paymentId, foNuevo, folio, monto);
        return new MpRegistroResultado
        {
            Ok = true,
            FinancialOperationID = foNuevo,
            Mensaje = $"Pago de {monto:N2} aplicado a la factura {folio}."
        };
    }

    /// <summary>
    /// Turns a service error into a short message for the user, or null so the caller's generic
    /// text is used. Empty text and text containing any term in jerga both give null.
    /// </summary>
    private static string? TruncMsg(string? s)
    {
        s = (s ?? "").Trim();
        if (s.StartsWith("400 ", StringComparison.OrdinalIgnoreCase)) s = s[6..].Trim();
        if (s.Length == 0) return null;
        var low = s.ToLowerInvariant();
        string[] jerga = { "request failed", "does not exist", "required property", "payment.metadata", "contract.", "/rest/mp/" };
        if (jerga.Any(m => low.Contains(m))) return null;
        // Longer messages are cut to 120 characters plus an ellipsis.
        return s.Length <= 120 ? s : s[..120] + "…";
    }

    /// <summary>
    /// Null or empty input gives an empty string; otherwise at most the first n characters.
    /// </summary>
    private static string Trunc(string s, int n) => string.IsNullOrEmpty(s) ? "" : (s.Length <= n ? s : s[..n]);

    /// <summary>
    /// Dapper maps columns to these properties by name, so renaming a property needs the matching
    /// alias in the SELECT.
    /// </summary>
    private sealed class CobroFila
    {
        public int Id { get; set; }
        public int DocumentID { get; set; }
        public string Folio { get; set; }
        public decimal Monto { get; set; }
        public string Estado { get; set; } = "";
        public long? PaymentId { get; set; }
        public string MetodoPago { get; set; }
        public decimal? MontoPagado { get; set; }
        public DateTime? FechaPago { get; set; }
        public long? FinancialOperationID { get; set; }
    }

    /// <summary>
    /// Filled from the aliased invoice query; Saldo stays nullable so a NULL balance can be
    /// detected.
    /// </summary>
    private sealed class FacturaFila
    {
        public long BusinessEntityID { get; set; }
        public string Folio { get; set; } = "";
        public string Uuid { get; set; } = "";
        public string MetodoPago { get; set; } = "";
        public int CancelacionEnProceso { get; set; }
        public decimal? Saldo { get; set; }
    }
}
