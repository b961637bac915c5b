/*
 * Turns a booking id into an HTML email for the booking contact, and builds an iCalendar file for
 * the same booking. The three public send methods pass a type constant to EnviarNotificacionAsync.
 * That method loads the active booking with its contact and prospect, chooses a subject by type,
 * composes the body, attaches the calendar bytes unless the type is cancellation, and sends
 * through SmtpEmailService. GenerarIcsAsync reuses the same load and builder to return the
 * calendar file alone. The builder writes every line through AgregarLinea, and text values pass
 * through Escapar first.
 */
using EnlaceComercialPro.Services.Crm;
using System.Text;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking
{
    /// <summary>
    /// Servicio de notificaciones para el módulo de reservas. Construye y envía por correo
    /// (a través de <see cref="SmtpEmailService"/>) la confirmación, el recordatorio y la
    /// cancelación al contacto de la reserva. La confirmación y el recordatorio llevan un
    /// <c>.ics</c> adjunto para añadir la cita a la agenda. Los fallos se devuelven como
    /// motivo, sin tumbar la operación principal.
    /// </summary>
    public partial class BookingNotificacionesService : IBookingNotificacionesService
    {
        /// <summary>
        /// Source of the SQL connection used by CargarReservaAsync; each load opens and disposes
        /// its own connection.
        /// </summary>
        private readonly ICrmDbContext          _dbContext;
        private readonly SmtpEmailService       _emailService;
        /// <summary>
        /// Read on each call for BRANDING_CurrentDomainUrl and BOOKING_TimeZoneOffsetMinutos rather
        /// than cached in this class.
        /// </summary>
        private readonly IConfiguration         _config;
        private readonly ILogger<BookingNotificacionesService> _logger;

        public BookingNotificacionesService(ICrmDbContext db, SmtpEmailService smtp, IConfiguration config, ILogger<BookingNotificacionesService> logger)
        {
            _dbContext    = db;
            _emailService = smtp;
            _config       = config;
            _logger       = logger;
        }

	        /// <summary>
	        /// Datos de la reserva + cuenta del cliente necesarios para construir el correo.
	        /// CONT_EMail se guarda AES-256; se desencripta aquí para usarlo en el envío.
	        /// </summary>
	        private async Task<dynamic?> CargarReservaAsync(int idReserva)
	        {
	            // The connection lives only for this query; the returned dynamic row is read after
	            // it is disposed.
	            using var cn = _dbContext.OpenConnection();
	            // Only active bookings are returned, otherwise null. The LEFT JOINs keep a booking
	            // with no contact or prospect, and then CONT_EMail comes back null and the caller
	            // reports a missing email. The address is decrypted in SQL only when
	            // CONT_EMail_Encriptado is 1.
	            return await cn.QueryFirstOrDefaultAsync<dynamic>(@"
	                SELECT 
	                    r.ID_Reserva, r.FechaHoraInicio, r.FechaHoraFin, r.Titulo, r.Notas,
	                    r.PublicConfirmToken, r.PublicCancelarToken,
	                    c.CONT_Nombre,
	                    CASE WHEN c.CONT_EMail_Encriptado = 1
	                         THEN dbo.fn_DecryptAES256(c.CONT_EMail)
	                         ELSE c.CONT_EMail END AS CONT_EMail,
	                    p.CP_RazonSocial
	                FROM CRM_Reservas r
	                LEFT JOIN CRM_Contactos c ON c.ID_Contacto = r.ID_Contacto
	                LEFT JOIN CRM_Prospectos p ON p.Id = r.ID_Prospecto
	                WHERE r.ID_Reserva = @id AND r.CR_Activo = 1",
	                new { id = idReserva });
	        }

        /// <summary>
        /// Etiqueta de la zona horaria que acompaña a las horas del correo: el valor de
        /// BOOKING_TimeZoneOffsetMinutos si está configurado o, si no, el desfase UTC de la
        /// zona local para la fecha indicada.
        /// </summary>
        private string HoraEnRegion(DateTime cuando)
        {
            // A configured value wins and is returned as text, only trimmed, with no conversion;
            // for example " UTC+1 " becomes "UTC+1".
            var reg = _config["BOOKING_TimeZoneOffsetMinutos"];
            if (!string.IsNullOrWhiteSpace(reg))
                return reg.Trim();

            // Uses the offset for that date, so daylight saving at the booking's start is
            // respected. Example: an offset of -03:00 fails the >= check, which gives "-", and the
            // hours:minutes format prints the magnitude 03:00, so the label is UTC-03:00.
            var offset = TimeZoneInfo.Local.GetUtcOffset(cuando);
            return "UTC" + (offset >= TimeSpan.Zero ? "+" : "-") + offset.ToString(@"hh\:mm").Replace("-", "");
        }

        /// <summary>
        /// Envía la notificación <paramref name="tipo"/> (<see cref="TipoConfirmacion"/>,
        /// <see cref="TipoRecordatorio"/> o <see cref="TipoCancelacion"/>) a la cuenta del
        /// contacto de la reserva <paramref name="idReserva"/>.
        /// </summary>
        /// <returns>
        /// <c>true</c> si se envió bien; <c>false</c> con el motivo si no se encontró la
        /// reserva, el contacto no tiene email, el envío no se completó o se produjo un
        /// error al construir o enviar el correo (en este último caso se registra en el log).
        /// </returns>
        public async Task<(bool Ok, string? Motivo)> EnviarConfirmacionAsync(int idReserva)
            => await EnviarNotificacionAsync(idReserva, TipoConfirmacion);

        /// <summary>
        /// Same flow and result contract as EnviarConfirmacionAsync, with the reminder subject
        /// showing only the start hour.
        /// </summary>
        public async Task<(bool Ok, string? Motivo)> EnviarRecordatorioAsync(int idReserva)
            => await EnviarNotificacionAsync(idReserva, TipoRecordatorio);

        /// <summary>
        /// Cancellation gets its own subject, a short body with no time or link, and no .ics
        /// attachment.
        /// </summary>
        public async Task<(bool Ok, string? Motivo)> EnviarCancelacionAsync(int idReserva)
            => await EnviarNotificacionAsync(idReserva, TipoCancelacion);

        /// <summary>
        /// Shared path for all three notifications. The two guard returns run before the try. From
        /// the try onward, any exception is logged with type and id and turned into a generic
        /// reason, including a failed DateTime cast of a NULL date column.
        /// </summary>
        private async Task<(bool Ok, string? Motivo)> EnviarNotificacionAsync(int idReserva, string tipo)
        {
            dynamic? reserva = await CargarReservaAsync(idReserva);
            if (reserva == null)
                return (false, "No se encontró la reserva indicada.");

            // A null or blank address stops here, and no send is attempted.
            string emailTo = (string?)reserva.CONT_EMail ?? "";
            if (string.IsNullOrWhiteSpace(emailTo))
                return (false, "El contacto no tiene un email válido para enviar la notificación.");

            try
            {
                // The trailing slash is trimmed so the cancel link and the .ics description join
                // with a single slash. Without the setting, baseUrl is empty and the link starts
                // at /reservas.
                string baseUrl = _config["BRANDING_CurrentDomainUrl"]?.TrimEnd('/') ?? "";
                string tokenCancelar = (string?)reserva.PublicCancelarToken ?? "";
                DateTime ini = reserva.FechaHoraInicio;
                DateTime fin = reserva.FechaHoraFin;
                string titulo = (string?)reserva.Titulo ?? "Reserva";
                // The zone label is derived from the start time and shown after the hour range.
                string cuando = HoraEnRegion(ini);

                string asunto;
                // An unknown type value falls to default: the subject is just the title, and the
                // body and attachment follow the non-cancellation path.
                switch (tipo)
                {
                    case TipoConfirmacion:
                        asunto = $"Reserva confirmada: {titulo} - {ini:dd/MM/yyyy HH:mm}";
                        break;
                    case TipoRecordatorio:
                        asunto = $"Recordatorio: {titulo} - {ini:HH:mm}";
                        break;
                    case TipoCancelacion:
                        asunto = $"Reserva cancelada: {titulo}";
                        break;
                    default:
                        asunto = titulo;
                        break;
                }

                var cuerpo = new StringBuilder();
                cuerpo.Append("<div style=\"font-family:Roboto,Arial,sans-serif;color:#1f2937\">");
                // The subject is HTML-encoded because it embeds the booking title.
                cuerpo.Append($"<h2 style=\"font-size:18px;margin:0 0 12px\">{System.Net.WebUtility.HtmlEncode(asunto)}</h2>");
                cuerpo.Append("<p>Hola,</p>");
                if (tipo == TipoCancelacion)
                {
                    cuerpo.Append("<p>Tu reserva se ha cancelado.</p>");
                }
                else
                {
                    // A fixed es-ES culture keeps day and month names in Spanish whatever the
                    // server culture is.
                    string fechaLarga = ini.ToString("dddd, d 'de' MMMM 'de' yyyy", new System.Globalization.CultureInfo("es-ES"));
                    cuerpo.Append("<div style=\"border:1px solid #e5e7eb;border-radius:8px;padding:12px;margin:12px 0\">");
                    cuerpo.Append($"<div style=\"font-weight:600\">{System.Net.WebUtility.HtmlEncode(titulo)}</div>");
                    cuerpo.Append($"<div>{fechaLarga}</div>");
                    cuerpo.Append($"<div>{ini:HH:mm} - {fin:HH:mm} ({System.Net.WebUtility.HtmlEncode(cuando)})</div>");
                    cuerpo.Append("</div>");
                    // The cancel link appears only when the booking has a cancel token; the token
                    // is URL-escaped for the path.
                    if (!string.IsNullOrEmpty(tokenCancelar))
                        cuerpo.Append($"<p>Si necesitas cancelar la cita, puedes hacerlo desde <a href=\"{baseUrl}/reservas/cancelar/{Uri.EscapeDataString(tokenCancelar)}\">este enlace</a>.</p>");
                    cuerpo.Append("<p style=\"font-size:12px;color:#6b7280\">Adjuntamos un archivo .ics con el resumen de la cita, para añadirlo fácilmente a tu agenda.</p>");
                    cuerpo.Append("<p>Un saludo.</p>");
                }
                cuerpo.Append("</div>");

                // Stays null for cancellations, so no attachment is sent.
                List<(byte[] Datos, string NombreFichero, string ContentType)>? adjuntos = null;
                if (tipo != TipoCancelacion)
                {
                    // Passes no client name, so the event summary in the emailed file is just the
                    // title, while GenerarIcsAsync adds the contact name.
                    byte[] ics = GenerarIcs(idReserva, ini, fin, titulo, null, baseUrl);
                    adjuntos = new List<(byte[] Datos, string NombreFichero, string ContentType)>
                    {
                        (ics, $"reserva-{idReserva}.ics", "text/calendar; charset=utf-8; method=PUBLISH")
                    };
                }

                // Sent at once (not queued); the returned ok is mapped straight to the result below.
                const bool usarJob = false;
                // Sends with no account id, so the system mailbox is used; a false result becomes the
                // generic incomplete-send reason.
                var ok = await _emailService.EnviarConCuentaOSistemaAsync(
                    accountId: null,
                    toEmail: emailTo!,
                    subject: asunto,
                    htmlBody: cuerpo.ToString(),
                    attachments: adjuntos);

                return ok
                    ? (true, null)
                    : (false, "El envío de notificación no se completó correctamente.");
            }
            catch (Exception ex)
            {
                // Structured log with named placeholders, so type and booking id can be searched
                // separately.
                _logger.LogError(ex, "Error enviando notificación {TipoNotificacion} de la reserva {ReservaId}", tipo, idReserva);
                return (false, "Error al construir o enviar la notificación.");
            }
        }

        /// <summary>
        /// Genera el fichero <c>.ics</c> (RFC 5545) de la reserva, con un UID estable basado en
        /// <paramref name="idReserva"/> y el host de la plataforma, para que los clientes de
        /// calendario identifiquen la misma cita. Devuelve un array vacío si la reserva no existe.
        /// </summary>
        public async Task<byte[]> GenerarIcsAsync(int idReserva)
        {
            // Same load as sending, so an inactive or unknown booking gives an empty array rather
            // than null; callers should check Length.
            var reserva = await CargarReservaAsync(idReserva);
            if (reserva == null)
                return Array.Empty<byte>();
            string baseUrl = _config["BRANDING_CurrentDomainUrl"]?.TrimEnd('/') ?? "";
            // Unlike the emailed file, this one passes the contact name, giving a summary such as
            // "Title - Name".
            return GenerarIcs(idReserva, (DateTime)reserva.FechaHoraInicio, (DateTime)reserva.FechaHoraFin, (string?)reserva.Titulo ?? "Reserva", (string?)reserva.CONT_Nombre, baseUrl);
        }

        /// <summary>
        /// Escapes TEXT values for iCalendar. The backslash goes first so backslashes added by
        /// later replacements are not doubled. CRLF is handled before a lone CR or LF, so one line
        /// break becomes one \n. Example: "a,b" CRLF "c" becomes a\,b\nc.
        /// </summary>
        private static string Escapar(string? v)
            => (v ?? "")
                .Replace("\\", "\\\\")
                .Replace("\r\n", "\\n")
                .Replace("\n", "\\n")
                .Replace("\r", "\\n")
                .Replace(",", "\\,")
                .Replace(";", "\\;");

	        /// <summary>
	        /// Línea para el .ics con el límite de 75 octetos de RFC 5545 respetado (línea
	        /// continuada con un espacio inicial en la siguiente).
	        /// </summary>
	        private static void AgregarLinea(StringBuilder sb, string linea)
	        {
	            // Folds by UTF-8 byte count, not by characters, so a letter such as á counts as 2
	            // bytes.
	            var utf8 = Encoding.UTF8;
	            int bytes75 = 0;
	            var actual = new StringBuilder();
	            foreach (var car in linea)
	            {
	                int bCar = utf8.GetByteCount(car.ToString());
	                // Breaks before the character that would pass the limit, so no character is
	                // split. Example, if the limit is 75: 100 ASCII characters give 75 bytes, then
	                // CRLF, a space and the remaining 25.
	                if (bytes75 + bCar > RfcTamanoMaximoLinea)
	                {
	                    sb.Append(actual).Append("\r\n ");
	                    actual.Clear();
	                    bytes75 = 1; // el espacio inicial de continuación también ocupa sitio
	                }
	                actual.Append(car);
	                bytes75 += bCar;
	            }
	            // Every line ends in CRLF, as iCalendar requires, including the last one.
	            sb.Append(actual).Append("\r\n");
	        }

	        private static byte[] GenerarIcs(int idReserva, DateTime ini, DateTime fin, string titulo, string? cliente, string baseUrl)
	        {
	            // Fallback host for the UID when baseUrl is not an absolute URI.
	            string host = "enlace-comercial.pro";
	            try { if (Uri.TryCreate(baseUrl, UriKind.Absolute, out var u)) host = u.Host; } catch { }

	            var sb = new StringBuilder();
	            AgregarLinea(sb, "BEGIN:VCALENDAR");
	            AgregarLinea(sb, "VERSION:2.0");
	            AgregarLinea(sb, "PRODID:-//Booking//ES");
	            AgregarLinea(sb, "CALSCALE:GREGORIAN");
	            AgregarLinea(sb, "METHOD:PUBLISH");
	            AgregarLinea(sb, "BEGIN:VEVENT");
	            // The UID depends only on id and host, so the confirmation and reminder files
	            // update the same calendar event.
	            AgregarLinea(sb, $"UID:reserva-{idReserva}@{host}");
	            // Generation time, taken directly in UTC.
	            AgregarLinea(sb, $"DTSTAMP:{DateTime.UtcNow:yyyyMMddTHHmmssZ}");
	            // Start and end go through FormatoIcsUtc so the Z suffix matches a real UTC time.
	            AgregarLinea(sb, $"DTSTART:{FormatoIcsUtc(ini)}");
	            AgregarLinea(sb, $"DTEND:{FormatoIcsUtc(fin)}");
	            // The summary is the title, plus the client when a name is given; commas or
	            // semicolons in either are escaped.
	            AgregarLinea(sb, $"SUMMARY:{Escapar(string.IsNullOrWhiteSpace(cliente) ? titulo : $"{titulo} - {cliente}")}");
	            if (!string.IsNullOrWhiteSpace(baseUrl))
	                AgregarLinea(sb, $"DESCRIPTION:{Escapar($"Más reservas desde {baseUrl}")}");
	            // The sequence is 0 for every generated file, whatever the notification type.
	            AgregarLinea(sb, "SEQUENCE:0");
	            AgregarLinea(sb, "STATUS:CONFIRMED");
	            AgregarLinea(sb, "TRANSP:OPAQUE");
	            AgregarLinea(sb, "CLASS:PUBLIC");
	            AgregarLinea(sb, "PRIORITY:5");
	            AgregarLinea(sb, "X-MICROSOFT-CDO-BUSYSTATUS:BUSY");
	            AgregarLinea(sb, "END:VEVENT");
	            AgregarLinea(sb, "END:VCALENDAR");

	            // Encoding.UTF8.GetBytes writes no byte order mark, so the file starts directly
	            // with BEGIN:VCALENDAR.
	            return Encoding.UTF8.GetBytes(sb.ToString());
	        }

        /// <summary>
        /// DTSTART/DTEND con sufijo Z deben ir en UTC real. Interpreta la hora recibida como
        /// hora de la zona local (sin tener en cuenta su Kind) y la convierte a UTC para que
        /// cada cliente de calendario (Outlook, Google) la sitúe bien.
        /// </summary>
        internal static string FormatoIcsUtc(DateTime d)
            => TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(d, DateTimeKind.Unspecified), TimeZoneInfo.Local).ToString("yyyyMMddTHHmmssZ");
    }
}
