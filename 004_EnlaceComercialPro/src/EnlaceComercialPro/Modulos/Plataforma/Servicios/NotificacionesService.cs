/*
 * Creates in-app notifications for a user and fans them out to push, e-mail and WhatsApp according
 * to that user's per-type preferences. EnviarAsync reads the preference row from the master
 * database, inserts the notification there, and only then tries each optional channel; each
 * channel has its own try/catch, so a channel failure never undoes the stored row. E-mail
 * addresses and WhatsApp JIDs come from the principal database over a separate connection. The
 * other methods list, count, mark read, purge and upsert preferences with single parameterized
 * statements against the master database.
 */
using System.Data;
using System.Net;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Implementación del servicio de notificaciones (notificaciones y preferencias en la BD maestra).
/// Fan-out según preferencias: in-app siempre, email opcional vía SmtpEmailService,
/// WhatsApp opcional vía WhatsAppService. Si ambos canales están deshabilitados, las
/// inyecciones quedan en null y se ignoran.
/// </summary>
public class NotificacionesService : INotificacionesService
{
    private readonly IConexionMaestra _db;
    private readonly SmtpEmailService? _smtp;
    private readonly ILogger<NotificacionesService> _logger;
    private readonly IWhatsAppService? _wa;
    private readonly IPushService? _push;
    private readonly Microsoft.Extensions.Configuration.IConfiguration? _config;

    /// <summary>
    /// Sanea una URL antes de persistirla: solo se acepta http/https absoluta y los
    /// enlaces relativos a la raíz (/path). Cualquier otro esquema (javascript:, data:,
    /// vbscript:, headers inyectados, etc.) devuelve null. Las URLs de notificaciones
    /// llegan casi todas desde la UI al crearlas, así que este es un guard rail de
    /// defensa en profundidad contra XSS o signals de phishing.
    /// </summary>
    public static string? UrlSegura(string? url)
    {
        // Blank input yields null, and the trimmed value is what gets returned, so stored URLs
        // never carry outer whitespace.
        if (string.IsNullOrWhiteSpace(url)) return null;
        var u = url.Trim();
        // Longitud máxima razonable y chars peligrosos rechazados a nivel string.
        if (u.Length > 1024) return null;
        // Any one of these characters rejects the whole URL, e.g. "/a b" or "/x<y" return null.
        if (u.IndexOfAny(new[] { '"', '\'', '<', '>', '\\', '\r', '\n', ' ' }) >= 0) return null;
        // Relativo a raíz válido: empieza con / pero no //
        if (u.StartsWith("/") && !u.StartsWith("//")) return u;
        // Absoluto http/https.
        if (Uri.TryCreate(u, UriKind.Absolute, out var uri) &&
            (string.Equals(uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) ||
             string.Equals(uri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)))
            return u;
        // Reached by anything neither root-relative nor absolute http/https, including
        // protocol-relative "//..." values whose scheme is not http or https.
        return null;
    }

    /// <summary>
    /// Every channel dependency is optional; a null field simply skips that channel, and a null
    /// configuration leaves e-mail links relative.
    /// </summary>
    public NotificacionesService(
        IConexionMaestra db,
        ILogger<NotificacionesService> logger,
        SmtpEmailService? smtp = null,
        IWhatsAppService? wa = null,
        IPushService? push = null,
        Microsoft.Extensions.Configuration.IConfiguration? config = null)
    {
        _db = db;
        _logger = logger;
        _smtp = smtp;
        _wa = wa;
        _push = push;
        _config = config;
    }

