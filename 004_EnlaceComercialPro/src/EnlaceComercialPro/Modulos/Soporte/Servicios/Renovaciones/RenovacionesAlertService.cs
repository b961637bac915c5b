/*
 * Scans active certificate records on a fixed interval and picks, for each one, the single alert
 * threshold it has reached. It then emails and notifies about that threshold and writes a log row
 * so the same certificate and threshold pair is never alerted twice. ExecuteAsync owns the timing
 * loop and opens a fresh DI scope each cycle. RevisarCertificadosAsync does one full pass over one
 * SQL connection, resolving optional services once and reusing them for every certificate. When
 * configured, annual-renewal certificates are also enrolled as prospects in the "Renovaciones"
 * cadence, and a failure there never blocks the alert.
 */
using System.Net;
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones;

/// <summary>
/// Revisa periódicamente los certificados registrados en renovaciones_certificado y,
/// por cada umbral alcanzado (60, 30, 15, 7 o 1 días antes del vencimiento, vencido
/// o renovación anual), envía un correo y una notificación y registra la alerta
/// para no repetirla. Corre cada AlertIntervalHours (default 24).
/// </summary>
public class RenovacionesAlertService : BackgroundService
{
    /// <summary>
    /// Only the scope factory is kept, not scoped services, so each cycle resolves its own
    /// ICrmDbContext and related services.
    /// </summary>
    private readonly IServiceScopeFactory _scopes;
    private readonly IConfiguration _config;
    private readonly ILogger<RenovacionesAlertService> _log;

    // Días antes del vencimiento que disparan una alerta.
    private static readonly int[] DiasUmbral = { 60, 30, 15, 7, 1 };

    /// <summary>
    /// All dependencies are singletons or factories, which lets this hosted service be built once
    /// at startup.
    /// </summary>
    public RenovacionesAlertService(
        IServiceScopeFactory scopes,
        IConfiguration config,
        ILogger<RenovacionesAlertService> log)
    {
        _scopes = scopes;
        _config = config;
        _log = log;
    }

    /// <summary>
    /// Runs only when AlertEnabled parses as true; a missing or invalid value disables the service
    /// for the process lifetime.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        if (!bool.TryParse(_config["AlertEnabled"], out bool enabled) || !enabled)
        {
            _log.LogInformation("RenovacionesAlertService deshabilitado en appsettings (AlertEnabled=false).");
            return;
        }

        // Any non-positive or non-numeric interval falls back to 24 hours; for example "0" or
        // "abc" both give 24.
        int horas = int.TryParse(_config["AlertIntervalHours"], out int h) && h > 0 ? h : 24;
        var intervalo = TimeSpan.FromHours(horas);

        // Espera inicial de 30 s para que el resto de servicios arranquen
        try
        {
            // Cancellation during the startup delay ends the service without running a single
            // pass.
            await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
        }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // A new scope per cycle means scoped services are created and disposed together
                // with each pass.
                using var scope = _scopes.CreateScope();
                var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();

