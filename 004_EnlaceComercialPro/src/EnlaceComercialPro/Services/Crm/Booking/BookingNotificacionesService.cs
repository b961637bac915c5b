/*
 * Sends confirmation, reminder and cancellation emails for a booking reservation and builds an
 * iCalendar file for it. Each public send method passes a type code to one private routine. That
 * routine loads the reservation joined with its booking page, picks an active SMTP account, writes
 * an HTML body, attaches an .ics file unless the message is a cancellation, and sends it. Failures
 * come back as an (ok, error) tuple rather than as exceptions. GenerarIcsAsync uses the same
 * loader and ICS builder, so a downloaded file matches the attachment except for DTSTAMP.
 */
using System.Data;
using System.Globalization;
using System.Net;
using System.Text;
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Booking;

public class BookingNotificacionesService : IBookingNotificacionesService
{
    private readonly ICrmDbContext _db;
    private readonly SmtpEmailService _smtp;
    private readonly IConfiguration _config;
    private readonly ILogger<BookingNotificacionesService> _logger;

    public BookingNotificacionesService(
        ICrmDbContext db, SmtpEmailService smtp, IConfiguration config,
        ILogger<BookingNotificacionesService> logger)
    {
        _db = db;
        _smtp = smtp;
        _config = config;
        _logger = logger;
    }

