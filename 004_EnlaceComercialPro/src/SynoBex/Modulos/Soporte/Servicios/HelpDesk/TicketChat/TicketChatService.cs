/*
 * Backs a public per-ticket chat: it issues or reuses a random token for a ticket, builds a public
 * link from it, resolves a token back to ticket context, lists public messages, and stores client
 * messages. Each public method opens its own connection from _db and disposes it before returning.
 * AgregarMensajeClienteAsync trims and caps the body and saves it through a stored procedure. Only
 * when that returns an id does it call NotificarSiCorrespondeAsync, which throttles mailbox alerts
 * with a conditional UPDATE on the ticket row.
 */
using Dapper;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using System.Data;
using System.Security.Cryptography;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat
{
    /// <summary>Contexto del ticket resuelto por token.</summary>
    public class TicketChatContexto
    {
        public int IdTicket { get; set; }
        /// <summary>
        /// Derived from IdTicket: ticket 42 gives "T-42", the same form used in the notification
        /// body.
        /// </summary>
        public string Folio => $"T-{IdTicket}";
        public string Titulo { get; set; }
        public string Estado { get; set; }
        public string? ClienteNombre { get; set; }
        /// <summary>
        /// Any state other than "Abierto", compared case-insensitively, counts as closed: "abierto"
        /// is open, while "En espera" is closed.
        /// </summary>
        public bool Cerrado => !Estado.Equals("Abierto", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>Mensaje del chat.</summary>
    public class ChatMensajeDto
    {
        public int IdMensaje { get; set; }
        public string Remitente { get; set; }
        public string Cuerpo { get; set; }
        public DateTime FechaCreacion { get; set; }
    }

    public class TicketChatService : ITicketChatService
    {
        private readonly ICrmDbContext _db;
        private readonly IHttpContextAccessor _http;
        private readonly IConfiguration _config;
        private readonly INotificacionesService _notif;

        private const int DiasExpiracion = 180;
        private const int MaxCaracteresCuerpo = 4000;
        private const int MinutosEntreAvisos = 5;

        public TicketChatService(ICrmDbContext db, IHttpContextAccessor http, IConfiguration config, INotificacionesService notif)
        {
            _db = db; _http = http; _config = config; _notif = notif;
        }

        public async Task<string> ObtenerOCrearTokenAsync(int idTicket)
        {
            using IDbConnection conn = _db.OpenConnection();
            // Reuses the active, unexpired token with the latest expiry, so repeated link requests
            // for a ticket return the same URL.
            var existente = await conn.ExecuteScalarAsync<string?>(
                "SELECT TOP 1 Token FROM Soporte.TicketsHDToken WHERE IdTicket = @id AND Activo = 1 AND FechaExpiracion > SYSDATETIME() ORDER BY FechaExpiracion DESC;",
                new { id = idTicket });

            if (!string.IsNullOrEmpty(existente)) return existente;

            // 32 random bytes encode to 44 Base64 characters with one '=' pad. Swapping '+' and
            // '/' for '-' and '_' and trimming the pad leaves a 43-character token that can sit in
            // a URL path.
            var token = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32))
                .Replace('+', '-').Replace('/', '_').TrimEnd('=');

            try
            {
                // Expiry is computed by the database clock, DiasExpiracion (180) days ahead.
                await conn.ExecuteAsync(
                    "INSERT INTO Soporte.TicketsHDToken (IdTicket, Token, FechaExpiracion, Activo) VALUES (@id, @token, DATEADD(DAY, @dias, SYSDATETIME()), 1);",
                    new { id = idTicket, token, dias = DiasExpiracion });
                return token;
            }
            catch
            {
                // Any insert failure is swallowed. The same lookup runs again, and the generated
                // value is returned when no valid row is found.
                var guardado = await conn.ExecuteScalarAsync<string?>(
                    "SELECT TOP 1 Token FROM Soporte.TicketsHDToken WHERE IdTicket = @id AND Activo = 1 AND FechaExpiracion > SYSDATETIME() ORDER BY FechaExpiracion DESC;",
                    new { id = idTicket });
                return guardado ?? token;
            }
        }

        public async Task<string> ConstruirLinkAsync(int idTicket)
        {
            var token = await ObtenerOCrearTokenAsync(idTicket);
            // The helper receives the current request when there is one, plus configuration.
            // Trimming the trailing slash avoids a double slash when the path is joined.
            var raiz = EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones.TicketNotificacionHelper.ResolverBaseUrl(_http?.HttpContext?.Request, _config).TrimEnd('/');
            return $"{raiz}/Crm/TicketChat/{token}";
        }

        public async Task<TicketChatContexto?> ValidarTokenAsync(string token)
        {
            // A blank token returns null without querying. An unmatched token also yields null,
            // because QueryFirstOrDefaultAsync returns default when no row comes back.
            if (string.IsNullOrWhiteSpace(token)) return null;
            using IDbConnection conn = _db.OpenConnection();
            return await conn.QueryFirstOrDefaultAsync<TicketChatContexto>(
                "EXEC ticketChat_validarToken @token;",
                new { token });
        }

        public async Task<IEnumerable<ChatMensajeDto>> MensajesPublicosAsync(int idTicket, int desdeId)
        {
            using IDbConnection conn = _db.OpenConnection();
            return await conn.QueryAsync<ChatMensajeDto>(
                "EXEC ticketChat_mensajesPublicos @id, @desde;",
                new { id = idTicket, desde = desdeId });
        }

        public async Task<int?> AgregarMensajeClienteAsync(int idTicket, string cuerpo)
        {
            // A null body becomes empty. A whitespace-only body returns null and nothing is
            // stored.
            cuerpo = (cuerpo ?? "").Trim();
            if (cuerpo.Length == 0) return null;
            // The cap applies after trimming: a 5000-character body keeps its first 4000 UTF-16
            // characters.
            if (cuerpo.Length > MaxCaracteresCuerpo) cuerpo = cuerpo[..MaxCaracteresCuerpo];

            using IDbConnection conn = _db.OpenConnection();
            int? idMensaje = await conn.ExecuteScalarAsync<int?>(
                "EXEC ticketChat_agregarMensajeCliente @id, @cuerpo;",
                new { id = idTicket, cuerpo });

            // A null id from the procedure means no message id was returned, so no alert is
            // attempted.
            if (idMensaje is not null)
            {
                // Any notification error is discarded, so the caller still gets the saved id.
                try
                {
                    await NotificarSiCorrespondeAsync(idTicket);
                }
                catch { /* un fallo de notificación no afecta el mensaje, que ya se guardó */ }
            }

            return idMensaje;
        }

        /// <summary>Avisa al buzón del ticket, como mucho una vez cada <see cref="MinutosEntreAvisos"/> minutos.</summary>
        private async Task NotificarSiCorrespondeAsync(int idTicket)
        {
            using IDbConnection conn = _db.OpenConnection();
            var idBuzon = await conn.ExecuteScalarAsync<string?>(
                "SELECT IdBuzon FROM Soporte.TicketsHD WHERE IdTicket = @id AND Activo = 1;",
                new { id = idTicket });

            // Tickets with no active row or no mailbox are never notified.
            if (string.IsNullOrWhiteSpace(idBuzon)) return;

            // A single statement both checks the window and claims it. If the last alert was at
            // minute 0, a message at minute 3 updates 0 rows and a message at minute 6 updates 1.
            int marcados = await conn.ExecuteAsync(
                "UPDATE Soporte.TicketsHD SET FechaAvisoChat = SYSDATETIME() WHERE IdTicket = @id AND (FechaAvisoChat IS NULL OR FechaAvisoChat < DATEADD(MINUTE, -@min, SYSDATETIME()));",
                new { id = idTicket, min = MinutosEntreAvisos });

            // The stamp is written before sending, so a send that throws still uses up the
            // five-minute window.
            if (marcados == 0) return;

            await _notif.EnviarAsync(
                idBuzon,
                "Nuevo mensaje del cliente",
                $"El cliente escribió en el chat del ticket T-{idTicket}.",
                "chat",
                $"/soporte/tickets/{idTicket}",
                "Soporte",
                "TicketsHD",
                idTicket);
        }
    }
}
