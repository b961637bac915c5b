/*
 * Records CRM notifications for a user and, depending on that user's per-type preference, also
 * emails them. It also serves the bell's list, unread count, read marking and preference editing
 * over ECRMP_Notificaciones and ECRMP_NotificacionesPreferencias. EnviarAsync reads the preference
 * row first, inserts the in-app row only if allowed, and then tries the email, so the preference
 * decides each channel independently. EnviarAVariosAsync just loops over EnviarAsync. Every method
 * opens and disposes its own connection from the context, and the class keeps no state beyond its
 * injected dependencies.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.Extensions.Logging;
using System.Net;

namespace EnlaceComercialPro.Services.Crm.Notificaciones;

/// <summary>
/// Bandeja de notificaciones del CRM. La campanita del topbar trae el contador y el popover
/// para nuevos ticket asignados, responsable QA, aprobación pendiente, etc.
///
/// Convención de Tipo (libres en BD):
///   TICKET_ASIGNADO, TICKET_RESPONSABLE_QA, TICKET_ESTIMACION_REQUERIDA,
///   TICKET_APROBACION_HB, TICKET_HBIDS_GENERADO, TICKET_STATUS_CAMBIO,
///   TICKET_PRIORIDAD_CAMBIO, TICKET_COMENTARIO, TICKET_ADJUNTO, TICKET_VENCIMIENTO.
///
/// Dispatcher de email opcional: cuando se inyecta SmtpEmailService, además del
/// registro IN-APP se envía un correo (HTML) al usuario si tiene Email configurado
/// y la preferencia del Tipo está activa.
/// El envío es best-effort: si falla, NO bloquea la creación de la notificación.
/// </summary>
public class NotificacionesService : INotificacionesService
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// When no SmtpEmailService is supplied, EnviarAsync skips the email branch entirely and only
    /// the in-app path remains.
    /// </summary>
    private readonly SmtpEmailService? _smtp;
    private readonly Microsoft.Extensions.Logging.ILogger<NotificacionesService> _logger;

    public NotificacionesService(
        ICrmDbContext db,
        Microsoft.Extensions.Logging.ILogger<NotificacionesService> logger,
        SmtpEmailService? smtp = null)
    {
        _db = db;
        _logger = logger;
        _smtp = smtp;
    }

    public async Task<int> EnviarAsync(
        string usuario, string tipo, string titulo, string mensaje,
        string? url = null, string severidad = "INFO",
        string? entidadTipo = null, int? entidadId = null)
    {
        // A blank user yields 0 without touching the database, the same value returned when no
        // in-app row is created.
        if (string.IsNullOrWhiteSpace(usuario)) return 0;
        using var cn = _db.OpenConnection();

        // 1) Preferencia del usuario para este Tipo (default: inApp=1, email=0).
        var pref = await cn.QueryFirstOrDefaultAsync<(bool InApp, bool Email, bool WhatsApp)?>(@"
                SELECT InApp, Email, WhatsApp FROM ECRMP_NotificacionesPreferencias
                WHERE Usuario = @u AND Tipo = @t", new { u = usuario, t = tipo });
        // The query maps into a nullable tuple, so a missing preference row comes back as null and
        // falls back to in-app on, email off.
        bool inApp = pref.HasValue ? pref.Value.InApp : true;
        bool porEmail = pref.HasValue ? pref.Value.Email : false;
        // Stays 0 when the user disabled in-app for this type, so callers see 0 even if an email
        // is then sent.
        int idNuevo = 0;

        // 2) Registro IN-APP.
        if (inApp)
        {
            // OUTPUT INSERTED.IdNotificacion returns the identity of the new row in the same
            // statement, and that id becomes the method's result.
            idNuevo = await cn.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_Notificaciones
                        (UsuarioDestino, Tipo, Severidad, Titulo, Mensaje, Url, EntidadTipo, EntidadId)
                    OUTPUT INSERTED.IdNotificacion
                    VALUES (@u, @t, @s, @ti, @m, @url, @et, @ei)",
                new
                {
                    u = usuario,
                    t = tipo,
                    s = severidad,
                    ti = titulo,
                    m = mensaje,
                    url,
                    et = entidadTipo,
                    ei = entidadId
                });
        }

        // 3) Email físico (best-effort).
        if (porEmail && _smtp != null)
        {
            // Any failure while looking up the address, listing accounts or sending is caught and
            // logged as a warning, so the in-app row inserted above stays and its id is still
            // returned.
            try
            {
                // Resolver Email del usuario.
                var correo = await cn.ExecuteScalarAsync<string?>(
                    "SELECT TOP 1 Email FROM ECRMP_Usuarios WHERE Usuario = @u", new { u = usuario });
                // Users without an Email value get no mail and no log entry.
                if (!string.IsNullOrWhiteSpace(correo))
                {
                    // Primera cuenta SMTP activa.
                    var accs = await _smtp.GetAccountsAsync();
                    // Uses the first account flagged IsActive, in the order GetAccountsAsync
                    // returns them; if none is active, nothing is sent.
                    var defaultAcc = accs.FirstOrDefault(a => a.IsActive);
                    if (defaultAcc != null)
                    {
                        // Title, message and link are HTML-encoded before going into the markup,
                        // and the "Ver detalle" paragraph appears only when url is not null.
                        var html = $"<div style='font-family:Inter,Arial,sans-serif;max-width:560px;color:#1e293b'>"
                                 + $"<h3 style='color:#2563eb'>{WebUtility.HtmlEncode(titulo)}</h3>"
                                 + $"<p>{WebUtility.HtmlEncode(mensaje ?? "")}</p>"
                                 + (url != null ? $"<p><a href='{WebUtility.HtmlEncode(url)}'>Ver detalle</a></p>" : "")
                                 + "</div>";
                        // The subject gets the "[ECP] " prefix and the plain-text body is empty,
                        // so the mail carries only the HTML part.
                        await _smtp.SendEmailAsync(defaultAcc.AccountId, correo, "[ECP] " + titulo, "", html);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Email de notificación falló para {Usuario}", usuario);
            }
        }

        // The result is the in-app id, not an indicator of email delivery.
        return idNuevo;
    }

    public async Task<int> EnviarAVariosAsync(
        IEnumerable<string> usuarios, string tipo, string titulo, string mensaje,
        string? url = null, string severidad = "INFO",
        string? entidadTipo = null, int? entidadId = null)
    {
        int n = 0;
        // Blank names are dropped and duplicates removed with Distinct's default ordinal
        // comparison, so ["u1","u1"," ","U1"] yields two calls: "u1" and "U1".
        foreach (var u in usuarios.Where(x => !string.IsNullOrWhiteSpace(x)).Distinct())
        {
            var id = await EnviarAsync(u, tipo, titulo, mensaje, url, severidad, entidadTipo, entidadId);
            // Counts only recipients that got an in-app row; recipients whose preference turns
            // in-app off are not counted even if they were emailed.
            if (id > 0) n++;
        }
        return n;
    }

    public async Task<IReadOnlyList<NotificacionDto>> ListarAsync(string usuario, bool soloNoLeidas = false, int limit = 50)
    {
        using var cn = _db.OpenConnection();
        // Only a fixed literal is appended to the SQL; the user and limit still travel as
        // parameters.
        string filtroLeida = soloNoLeidas ? "AND Leida = 0" : "";
        string sql = @"
                SELECT TOP (@lim) IdNotificacion, UsuarioDestino, Tipo, Severidad, Titulo,
                       Mensaje, Url, EntidadTipo, EntidadId, Leida, FechaCreacion, FechaLeida
                FROM ECRMP_Notificaciones
                WHERE UsuarioDestino = @u " + filtroLeida + @"
                ORDER BY FechaCreacion DESC";
        // TOP (@lim) with ORDER BY FechaCreacion DESC returns the newest limit rows, 50 by
        // default.
        var rows = await cn.QueryAsync<NotificacionDto>(sql, new { u = usuario, lim = limit });
        return rows.AsList();
    }

    public async Task<int> ContarNoLeidasAsync(string usuario)
    {
        using var cn = _db.OpenConnection();
        // Uses the same Leida = 0 filter as the unread listing, so the badge matches
        // ListarAsync(usuario, true) up to that call's limit.
        const string sql = "SELECT COUNT(*) FROM ECRMP_Notificaciones WHERE UsuarioDestino = @u AND Leida = 0";
        return await cn.ExecuteScalarAsync<int>(sql, new { u = usuario });
    }

    public async Task<bool> MarcarLeidaAsync(int idNotificacion, string usuario)
    {
        using var cn = _db.OpenConnection();
        // Matching on UsuarioDestino as well as the id means a user can only mark their own
        // notifications, and the Leida = 0 condition keeps the original FechaLeida on repeat
        // calls.
        const string sql = @"
                UPDATE ECRMP_Notificaciones SET Leida = 1, FechaLeida = GETDATE()
                 WHERE IdNotificacion = @id AND UsuarioDestino = @u AND Leida = 0";
        int n = await cn.ExecuteAsync(sql, new { id = idNotificacion, u = usuario });
        // False covers an unknown id, another user's notification, or one already read.
        return n > 0;
    }

    public async Task<int> MarcarTodasLeidasAsync(string usuario)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"
                UPDATE ECRMP_Notificaciones SET Leida = 1, FechaLeida = GETDATE()
                 WHERE UsuarioDestino = @u AND Leida = 0";
        // Returns how many unread rows were flipped, 0 when there were none.
        return await cn.ExecuteAsync(sql, new { u = usuario });
    }

    public async Task<IEnumerable<NotificacionPreferenciaDto>> ObtenerPreferenciasAsync(string usuario)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"
                SELECT Usuario, Tipo, InApp, Email, WhatsApp
                FROM ECRMP_NotificacionesPreferencias
                WHERE Usuario = @u";
        return await cn.QueryAsync<NotificacionPreferenciaDto>(sql, new { u = usuario });
    }

    public async Task GuardarPreferenciaAsync(NotificacionPreferenciaDto pref)
    {
        using var cn = _db.OpenConnection();
        // MERGE keyed on Usuario plus Tipo acts as an upsert, so saving the same pair twice
        // updates the one row instead of inserting a second.
        const string sql = @"
                MERGE ECRMP_NotificacionesPreferencias AS tgt
                USING (SELECT @Usuario AS Usuario, @Tipo AS Tipo) AS src
                    ON tgt.Usuario = src.Usuario AND tgt.Tipo = src.Tipo
                WHEN MATCHED THEN UPDATE SET InApp = @InApp, Email = @Email, WhatsApp = @WhatsApp
                WHEN NOT MATCHED THEN INSERT (Usuario, Tipo, InApp, Email, WhatsApp)
                    VALUES (@Usuario, @Tipo, @InApp, @Email, @WhatsApp);";
        // Dapper binds the DTO's Usuario, Tipo, InApp, Email and WhatsApp properties to the
        // same-named parameters.
        await cn.ExecuteAsync(sql, pref);
    }
}