                // When there is no CRM connection the pass is skipped silently and the loop still
                // waits for the next interval.
                if (db.HayConexionCrm)
                {
                    try
                    {
                        // This inner catch logs the failure and lets the loop continue, so one bad
                        // pass does not stop later ones.
                        await RevisarCertificadosAsync(scope, db, stoppingToken);
                    }
                    catch (Exception ex)
                    {
                        _log.LogError(ex, "RenovacionesAlertService: error al revisar certificados.");
                    }
                }
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex)
            {
                _log.LogError(ex, "RenovacionesAlertService: error inesperado.");
            }

            try
            {
                // The interval is measured from the end of a pass, so passes never overlap.
                await Task.Delay(intervalo, stoppingToken);
            }
            catch (OperationCanceledException) { break; }
        }
    }

    /// <summary>
    /// Performs one pass: it loads active certificates, resolves the mail, notification and cadence
    /// helpers, and then handles each certificate on its own.
    /// </summary>
    private async Task RevisarCertificadosAsync(
        IServiceScope scope,
        ICrmDbContext db,
        CancellationToken ct)
    {
        // This one connection serves every query and insert of the pass and is disposed when the
        // method returns.
        using var sqlCon = db.OpenConnection();

        // Solo revisar si la tabla existe
        bool tablaExiste = await sqlCon.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.tables WHERE name='renovaciones_certificado') THEN 1 ELSE 0 END")
            != 0;
        // A database without the certificate table ends the pass quietly instead of throwing.
        if (!tablaExiste) return;

        // Obtener los certificados activos
        const string sql = """
            SELECT id, nombre, tipo_vencimiento, fecha_vencimiento, proveedor_id,
                   DATEDIFF(day, CAST(GETDATE() AS date), fecha_vencimiento) AS dias_al_vencimiento,
                   CAST(CASE WHEN fecha_vencimiento < CAST(GETDATE() AS date) THEN 1 ELSE 0 END AS bit) AS vencido,
                   CAST(CASE WHEN tipo_vencimiento = 'RENOVACION_ANUAL' THEN 1 ELSE 0 END AS bit) AS renovacion_anual
            FROM   renovaciones_certificado
            WHERE  activo = 1
            """;

        var certs = (await sqlCon.QueryAsync(sql)).ToList();
        if (certs.Count == 0) return;

        // GetService may return null here, and each channel that uses these services is then
        // skipped rather than failing.
        var notifSvc = scope.ServiceProvider.GetService<INotificacionesService>();
        var smtpSvc  = scope.ServiceProvider.GetService<SmtpEmailService>();

        // Cuenta SMTP activa para enviar los correos de alerta
        int engineAccountId = 0;
        if (smtpSvc != null)
        {
            try
            {
                var accounts = await smtpSvc.GetAccountsAsync();
                var first = accounts.FirstOrDefault(a => a.IsActive);
                // Stays 0 when there is no service, no active account or a lookup error; the send
                // then passes null instead of an account id.
                engineAccountId = first?.AccountId ?? 0;
            }
            catch (Exception ex)
            {
                _log.LogWarning("No se pudo obtener la cuenta SMTP activa para egresos: {Msg}", ex.Message);
            }
        }

        // Destinatario de los correos de alerta. Se acepta cualquiera de las dos
        // opciones; si ninguna está configurada solo se omite el correo.
        string alertFrom = _config["Notifications:FromEmail"]
                         ?? _config["Notifications:AdminEmail"]
                         ?? "";

        // Cadencias comerciales de renovación. Si está habilitado y los servicios
        // de pipeline están disponibles, además de la alerta se inscribe un
        // prospecto de renovación en la cadencia "Renovaciones" por cada
        // certificado de renovación anual próximo. El enganche es no-fatal:
        // si algo falla, la alerta sigue.
        bool enganchEnabled = bool.TryParse(_config["Renovaciones:EnganchAutomaticoCadencias"], out bool ge) && ge;
        // These remain null, and cadRenovacionId remains 0, unless enrollment is enabled, so the
        // per-certificate enrollment check fails fast.
        IProspectoResolverService? resolver = null;
        EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias.ICadenciaAdminService? cadAdmin = null;
        int cadRenovacionId = 0;
        if (enganchEnabled)
        {
            resolver = scope.ServiceProvider.GetService<IProspectoResolverService>();
            cadAdmin = scope.ServiceProvider.GetService<EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias.ICadenciaAdminService>();

            try
            {
                bool tablaCadencias = await sqlCon.ExecuteScalarAsync<int>(
                    "SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.tables WHERE name='crm_cadencia') THEN 1 ELSE 0 END")
                    == 1;
                // If no active "Renovaciones" cadence exists, the scalar read yields 0 and
                // enrollment is skipped for the whole pass.
                if (tablaCadencias)
                    cadRenovacionId = await sqlCon.ExecuteScalarAsync<int>(
                        "SELECT TOP 1 id FROM dbo.crm_cadencia WHERE nombre = 'Renovaciones' AND activo = 1");
            }
            catch (Exception ex)
            {
                _log.LogWarning("No se pudo resolver la cadencia de renovaciones: {Msg}", ex.Message);
            }
        }

        int alertasCreadas = 0;

        foreach (var cert in certs)
        {
            // Cancellation is checked between certificates, so one that is already in progress
            // finishes its alert and log row.
            if (ct.IsCancellationRequested) break;

            // A certificate counts as expired only when the flag is true and its type is
            // "VENCIDO"; either one alone is not enough.
            bool vencido = cert.vencido == true
                && string.Equals((string)cert.tipo_vencimiento, "VENCIDO", StringComparison.OrdinalIgnoreCase);
            int? dias = (int?)cert.dias_al_vencimiento;
            bool esAnual = cert.renovacion_anual == true;

            string severidad = "warning";
            string umbral;
            // Exactly one threshold label is chosen, in this order: "VENCIDO"; "0" for negative
            // days; the smallest day threshold that is still at or above the remaining days; or
            // "ANUAL" for annual renewals with no day match.
            if (vencido)
            {
                umbral = "VENCIDO";
                severidad = "danger";
            }
            else if (dias.HasValue && dias.Value < 0)
            {
                umbral = "0";
                severidad = "danger";
            }
            else if (dias.HasValue && dias.Value <= 60)
            {
                // Worked example: dias=10 leaves 15, 30 and 60, and the smallest is 15, giving
                // "15". dias=0 gives "1" and dias=60 gives "60". An empty match makes
                // FirstOrDefault return 0.
                int siguiente = DiasUmbral.Where(x => dias.Value <= x).OrderBy(x => x).FirstOrDefault();
                if (siguiente == 0) continue;
                umbral = siguiente.ToString();
            }
            else
            {
                // Certificates more than 60 days out, or with no day count, are alerted only when
                // they are annual renewals.
                if (!esAnual) continue;
                umbral = "ANUAL";
                severidad = "danger";
            }

            int certId = (int)cert.id;

            // Anti-duplicado: una sola alerta por certificado y umbral.
            const string sqlDup = """
                SELECT COUNT(*)
                FROM   dbo.renovaciones_alerta_log
                WHERE  certificado_id = @id
                  AND  umbral = @u
                """;
            // The pair of certificate id and threshold label is the dedup key, so as days fall a
            // certificate can alert once at 60, once at 30 and so on, but never twice at the same
            // label.
            var yaExiste = await sqlCon.ExecuteScalarAsync<int>(sqlDup, new { id = certId, u = umbral });
            if (yaExiste > 0) continue;

            DateTime? fechaRenovacion = (DateTime?)cert.fecha_renovacion;
            // The renewal date is out of window when it lies more than DiasUmbral.Max() (60) days
            // after today.
            bool fueraDeVentana = fechaRenovacion.HasValue
                && fechaRenovacion.Value.Date > DateTime.Today.AddDays(DiasUmbral.Max());

            // Enganche a cadencias: inscribe un prospecto de renovación en la
            // cadencia "Renovaciones" para hacer el seguimiento proactivo.
            // Envuelto aparte: si falla, la alerta sigue.
            if (enganchEnabled && cadAdmin != null && resolver != null && cadRenovacionId > 0
                && !fueraDeVentana && umbral == "ANUAL")
            {
                int? idEmpresaCert = (int?)cert.id_empresa;
                // Enrollment needs a positive company id; otherwise it is skipped without logging.
                if (idEmpresaCert is int idEmpresa && idEmpresa > 0)
                {
                    try
                    {
                        // Casting to object keeps the call statically bound, so the await yields a
                        // typed int instead of a dynamic value.
                        int prospectoId = await ObtenerProspectoRenovacionAsync(resolver, idEmpresa, (object)cert);

                        if (prospectoId > 0)
                        {
                            // A false result is not logged; only successful enrollments are
                            // written to the log.
                            var (ok, msg) = await cadAdmin.InscribirAsync(cadRenovacionId, prospectoId);
                            if (ok)
                                _log.LogInformation("Alerta de renovación → prospecto={ProspId} cert={CertId} inscrito en cadencia", prospectoId, certId);
                        }
                    }
                    catch (Exception ex)
                    {
                        _log.LogError(ex, "Error en enganche a cadencia de renovación para cert {CertId}", certId);
                    }
                }
            }

            // Null name, client and product become placeholders so the title and message strings
            // always build.
            string nombre    = (string)cert.nombre ?? "Certificado";
            string cliente   = (string)cert.cliente_nombre ?? "";
            string producto  = (string)cert.producto ?? "";
            DateTime? fechaV = (DateTime?)cert.fecha_vencimiento;

            // Examples: dias=-3 gives "venció hace 3 día(s)", dias=7 gives "vence en 7 día(s)",
            // and a null dias gives "sin fecha de vencimiento".
            string descripcion = vencido
                ? "VENCIDO"
                : dias.HasValue && dias.Value < 0
                    ? $"venció hace {Math.Abs(dias.Value)} día(s)"
                    : dias.HasValue
                        ? $"vence en {dias.Value} día(s)"
                        : "sin fecha de vencimiento";
            string notaAnual = esAnual ? " Renovación anual." : "";

            string titulo  = "Certificado " + descripcion + ": " + nombre;
            string mensaje = $"{cliente}: {nombre} ({producto}) {descripcion}{(fechaV.HasValue ? $", fecha {fechaV:dd/MM/yyyy}" : "")}.{notaAnual}";
            string enlace  = $"/soporte/renovaciones?certificado={certId}";
            // These start as "OK" and empty and record the outcome of the delivery attempts for
            // the log row written below.
            string resultado = "OK";
            string canal = "";

            // Correo de alerta al destinatario configurado.
            if (smtpSvc != null && !string.IsNullOrWhiteSpace(alertFrom))
            {
                try
                {
                    // Every value that comes from data is HTML-encoded before going into the body;
                    // the heading is red for danger and orange for warning.
                    string cuerpo = $"""
                        <h3 style="color:{(severidad == "danger" ? "#c0392b" : "#e67e22")}">Certificado {WebUtility.HtmlEncode(descripcion)}</h3>
                        <p><b>Cliente:</b> {WebUtility.HtmlEncode(cliente)}</p>
                        <p><b>Certificado:</b> {WebUtility.HtmlEncode(nombre)}</p>
                        <p><b>Producto:</b> {WebUtility.HtmlEncode(producto)}</p>
                        <p><b>Estado:</b> {WebUtility.HtmlEncode(descripcion)}{(fechaV.HasValue ? $" — vence el {fechaV:dd/MM/yyyy}" : "")}</p>
                        {(esAnual ? "<p>Renovación anual.</p>" : "")}
                        <p><a href="{enlace}">Ver en el sistema</a></p>
                        """;

                    await smtpSvc.EnviarConCuentaOSistemaAsync(
                        engineAccountId > 0 ? engineAccountId : null,
                        alertFrom, titulo, cuerpo, null, null, null, false, false);
                    canal = "email";
                }
                catch (Exception ex)
                {
                    // Only the first line of the exception message goes into the log row, to keep
                    // the result short.
                    resultado = "ERROR: " + ex.Message.Split('\n')[0];
                    _log.LogError(ex, "Error al enviar correo de renovación para {Certificado}", nombre);
                }
            }

            // Notificación interna (bandeja superior).
            string destinoNotif = (string)cert.cliente_licencia ?? "";
            // The in-app notification goes to the certificate's cliente_licencia value and is
            // skipped when that value is blank.
            if (notifSvc != null && !string.IsNullOrWhiteSpace(destinoNotif))
            {
                try
                {
                    await notifSvc.EnviarAsync(destinoNotif, "Soporte", titulo, mensaje, enlace, severidad, "Certificado", certId);
                    // The channel only becomes "notificacion" if the email did not already set it,
                    // so email takes precedence in the log.
                    if (string.IsNullOrEmpty(canal))
                        canal = "notificacion";
                }
                catch (Exception ex)
                {
                    _log.LogError(ex, "Error al crear notificación de renovación para {Certificado}", nombre);
                }
            }

            try
            {
                // A log row is written even when no channel delivered; canal is then "ninguno".
                // This row is what the dedup query reads on later passes.
                await sqlCon.ExecuteAsync("""
                    INSERT INTO dbo.renovaciones_alerta_log
                        (certificado_id, umbral, canal, destinatario, resultado, fecha)
                    VALUES (@id, @u, @canal, @dest, @res, GETDATE())
                    """,
                    new { id = certId, u = umbral, canal = string.IsNullOrEmpty(canal) ? "ninguno" : canal, dest = alertFrom, res = resultado });
                // If the insert fails, the empty catch swallows the error, the count is not
                // increased and the loop moves on.
                alertasCreadas++;
            }
            catch
            {
            }
        }

        if (alertasCreadas > 0)
            _log.LogInformation("RenovacionesAlertService: {Count} nuevas alertas de vencimiento creadas.", alertasCreadas);
    }

    /// <summary>
    /// Reads the client fields from the dynamic row and passes them to the resolver, which returns
    /// the prospect id used for cadence enrollment.
    /// </summary>
    private static Task<int> ObtenerProspectoRenovacionAsync(
        IProspectoResolverService resolver,
        int idEmpresa,
        dynamic cert)
    {
        return resolver.ObtenerOCrearRenovacionAsync(
            idEmpresa,
            (string)cert.cliente_nombre,
            cert.cliente_email as string,
            cert.cliente_tel as string,
            cert.cliente_rfc as string,
            cert.cliente_licencia as string);
    }
}