    /// <summary>
    /// Returns null when no row matches the id. The LEFT JOIN keeps the reservation even without a
    /// page row; the page columns are then null, and callers replace them with "Reserva" or empty
    /// strings.
    /// </summary>
    private async Task<dynamic?> CargarReservaAsync(int idReserva)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT r.IdReserva, r.IdPagina, r.FechaInicio, r.FechaFin, r.ClienteNombre,
                       r.ClienteEmail, r.ClienteTelefono, r.Notas, r.Estado, r.TokenCancelacion,
                       p.Titulo AS PaginaTitulo, p.Descripcion AS PaginaDescripcion, p.Usuario AS Vendedor,
                       p.Slug AS Slug
                FROM ECRMP_BookingReservas r
                LEFT JOIN ECRMP_BookingPaginas p ON p.IdPagina = r.IdPagina
                WHERE r.IdReserva = @id", new { id = idReserva });
    }

    /// <summary>
    /// The three public methods differ only in the type code. EnviarAsync compares these exact
    /// strings to choose the subject, body and attachment.
    /// </summary>
    public Task<(bool ok, string? error)> EnviarConfirmacionAsync(int idReserva)
        => EnviarAsync(idReserva, "CONFIRMACION");

    public Task<(bool ok, string? error)> EnviarRecordatorioAsync(int idReserva)
        => EnviarAsync(idReserva, "RECORDATORIO");

    public Task<(bool ok, string? error)> EnviarCancelacionAsync(int idReserva)
        => EnviarAsync(idReserva, "CANCELACION");

    /// <summary>
    /// The reservation, the client email and the SMTP account are checked in that order before
    /// anything is built. Each missing piece returns its own error message and nothing is sent. Any
    /// exception, including from loading or sending, is logged and its message returned with ok set
    /// to false.
    /// </summary>
    private async Task<(bool ok, string? error)> EnviarAsync(int idReserva, string tipo)
    {
        try
        {
            var r = await CargarReservaAsync(idReserva);
            if (r == null) return (false, "Reserva no encontrada.");

            string email = (string?)r.ClienteEmail ?? "";
            if (string.IsNullOrWhiteSpace(email)) return (false, "Cliente sin email.");

            var accs = await _smtp.GetAccountsAsync();
            // Only the first active account is used, so when several are active their list order
            // decides.
            var acc = accs.FirstOrDefault(a => a.IsActive);
            if (acc == null) return (false, "Sin cuenta SMTP activa.");

            // The trailing slash is trimmed so that base + "/book/..." has no double slash.
            // Without the setting the base is empty and the cancel link is relative.
            string baseUrl = _config["AppSettings:BaseUrl"]?.TrimEnd('/') ?? "";
            string token = (string?)r.TokenCancelacion ?? "";
            // Assigning from dynamic converts at runtime, so a null date column throws here and is
            // caught below.
            DateTime ini = r.FechaInicio;
            DateTime fin = r.FechaFin;
            string titulo = (string?)r.PaginaTitulo ?? "Reserva";
            string cliente = (string)r.ClienteNombre ?? "";
            string notas = (string?)r.Notas ?? "";

            // Unknown codes fall back to the page title alone. Example: RECORDATORIO with a start
            // at 15:30 gives "⏰ Mañana: {titulo} · 15:30".
            string subj = tipo switch
            {
                "CONFIRMACION" => $"✅ Confirmación · {titulo} · {ini:dd MMM yyyy HH:mm}",
                "RECORDATORIO" => $"⏰ Mañana: {titulo} · {ini:HH:mm}",
                "CANCELACION" => $"❌ Reserva cancelada · {titulo}",
                _ => titulo
            };

            var body = new StringBuilder();
            body.Append("<div style='font-family:Inter,Arial,sans-serif;max-width:560px;color:#1e293b'>");
            body.Append($"<h2 style='color:#2563eb;margin-bottom:4px'>{subj}</h2>");
            body.Append($"<p>Hola <strong>{WebUtility.HtmlEncode(cliente)}</strong>,</p>");
            if (tipo == "CANCELACION")
            {
                body.Append("<p>Tu reserva fue cancelada. Si necesitas reagendar, responde a este correo o agenda de nuevo.</p>");
            }
            else
            {
                // The es-MX culture makes day and month names Spanish whatever the server culture
                // is.
                string fecha = ini.ToString("dddd, dd 'de' MMMM 'de' yyyy", new CultureInfo("es-MX"));
                body.Append("<div style='background:#eff6ff;border-left:4px solid #2563eb;padding:14px;margin:14px 0;border-radius:6px'>");
                body.Append($"<div><strong>📅 {fecha}</strong></div>");
                body.Append($"<div>🕐 {ini:HH:mm} – {fin:HH:mm}</div>");
                body.Append($"<div>👤 Con: {WebUtility.HtmlEncode((string?)r.Vendedor ?? "")}</div>");
                if (!string.IsNullOrEmpty(notas))
                    body.Append($"<div style='margin-top:6px;color:#475569'>📝 {WebUtility.HtmlEncode(notas)}</div>");
                body.Append("</div>");
                // The cancel link appears only when the reservation has a token.
                if (!string.IsNullOrEmpty(token))
                    body.Append($"<p>Si necesitas cancelar:<br/><a href='{baseUrl}/book/cancelar/{token}' style='color:#dc2626'>Cancelar reserva</a></p>");
                body.Append("<p>Se adjunta archivo <code>.ics</code> para agregar a tu calendario.</p>");
            }
            body.Append("</div>");

            // Stays null for cancellations, so no attachment is passed to SendEmailAsync.
            List<(byte[] bytes, string fileName, string contentType)>? adj = null;
            if (tipo != "CANCELACION")
            {
                var icsBytes = GenerarIcs(idReserva, ini, fin, titulo, cliente, (string?)r.Vendedor ?? "", baseUrl);
                adj = new System.Collections.Generic.List<(byte[], string, string)>
                {
                    (icsBytes, $"reserva-{idReserva}.ics", "text/calendar")
                };
            }

            // The plain-text body is empty; only the HTML body carries content.
            await _smtp.SendEmailAsync(acc.AccountId, email, subj, "", body.ToString(), adj);
            return (true, null);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Booking notif {Tipo} reserva {Id}", tipo, idReserva);
            return (false, ex.Message);
        }
    }

    public async Task<byte[]> GenerarIcsAsync(int idReserva)
    {
        var r = await CargarReservaAsync(idReserva);
        // A missing reservation yields an empty array rather than null, so callers must check its
        // length.
        if (r == null) return Array.Empty<byte>();
        string baseUrl = _config["AppSettings:BaseUrl"]?.TrimEnd('/') ?? "";
        return GenerarIcs(idReserva, (DateTime)r.FechaInicio, (DateTime)r.FechaFin,
            (string?)r.PaginaTitulo ?? "Reserva", (string)r.ClienteNombre ?? "", (string?)r.Vendedor ?? "", baseUrl);
    }

    /// <summary>
    /// Start and end are written without a Z or TZID, so they carry no zone; only DTSTAMP is marked
    /// UTC. The UID comes from the reservation id, so every file built for one reservation has the
    /// same UID.
    /// </summary>
    private static byte[] GenerarIcs(int idReserva, DateTime ini, DateTime fin,
        string titulo, string cliente, string vendedor, string baseUrl)
    {
        string fmt(DateTime d) => d.ToString("yyyyMMddTHHmmss");
        string uid = $"reserva-{idReserva}@enlacecomercialpro";
        using var w = new StringWriter();
        w.WriteLine("BEGIN:VCALENDAR");
        w.WriteLine("VERSION:2.0");
        w.WriteLine("PRODID:-//EnlaceComercialPro//CRM//ES");
        w.WriteLine("CALSCALE:GREGORIAN");
        w.WriteLine("METHOD:PUBLISH");
        w.WriteLine("BEGIN:VEVENT");
        w.WriteLine("UID:" + uid);
        w.WriteLine("DTSTAMP:" + fmt(DateTime.UtcNow) + "Z");
        w.WriteLine("DTSTART:" + fmt(ini));
        w.WriteLine("DTEND:" + fmt(fin));
        w.WriteLine("SUMMARY:" + titulo + " · " + cliente);
        w.WriteLine("DESCRIPTION:Reserva agendada con " + vendedor + ".\\nMás info: " + baseUrl);
        w.WriteLine($"ORGANIZER;CN={vendedor}:mailto:{vendedor}@enlacecomercialpro");
        w.WriteLine("STATUS:CONFIRMED");
        w.WriteLine("BEGIN:VALARM");
        // The display alarm fires 60 minutes before DTSTART.
        w.WriteLine("TRIGGER:-PT60M");
        w.WriteLine("ACTION:DISPLAY");
        w.WriteLine("DESCRIPTION:Reserva en 1 hora");
        w.WriteLine("END:VALARM");
        w.WriteLine("END:VEVENT");
        w.WriteLine("END:VCALENDAR");
        return Encoding.UTF8.GetBytes(w.ToString());
    }
}
