/*
 * Uses the AI service on a stored ticket in two ways: classifying it into category, priority,
 * suggested level and skills as a typed result, and drafting a reply to the customer. Both first
 * read the ticket's title and description and return null for an unknown ticket id, without
 * calling the model. The reply draft also sends the prospect name and the most recent messages
 * with internal notes removed, in chronological order.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Ia;

public class HelpDeskIaService : IHelpDeskIaService
{
    private readonly ICrmDbContext _db;
    private readonly IAIService _ai;

    public HelpDeskIaService(ICrmDbContext db, IAIService ai)
    {
        _db = db;
        _ai = ai;
    }

    public async Task<IaClasificacionResp?> ClasificarAsync(int idTicket)
    {
        using var cnn = _db.OpenConnection();
        // A nullable tuple lets a missing row come back as null instead of a default tuple holding
        // null strings, which is what the check below relies on.
        var t = await cnn.QueryFirstOrDefaultAsync<(string Titulo, string Descripcion)?>(
            "SELECT Titulo, Descripcion FROM ECRMP_HelpDesk_Tickets WHERE IdTicket = @id",
            new { id = idTicket });
        if (t == null) return null;

        // The key names and allowed values in this prompt define what the model returns for
        // mapping into IaClasificacionResp, so editing them changes the result shape.
        var systemPrompt = @"Eres un agente clasificador de tickets de soporte técnico para una empresa que distribuye BriteVex, Microsoft y soluciones SAT. Responde SOLO con JSON válido con esta estructura:
{
  ""categoria"": ""BriteVex|Microsoft|SAT/Facturación|Hardware/Red"",
  ""prioridad"": ""BAJA|MEDIA|ALTA"",
  ""nivelSugerido"": 1-4,
  ""skills"": [""BriteVex-Comercial"", ""SAT-Timbrado"", ...],
  ""razonamiento"": ""breve justificación""
}
Reglas: prioridad ALTA si menciona 'facturación detenida', 'producción parada', 'error crítico'. Nivel 3+ si requiere migración o SQL avanzado. Nivel 4 sólo para bugs de fábrica.";

        var userMsg = $"Título: {t.Value.Titulo}\n\nDescripción: {t.Value.Descripcion}";
        return await _ai.GetStructuredCompletionAsync<IaClasificacionResp>(userMsg, systemPrompt);
    }

    public async Task<string?> SugerirRespuestaAsync(int idTicket)
    {
        using var cnn = _db.OpenConnection();
        var t = await cnn.QueryFirstOrDefaultAsync<(string Titulo, string Descripcion, string? Cliente)?>(@"
                SELECT t.Titulo, t.Descripcion, p.Nombre
                FROM ECRMP_HelpDesk_Tickets t
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                WHERE t.IdTicket = @id",
            new { id = idTicket });
        if (t == null) return null;

        // Takes the 8 newest rows by FechaCreacion, then Reverse puts them oldest first. Internal
        // notes count toward the 8 before being filtered out, so the history can hold fewer than
        // eight messages.
        var msgs = (await cnn.QueryAsync<(string Remitente, string Cuerpo, bool Interno)>(@"
                SELECT TOP 8 Remitente, Cuerpo, Interno FROM ECRMP_HelpDesk_Mensajes
                WHERE IdTicket = @id ORDER BY FechaCreacion DESC",
            new { id = idTicket })).Reverse().ToList();

        var systemPrompt = @"Eres un agente senior de soporte técnico BriteVex/Microsoft/SAT. Redacta una respuesta amable, concreta y útil al cliente. Máximo 6 oraciones. Si no tienes información suficiente para resolver, pide datos específicos (capturas, versión, log) en bullets. NO inventes pasos. Empieza con 'Hola ' + nombre del cliente. Termina con 'Quedo atento'. Sin markdown.";

        var hist = string.Join("\n", msgs.Where(m => !m.Interno).Select(m => $"{m.Remitente}: {m.Cuerpo}"));
        // A missing prospect name falls back to the word "cliente", which the prompt's greeting
        // rule then uses.
        var userMsg = $"Cliente: {t.Value.Cliente ?? "cliente"}\nTítulo: {t.Value.Titulo}\nDescripción inicial: {t.Value.Descripcion}\n\nHISTORIAL:\n{hist}";

        return await _ai.GetCompletionAsync(userMsg, systemPrompt);
    }
}
