/*
 * Builds an HTML summary of one help-desk ticket and emails it. EnviarAsync loads the ticket
 * joined with its prospect and picks a recipient. It then reads the message thread, with internal
 * notes only when asked, and the ticket's attachment list, and renders everything into one HTML
 * body. That body goes out through the first active SMTP account, after which an internal message
 * on the ticket records where it was sent. Only the send and logging steps are inside the try, so
 * errors from the earlier queries are not turned into (false, message) results.
 */
using System.Net;
using System.Text;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.HelpDesk.Adjuntos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Resumen;

public class HelpDeskResumenService : IHelpDeskResumenService
{
    private readonly ICrmDbContext _db;
    private readonly SmtpEmailService _smtp;
    private readonly IAdjuntosService _adjuntos;
    private readonly IHelpDeskRepository _repo;

    public HelpDeskResumenService(ICrmDbContext db, SmtpEmailService smtp, IAdjuntosService adjuntos,
        IHelpDeskRepository repo)
    {
        _db = db; _smtp = smtp; _adjuntos = adjuntos; _repo = repo;
    }

    public async Task<(bool Ok, string? Error)> EnviarAsync(int idTicket, EnviarResumenReq req, string usuario)
    {
        using var c = _db.OpenConnection();
        var t = await c.QueryFirstOrDefaultAsync(@"
                SELECT t.IdTicket, t.Titulo, t.Descripcion, t.Estado, t.Prioridad, t.Nivel,
                       t.FechaCreacion, t.FechaCierre,
                       p.Nombre AS ClienteNombre, p.Correo AS ClienteCorreo, p.Empresa AS ClienteEmpresa
                FROM ECRMP_HelpDesk_Tickets t
                INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                WHERE t.IdTicket = @id", new { id = idTicket });
        // An unknown ticket id returns before any message, attachment or mail work is done.
        if (t is null) return (false, "Ticket no encontrado.");

        // An explicit Destinatario wins. Otherwise the client's stored email is used, with null
        // turned into "" so the check below rejects it.
        var destino = string.IsNullOrWhiteSpace(req.Destinatario)
            ? (string?)((dynamic)t).ClienteCorreo ?? ""
            : req.Destinatario!;
        if (string.IsNullOrWhiteSpace(destino))
            return (false, "El cliente no tiene correo registrado y no se especificó destinatario.");

        // incluirInternas is passed as 1 or 0. With 1 the OR clause accepts every row; with 0 only
        // rows with Interno = 0 remain. Messages come oldest first so the thread reads
        // chronologically.
        var mensajes = (await c.QueryAsync(@"
                SELECT Remitente, Cuerpo, Interno, FechaCreacion
                FROM ECRMP_HelpDesk_Mensajes
                WHERE IdTicket = @id
                  AND (@incluirInternas = 1 OR Interno = 0)
                ORDER BY FechaCreacion ASC", new { id = idTicket, incluirInternas = req.IncluirNotasInternas ? 1 : 0 })).ToList();

        var adjuntos = await _adjuntos.ListarPorTicketAsync(idTicket);

        var sb = new StringBuilder();
        sb.Append("<div style='font-family:Inter,Arial,sans-serif;max-width:680px;margin:auto;color:#1e293b;'>");
        sb.Append($"<h2 style='color:#1e40af'>Resumen Ticket #TK-{idTicket}</h2>");
        // Text from the database is HTML-encoded before insertion. A missing company name shows as
        // "Cliente", and the date format is applied with the current culture.
        sb.Append($"<p style='color:#64748b'>{WebUtility.HtmlEncode((string?)((dynamic)t).ClienteEmpresa ?? "Cliente")} · {((DateTime)((dynamic)t).FechaCreacion).ToString("dd MMM yyyy")}");
        // The closing date is appended only for tickets that have one, so the line reads as a
        // created → closed range.
        if (((dynamic)t).FechaCierre != null) sb.Append($" → {((DateTime)((dynamic)t).FechaCierre).ToString("dd MMM yyyy")}");
        sb.Append("</p>");
        if (!string.IsNullOrWhiteSpace(req.MensajeAdicional))
        {
            // Encoding runs before newlines become <br/>, so the added tags survive while any
            // markup typed by the user stays escaped.
            sb.Append($"<div style='background:#eff6ff;border-left:4px solid #2563eb;padding:12px;margin:16px 0;border-radius:6px'>{WebUtility.HtmlEncode(req.MensajeAdicional).Replace("\n","<br/>")}</div>");
        }
        sb.Append("<h3 style='margin-top:24px'>Asunto</h3>");
        sb.Append($"<p><b>{WebUtility.HtmlEncode((string?)((dynamic)t).Titulo)}</b></p>");
        sb.Append($"<p style='white-space:pre-wrap'>{WebUtility.HtmlEncode((string?)((dynamic)t).Descripcion ?? "")}</p>");

        sb.Append("<h3 style='margin-top:24px'>Hilo de la atención</h3>");
        foreach (var m in mensajes)
        {
            // Internal notes get an amber background and border, and public messages get slate and
            // blue, so they stay distinct when notes are included.
            var bg = (bool)((dynamic)m).Interno ? "#fffbeb" : "#f1f5f9";
            var color = (bool)((dynamic)m).Interno ? "#f59e0b" : "#3b82f6";
            sb.Append($"<div style='background:{bg};border-left:4px solid {color};padding:10px 14px;margin:8px 0;border-radius:6px'>");
            sb.Append($"<div style='font-size:.85rem;color:#64748b'><b>{WebUtility.HtmlEncode((string?)((dynamic)m).Remitente)}</b> · {((DateTime)((dynamic)m).FechaCreacion).ToString("dd MMM yyyy HH:mm")}</div>");
            sb.Append($"<div style='white-space:pre-wrap;margin-top:4px'>{WebUtility.HtmlEncode((string?)((dynamic)m).Cuerpo)}</div>");
            sb.Append("</div>");
        }

        if (adjuntos.Count > 0)
        {
            sb.Append("<h3 style='margin-top:24px'>Archivos adjuntos</h3><ul>");
            foreach (var a in adjuntos)
            {
                sb.Append($"<li>{WebUtility.HtmlEncode(a.NombreOriginal)} <span style='color:#94a3b8'>({a.TamanoBytes/1024} KB)</span></li>");
            }
            sb.Append("</ul>");
        }

        sb.Append("<hr style='border:0;border-top:1px solid #e2e8f0;margin:24px 0'/>");
        sb.Append("<p style='color:#64748b;font-size:.85rem'>Si hay algún punto que necesite revisión adicional, responde a este correo y reabrimos el caso.</p>");
        sb.Append("</div>");

        // Enviar vía SmtpEmailService
        try
        {
            // Only the first account with IsActive set is used. If none is active, the method
            // returns an error without sending.
            var acct = (await _smtp.GetAccountsAsync()).FirstOrDefault(a => a.IsActive);
            if (acct is null) return (false, "Sin cuenta de correo configurada en ECP.");
            // The subject uses the raw title rather than the encoded one because it is a mail
            // header, not HTML.
            string asunto = $"Resumen Ticket #TK-{idTicket} — {(string?)((dynamic)t).Titulo}";
            // The plain-text body is empty; only the HTML body carries content.
            await _smtp.SendEmailAsync(acct.AccountId, destino, asunto, "", sb.ToString());

            // Registrar como mensaje interno "Resumen enviado"
            await _repo.AgregarMensajeAsync(idTicket, new NuevoMensajeRequest
            {
                Cuerpo = $"📧 Resumen enviado por correo a {destino}",
                Interno = true
            }, usuario);

            // The log entry is written after the send. If logging throws, the mail has already
            // gone, yet the catch reports failure.
            return (true, null);
        }
        catch (Exception ex)
        {
            // The exception text is appended to the message returned to the caller.
            return (false, "No se pudo enviar el resumen: " + ex.Message);
        }
    }
}
