/*
 * Asks an AI service to classify a ticket, applies the validated parts of that classification to
 * the ticket, and drafts a customer reply. ClasificarAsync only returns the AI's parsed answer.
 * AplicarClasificacionAsync is a separate step that checks the answer against active categories,
 * the fixed priority list and levels 1 to 4, runs one UPDATE and then writes a history entry. Each
 * method opens and disposes its own connection, so calls share no state.
 */
using Dapper;
using System.Data;
using System.Globalization;
using System.Text;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia
{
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
            using var bdd = _db.OpenConnection();
            // Reading into a nullable tuple makes a missing ticket come back as null, so the
            // method returns null without calling the AI.
            var t = await bdd.QueryFirstOrDefaultAsync<(string asunto, string descripcion)?>(
                "SELECT Asunto, Descripcion FROM dbo.Tickets WHERE Id = @id;", new { id = idTicket });
            if (t == null) return null;

            var system = "Eres un clasificador de tickets de soporte. Devuelve ÚNICAMENTE JSON con: tipo, subtipo, categoria, prioridad, nivelSugerido (1 técnico, 2 experto, 3 senior, 4 supervisor), skills[], razonamiento. Sin texto fuera del JSON.";
            var prompt = $"Ticket:\nAsunto: {t.Value.asunto}\nDescripcion: {t.Value.descripcion}";

            // The JSON-only system prompt lets the structured call map the answer onto
            // IaClasificacionResp; nothing is written to the database here.
            return await _ai.GetStructuredCompletionAsync<IaClasificacionResp>(prompt, system);
        }

        /// <summary>
        /// The suggestion is trimmed and upper-cased before it is checked against this list. So "
        /// alta " is accepted as "ALTA", while "Urgente" is dropped.
        /// </summary>
        private static readonly string[] PrioridadesValidas = { "BAJA", "MEDIA", "ALTA", "CRITICA" };

        public async Task<string> AplicarClasificacionAsync(int idTicket, IaClasificacionResp clasif, string usuario)
        {
            if (clasif == null) return "Sin clasificación que aplicar.";

            using var bdd = _db.OpenConnection();
            var aplicado = new List<string>();
            // A rejected suggestion leaves its value null, and the UPDATE's COALESCE then keeps
            // the current column value.
            string? categoria = null;

            // 1) Categoria: por NOMBRE, sin diacríticos.
            if (!string.IsNullOrWhiteSpace(clasif.Categoria))
            {
                var objetivo = Normalizar(clasif.Categoria);
                var rows = await bdd.QueryAsync<(int id, string nombre)>(
                    "SELECT id, nombre FROM dbo.AgenteHD_Categorias WHERE Activo = 1;");
                // The first active category whose normalized name contains the normalized
                // suggestion wins, so "envio" matches "Envío de pedidos" and row order decides
                // between several hits. With no hit the default tuple has id 0, which the check
                // below treats as no match.
                var match = rows.FirstOrDefault(x => Normalizar(x.nombre).Contains(objetivo));
                if (match.id > 0)
                {
                    categoria = match.nombre;
                    aplicado.Add($"Categoria={match.nombre}");
                }
                else
                {
                    aplicado.Add($"Categoria IA '{clasif.Categoria}' sin coincidencia directa");
                }
            }

            // 2) Prioridad: solo si coincide exactamente.
            string? prioridad = null;
            var pSug = (clasif.Prioridad ?? "").Trim().ToUpperInvariant();
            if (PrioridadesValidas.Contains(pSug))
            {
                prioridad = pSug;
                aplicado.Add($"Prioridad={pSug}");
            }

            // 3) NivelSugerido → escalabilidad_nivel (1..4).
            int? nivel = (clasif.NivelSugerido >= 1 && clasif.NivelSugerido <= 4) ? clasif.NivelSugerido : null;
            // Levels such as 0 or 5 leave nivel null and the escalation level unchanged.
            if (nivel.HasValue)
                aplicado.Add($"NivelSugerido={nivel.Value}");

            // 4) Skills: se unen sin duplicados y se recortan a la longitud máxima.
            string? skills = (clasif.Skills != null && clasif.Skills.Length > 0)
                ? string.Join(", ", clasif.Skills.Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => s.Trim()).Distinct())
                : null;
            // Skills only appear in the trace, cut to 19 characters; the UPDATE does not write
            // them. Distinct runs after trimming and is case-sensitive, so "SQL" and " sql " both
            // stay.
            if (!string.IsNullOrWhiteSpace(skills))
            {
                if (skills.Length > 19) skills = skills.Substring(0, 19);
                aplicado.Add($"Skills(no aplicado)={skills}");
            }

            // ÚNICO UPDATE Dapper con parámetros: Categoria, Prioridad, escalabilidad_nivel.
            await bdd.ExecuteAsync(@"
UPDATE dbo.Tickets WITH (ROWLOCK)
   SET Categoria          = COALESCE(@categoria, Categoria),
       Prioridad          = COALESCE(@prioridad, Prioridad),
       escalabilidad_nivel= COALESCE(@nivel, escalabilidad_nivel),
       FechaActualizacion = GETDATE()
 WHERE Id = @id;",
                new { id = idTicket, categoria = categoria, prioridad = prioridad, nivel = nivel, skills = skills });

            // Bitácora: traza aplicada y razonamiento de la IA.
            var traza = aplicado.Count > 0 ? string.Join(" | ", aplicado) : "sin cambios en BD";
            var razon = string.IsNullOrWhiteSpace(clasif.Razonamiento) ? "" : $" · razón: {clasif.Razonamiento}";

            // The history insert runs after the UPDATE. If it throws, the ticket changes remain
            // and the trace is still returned.
            try
            {
                await bdd.ExecuteAsync(
                    "INSERT INTO dbo.Ticket_Historial (IdTicket, FechaCambio, Usuario, Accion, Detalle) " +
                    "VALUES (@id, GETDATE(), @usr, 'SUGIERE_IA (sin reasignar)', @cuerpo);",
                    new
                    {
                        id = idTicket,
                        usr = string.IsNullOrWhiteSpace(usuario) ? "IA" : usuario,
                        cuerpo = $"Sugerencia IA (aún NO reasigna, el HE decide): {traza}{razon}"
                    });
            }
            catch { /* bitácora best-effort */ }

            // The same trace goes into the history; "sin cambios en BD" means no suggestion was
            // accepted.
            return traza;
        }

        /// <summary>Minúsculas + sin diacríticos (NFD) para comparar "categoría"/"categoria" o "Envío"/"envio".</summary>
        private static string Normalizar(string s)
        {
            if (string.IsNullOrWhiteSpace(s)) return "";
            // FormD splits "í" into "i" plus a combining mark. The loop drops such marks and all
            // whitespace, so "Envío de pedidos" becomes "enviodepedidos".
            var f = s.Trim().ToLowerInvariant().Normalize(NormalizationForm.FormD);
            var sb = new StringBuilder();
            foreach (var c in f)
                if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark && !char.IsWhiteSpace(c))
                    sb.Append(c);
            return sb.ToString();
        }

        public async Task<string?> SugerirRespuestaAsync(int idTicket)
        {
            using var bdd = _db.OpenConnection();
            var t = await bdd.QueryFirstOrDefaultAsync<(string asunto, string descripcion, string? categoria)?>(
                "SELECT Asunto, Descripcion, Categoria FROM dbo.Tickets WHERE Id = @id;", new { id = idTicket });
            if (t == null) return null;

            // Entries are read newest first and then reversed, so the prompt lists them oldest
            // first.
            var hist = (await bdd.QueryAsync<(string autor, string accion, bool pub)>(
                "SELECT Autor, Accion, EsPublico FROM dbo.Ticket_Historial WHERE IdTicket = @id ORDER BY ID DESC;",
                new { id = idTicket })).Reverse().ToList();

            var system = @"Eres agente de soporte. Redacta UNA respuesta breve en español, cordial y directa, lista para enviar al cliente. Solo el texto de la respuesta, sin explicaciones ni markdown.";
            // Only entries not flagged public go under "Acciones previas"; if there are none, the
            // section is empty.
            var prompt =
                $@"Ticket:
Categoria: {t.Value.categoria ?? "N/A"}
Asunto: {t.Value.asunto}
Descripcion: {t.Value.descripcion}
Acciones previas:
{string.Join("\n", hist.Where(m => !m.pub).Select(m => $"{m.autor}: {m.accion}"))}";

            return await _ai.GetCompletionAsync(prompt, system);
        }
    }
}
