/*
 * Gathers one prospect's database record, its active phone lines and its referral channels over a
 * single connection, and flattens them into a plain-text summary. The summary goes to the AI
 * service as user content, alongside a fixed system prompt that demands a JSON-only reply with
 * tier, profile, key points, opening script, questions, objections and next step. The reply is
 * requested as a ProspectoIaAnalisis. Nothing is written back to the database.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using System.Text;
using Dapper;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Holds no per-call state, so every call rebuilds its summary from the current database rows.
/// </summary>
public class PipelineIaService : IPipelineIaService
{
    private readonly ICrmDbContext _db;
    private readonly IAIService _ai;
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;

    /// <summary>
    /// All three dependencies are only stored here; connections are opened per call, not in the
    /// constructor.
    /// </summary>
    public PipelineIaService(
        ICrmDbContext db,
        IAIService ai,
        Microsoft.Extensions.Configuration.IConfiguration config)
    {
        _db = db;
        _ai = ai;
        _config = config;
    }

    public async Task<ProspectoIaAnalisis?> AnalizarProspectoAsync(int idProspecto, string? vendedor = null)
    {
        // Falls back to "gemini-2.0-flash" when the setting is missing, empty or whitespace; the
        // value is only printed into the summary and is not passed to the AI call.
        var groqModel = _config["Google:Gemini:Model"] is { } m && !string.IsNullOrWhiteSpace(m) ? m : "gemini-2.0-flash";
        // One connection serves all three queries in sequence and is disposed when the method
        // returns.
        using var conn = _db.OpenConnection();

        var prospecto = await conn.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT * FROM Crm.Prospectos WHERE IdProspecto = @Id", new { id = idProspecto });

        // An unknown id returns null before the line and channel queries and before any AI call.
        if (prospecto is null) return null;

        // Only rows with Activo = 1 are listed, so inactive lines never reach the summary.
        var lineas = (await conn.QueryAsync<dynamic>(
            "SELECT * FROM Crm.ProspectosLineas WHERE IdProspecto = @Id AND Activo = 1",
            new { id = idProspecto })).ToList();

        var canales = (await conn.QueryAsync<string>(
            "SELECT Canal FROM Crm.ProspectosCanales WHERE IdProspecto = @Id",
            new { id = idProspecto })).ToList();

        var resumen = new StringBuilder();
        // Each null text column prints as "?", so the model sees a visible gap rather than an
        // empty field.
        resumen.AppendLine($"Negocio: {prospecto.NombreNegocio} | Compra 4G: {(string?)prospecto.TieneGigas ?? "?"} | Compra Fijo: {(string?)prospecto.TieneFijo ?? "?"}");
        resumen.AppendLine($"Vendedor que lo recibe: {prospecto.Vendedor} | Etapa: {(string?)prospecto.Etapa ?? "?"}");
        // A null Score prints as 0/100 and a null TotalLineas as 0.
        resumen.AppendLine($"Score: {prospecto.Score ?? 0}/100 | Lineas: {prospecto.TotalLineas ?? 0} ({(string?)prospecto.Tier ?? "?"})");
        // The date is cast and printed only when present, so prospects without a scheduled action
        // get no line at all.
        if (prospecto.FechaProximaAccion != null)
            resumen.AppendLine($"Proxima accion: {(DateTime)prospecto.FechaProximaAccion:dd/MM/yyyy}");
        resumen.AppendLine($"Registrado: {(DateTime)prospecto.FechaRegistro:dd/MM/yyyy}");
        if (!string.IsNullOrWhiteSpace((string?)prospecto.Nota))
            resumen.AppendLine($"Nota del prospectador: {prospecto.Nota}");
        if (lineas.Count > 0)
        {
            resumen.AppendLine("Desglose de lineas:");
            foreach (var l in lineas)
            {
                // A line with TieneEscritorio true prints as "Escritorio", otherwise "Regular",
                // followed by its number, current carrier (blank if null) and expiry timestamp.
                resumen.AppendLine($"  - {((bool)l.TieneEscritorio ? "Escritorio" : "Regular")} #{l.NumeroLinea}: {(string?)l.CompaniaActual ?? ""} ({(DateTime)l.FechaVencimiento:dd/MM/yyyy HH:mm})");
            }
        }
        // For example, channels Facebook and Amigo print as "Referencias: Facebook, Amigo"; with
        // no channels the line is omitted.
        if (canales.Count > 0)
            resumen.AppendLine($"Referencias: {string.Join(", ", canales)}");
        resumen.AppendLine("Contexto:");
        // A null or whitespace vendedor prints as "(no indicado)".
        resumen.AppendLine($"Vendedor que pide el analisis: {(string.IsNullOrWhiteSpace(vendedor) ? "(no indicado)" : vendedor)}");
        resumen.AppendLine($"Modelo de analisis: {groqModel}");

        // A raw string literal, so the quotes inside the JSON schema need no escaping.
        var systemPromptOverride = """
Eres analista senior de ventas de telecomunicaciones (Telcel, AT&T, Movistar). Tu trabajo es ayudar al vendedor asignado a un prospecto a entenderlo ANTES de hacer la primera visita.

Entrega un JSON que cumpla EXACTAMENTE este schema (sin markdown, sin texto fuera del JSON):

{
  "tier_reclasificado": "A" | "B" | "C" | "D",
  "tier_justificacion": "1-2 frases en español, por que el tier asignado esta bien o deberia subir/bajar",
  "perfil_cliente": "1-2 frases en español describiendo quien es este cliente, que le duele y cual es su potencial de cuenta",
  "bullets_clave": string[] (3-5 insights ACCIONABLES en español, ej: "Lleva 6 meses con Telcel sin problemas fuertes", "Monitorea consumo de datos diario, le importa el detalle"),
  "guion_apertura": string (2-4 lineas en español para una llamada o mensaje de WhatsApp inicial, natural y en segunda persona, mencionando algo de su perfil y ofreciendo valor concreto, ej: "Que tal, vi que manejas 6 lineas con Telcel y noto que le metes duro al internet. Te hago un comparativo gratis y te dejo ahorrar."),
  "que_preguntar_en_visita": string[] (3-5 preguntas concretas en español que el vendedor debe hacer en la visita para cerrar),
  "objeciones_probables": string[] (2-4 objeciones probables en español + como responder cada una, ej: "\"Ya tengo contrato\" → \"Te puedo dejar una linea de probar. Si no te conviene ahorrar, ya no estas atado a nada\""),
  "proxima_accion_sugerida": string (UNA accion concreta y fechada en español, ej: "Llamarlo hoy a las 6pm para concretar la visita de mañana")
}

Reglas:
- Usa datos reales del prospecto. No inventes cifras.
- Si TieneGigas es 'Si', hay apuntes para gigas. Si es 'No', no.
- Si TieneFijo es 'Si', hay apuntes para fijo/internet casa.
- El vendedor prospectador ponia el trabajo fon; ZENVALIO vende (mas competitivos un tier que BMobile).
- Responde en JSON valido sin ningun markdown ni texto adicional antes ni despues.
""";

        var fullSystem = systemPromptOverride;

        // The summary is the user input and the prompt is the system instruction; whatever the
        // service returns, including null, is passed through unchanged.
        var resultado = await _ai.GetStructuredCompletionAsync<ProspectoIaAnalisis>(
            resumen.ToString(),
            fullSystem);

        return resultado;
    }
}