    public async Task<int> EnviarAsync(
        string usuario,
        string tipo,
        string titulo,
        string mensaje,
        string? url = null,
        string severidad = "INFO",
        string? entidadTipo = null,
        int? entidadId = null)
    {
        // A blank user sends nothing, opens no connection and returns 0.
        if (string.IsNullOrWhiteSpace(usuario)) return 0;

        // Sanea la URL (rechaza javascript:/data: y scheme raros) y corta el título.
        url = UrlSegura(url);
        // Only the stored and sent title is cut, e.g. a 450-character title keeps its first 400; a
        // null title passes through unchanged.
        if (titulo != null && titulo.Length > 400) titulo = titulo[..400];

        // This master connection serves both the preference lookup and the insert; the tuple is
        // nullable so a missing preference row comes back as null and the defaults below apply.
        using var con = _db.AbrirMaestra();

        // Check preferencias del destinatario
        var pref = await con.QueryFirstOrDefaultAsync<(bool InApp, bool Email, bool Whatsapp)?>(@"
SELECT InApp, Email, Whatsapp
FROM dbo.NotificacionPreferencia
WHERE Usuario = @u AND Tipo = @t",
            new { u = usuario, t = tipo });

        // Defaults: si no hay fila de preferencia asumimos in-app TRUE y email FALSE
        // (excepto los tipos críticos AlertDueno / NominaPublicada que activan email
        // por default porque en la práctica el receptor espera saberse avisado).
        bool wantInApp = pref?.InApp ?? true;
        // A preference row always wins, even with Email false; without one, the type is matched
        // case-insensitively, so "nominapublicada" also turns e-mail on.
        bool wantEmail = pref?.Email ?? string.Equals(tipo, "AlertDueno", StringComparison.OrdinalIgnoreCase)
                                   || string.Equals(tipo, "NominaPublicada", StringComparison.OrdinalIgnoreCase);
        bool wantWa    = pref?.Whatsapp ?? false;

        // Stays 0 when in-app is disabled, even if e-mail or WhatsApp are later sent, so callers
        // cannot tell those deliveries apart from a skipped send.
        int idNotificacion = 0;
        if (wantInApp)
        {
            // SCOPE_IDENTITY runs in the same batch as the insert, so it returns this row's
            // identity.
            idNotificacion = await con.ExecuteScalarAsync<int>(@"
INSERT INTO dbo.Notificacion (Usuario, Tipo, Severidad, Titulo, Mensaje, Url, EntidadTipo, EntidadId)
VALUES (@Usuario, @Tipo, @Severidad, @Titulo, @Mensaje, @Url, @EntidadTipo, @EntidadId);
SELECT CAST(SCOPE_IDENTITY() AS INT);",
                new { Usuario = usuario, Tipo = tipo, Severidad = severidad, Titulo = titulo,
                      Mensaje = mensaje, Url = url, EntidadTipo = entidadTipo, EntidadId = entidadId });
        }

        // Push nativo: los errores se loggean pero no rompen el flujo.
        if (wantInApp && _push != null)
        {
            // Push depends on the in-app preference, not on a push preference, and runs after the
            // row is stored; a null message is sent as an empty string.
            try { await _push.EnviarAsync(usuario, titulo, mensaje ?? "", url); }
            catch (Exception ex) { _logger.LogWarning(ex, "Fallo enviando push native a {U}", usuario); }
        }

        // Email — siempre se intenta si está habilitado y hay SMTP configurado;
        // los errores se loggean pero no rompen el flujo in-app.
        if (wantEmail && _smtp != null)
        {
            try
            {
                // Opened only when e-mail is wanted and disposed at the end of this try block; a
                // failure here is caught below like any send failure.
                using var con2 = _db.AbrirPrincipal();
                var email = await con2.ExecuteScalarAsync<string?>(
                    "SELECT Email FROM dbo.Usuarios WHERE Usuario = @u", new { u = usuario });
                if (!string.IsNullOrWhiteSpace(email))
                {
                    // Construir link absoluto con base pública si está configurada.
                    var baseUrl = _config?["PublicBaseUrl"]?.TrimEnd('/');
                    // A configured base has its trailing slash trimmed, so it joins a
                    // root-relative path like "/ventas/5" without a double slash; absolute URLs
                    // are kept as they are, and relative ones stay relative when no base is set.
                    var linkAbs = url != null && url.StartsWith("/") && !string.IsNullOrWhiteSpace(baseUrl)
                                  ? baseUrl + url : url;

                    // Title, message and link are HTML-encoded, which keeps user text from
                    // breaking the markup or the single-quoted href attribute.
                    var html = string.Concat(
                        "<div style='font-family:Inter,Helvetica,Arial,sans-serif;font-size:14px;line-height:1.6;color:#1f2937'>",
                        "<h2 style='margin:0 0 12px;font-size:18px'>", System.Net.WebUtility.HtmlEncode(titulo), "</h2>",
                        "<p style='margin:0 0 12px'>", System.Net.WebUtility.HtmlEncode(mensaje ?? ""), "</p>",
                        linkAbs != null ? string.Concat("<p style='margin:0'><a href='", System.Net.WebUtility.HtmlEncode(linkAbs), "' style='color:#155eef'>Ver detalle</a></p>") : "",
                        "<p style='color:#9ca3af;font-size:12px;margin-top:24px'>Mensaje automático de EnlaceC. No responder a este correo.</p>",
                        "</div>");

                    // The subject is the notification title behind a fixed bracketed prefix.
                    await _smtp.EnviarConCuentaOSistemaAsync(
                        accountId: null, toEmail: email, subject: $"[Zentalor] {titulo}",
                        htmlBody: html);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Fallo enviando email de notificación a {U}", usuario);
            }
        }

        // WhatsApp — opcional; los errores se loggean pero no rompen el flujo in-app.
        if (wantWa && _wa != null)
        {
            try
            {
                // Same pattern as the e-mail lookup: its own connection, disposed at the end of
                // the try block.
                using var con3 = _db.AbrirPrincipal();
                var jid = await con3.ExecuteScalarAsync<string?>(
                    "SELECT WaJid FROM dbo.Usuarios WHERE Usuario = @u", new { u = usuario });
                if (!string.IsNullOrWhiteSpace(jid))
                {
                    // The title is wrapped in asterisks and the message is added on a new line
                    // only when it is not blank, e.g. title "Pago" with an empty message gives
                    // "*Pago*".
                    var waText = $"*{titulo}*" +
                                 (string.IsNullOrWhiteSpace(mensaje) ? "" : $"\n{mensaje}");
                    await _wa.SendTextMessageAsync(jid!, waText);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Fallo enviando WA de notificación a {U}", usuario);
            }
        }

        return idNotificacion;
    }

    public async Task<int> EnviarAVariosAsync(
        IEnumerable<string> usuarios,
        string tipo,
        string titulo,
        string mensaje,
        string? url = null,
        string severidad = "INFO",
        string? entidadTipo = null,
        int? entidadId = null)
    {
        int n = 0;
        // Blank names are dropped and exact duplicates collapsed with the default case-sensitive
        // comparer, so "Ana" and "ana" both receive a notification; sends run one after another.
        foreach (var u in usuarios.Where(x => !string.IsNullOrWhiteSpace(x)).Distinct())
        {
            var id = await EnviarAsync(u, tipo, titulo, mensaje, url, severidad, entidadTipo, entidadId);
            // Counts stored in-app rows only, not e-mail, push or WhatsApp deliveries.
            if (id > 0) n++;
        }
        return n;
    }

    public async Task<IReadOnlyList<NotificacionDto>> ListarAsync(string usuario, bool soloNoLeidas = false, int limit = 50)
    {
        using var con = _db.AbrirMaestra();
        // Keeps the TOP value in range, e.g. 0 becomes 1 and 1000 becomes 500.
        limit = Math.Clamp(limit, 1, 500);
        // Only this fixed fragment is interpolated into the SQL; user values go in as parameters.
        var filtro = soloNoLeidas ? "AND Leida = 0" : "";
        var sql = $@"
SELECT TOP (@lim) IdNotificacion, Usuario, Tipo, Severidad, Titulo, Mensaje, Url,
       EntidadTipo, EntidadId, Leida, FechaLeida, FechaCreacion
FROM dbo.Notificacion
WHERE Usuario = @u {filtro}
ORDER BY FechaCreacion DESC";
        var rows = await con.QueryAsync<NotificacionDto>(sql, new { u = usuario, lim = limit });
        // Materializes the rows into a list to satisfy the read-only list return type.
        return rows.AsList();
    }

    public async Task<int> ContarNoLeidasAsync(string usuario)
    {
        using var con = _db.AbrirMaestra();
        const string sql = "SELECT COUNT(1) FROM dbo.Notificacion WHERE Usuario = @u AND Leida = 0";
        return await con.ExecuteScalarAsync<int>(sql, new { u = usuario });
    }

    public async Task<bool> MarcarLeidaAsync(int idNotificacion, string usuario)
    {
        using var con = _db.AbrirMaestra();
        // El filtro por Usuario impide que un user marque como leída la notif de otro.
        const string sql = @"
UPDATE dbo.Notificacion SET Leida = 1, FechaLeida = SYSDATETIME()
WHERE IdNotificacion = @id AND Usuario = @u AND Leida = 0";
        // The Leida = 0 condition makes a repeat call return false and keeps the original
        // FechaLeida.
        var filas = await con.ExecuteAsync(sql, new { id = idNotificacion, u = usuario });
        return filas > 0;
    }

    public async Task<int> MarcarTodasLeidasAsync(string usuario)
    {
        using var con = _db.AbrirMaestra();
        const string sql = @"
UPDATE dbo.Notificacion SET Leida = 1, FechaLeida = SYSDATETIME()
WHERE Usuario = @u AND Leida = 0";
        // Returns how many rows changed, 0 when nothing was unread.
        return await con.ExecuteAsync(sql, new { u = usuario });
    }

    public async Task<int> PurgarLeidasAntiguasAsync(int dias = 90)
    {
        // Zero or negative ages are rejected before any database work.
        if (dias < 1) throw new ArgumentOutOfRangeException(nameof(dias));
        using var con = _db.AbrirMaestra();
        const string sqlExiste = "SELECT CASE WHEN OBJECT_ID('dbo.Notificacion', 'U') IS NULL THEN 0 ELSE 1 END";
        // A missing table makes the purge a no-op returning 0 instead of failing.
        if (await con.ExecuteScalarAsync<int>(sqlExiste) == 0) return 0;
        // Borra solo leídas mayores a `dias`.
        const string sql = @"
DELETE FROM dbo.Notificacion
WHERE Leida = 1 AND FechaLeida < DATEADD(DAY, -@d, SYSDATETIME())";
        // With dias 90, read rows whose FechaLeida is more than 90 days old are deleted; unread
        // rows and rows with a null FechaLeida never match.
        return await con.ExecuteAsync(sql, new { d = dias });
    }

    public async Task<IEnumerable<NotificacionPreferenciaDto>> ObtenerPreferenciasAsync(string usuario)
    {
        using var con = _db.AbrirMaestra();
        const string sql = @"
SELECT Tipo, InApp, Email, Whatsapp
FROM dbo.NotificacionPreferencia
WHERE Usuario = @u
ORDER BY Tipo";
        // An empty result means no stored preferences, so EnviarAsync falls back to its defaults
        // for every type.
        return await con.QueryAsync<NotificacionPreferenciaDto>(sql, new { u = usuario });
    }

    public async Task GuardarPreferenciaAsync(NotificacionPreferenciaDto pref)
    {
        using var con = _db.AbrirMaestra();
        const string sql = @"
MERGE dbo.NotificacionPreferencia AS tgt
USING (SELECT @Usuario AS Usuario, @Tipo AS Tipo) AS src
  ON tgt.Usuario = src.Usuario AND tgt.Tipo = src.Tipo
WHEN MATCHED THEN
    UPDATE SET InApp = @InApp, Email = @Email, Whatsapp = @Whatsapp, FechaModif = SYSDATETIME()
WHEN NOT MATCHED THEN
    INSERT (Usuario, Tipo, InApp, Email, Whatsapp) VALUES (@Usuario, @Tipo, @InApp, @Email, @Whatsapp);";
        // Upserts on Usuario plus Tipo, with Dapper binding the DTO's properties by name;
        // FechaModif is set only when an existing row is updated.
        await con.ExecuteAsync(sql, pref);
    }
}
