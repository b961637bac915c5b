/*
 * Manages editable e-mail templates for help-desk events, stored in dbo.Helpdesk_PlantillaCorreo
 * and checked against a fixed in-memory catalog of events with sample variable values. The admin
 * path has three steps: ListarAdminAsync merges saved global rows with the catalog,
 * GuardarAdminAsync validates and upserts a row, and Preview renders unsaved text with the catalog
 * samples. The sending path has three more: DebeEnviarAsync and EsCierreManualAsync read per-event
 * switches, and RenderAsync renders the active template against the real model. The sending-path
 * methods catch every exception and return a fixed default (true, false or null), so a database or
 * template problem never stops the notifier from using its built-in text. Each call opens and
 * disposes its own connection, and the static catalog is the only shared state.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using Scriban;
using Scriban.Runtime;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    /// <summary>
    /// Plantillas de correo editables (Scriban) para los eventos del helpdesk.
    /// La "fábrica" compila el asunto/cuerpo con Scriban contra el modelo del evento;
    /// si la plantilla no existe o no compila, se usa el texto predeterminado(C#) del
    /// notificador (red de seguridad: ninguna notificación deja de salir por un typo).
    /// </summary>
    public class PlantillaCorreoService : IPlantillaCorreoService
    {
        /// <summary>
        /// Connection source; every method opens its own connection and releases it through a using
        /// declaration.
        /// </summary>
        private readonly ICrmDbContext _db;
        /// <summary>
        /// Used only to log warnings when a sending-path method swallows an error and falls back to
        /// its default.
        /// </summary>
        private readonly ILogger<PlantillaCorreoService> _log;

        public PlantillaCorreoService(ICrmDbContext db, ILogger<PlantillaCorreoService> log)
        {
            _db = db; _log = log;
        }

        /// <summary>Catálogo servidor de eventos disponibles y sus variables.</summary>
        private static readonly List<EventoCorreoInfo> _catalogo = new()
        {
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvAlta, Titulo = "Alta de ticket",
                Cuando = "Al crearse un ticket nuevo desde la Mesa (alguien te reporta un problema).",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente.") } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvAsignado, Titulo = "Ticket asignado (agente)",
                Cuando = "Al asignar o re-asignar un ticket: se notifica al agente responsable.",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("creadoPor","Juan Pérez","Quién creó el ticket") } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvSLA, Titulo = "SLA en riesgo / vencido",
                Cuando = "Cuando el reloj de SLA de un ticket está próximo a vencer o ya expiró.",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("creadoPor","Juan Pérez","Quién creó el ticket") } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvRechazado, Titulo = "Rechazo (feedback SST)",
                Cuando = "Cuando un ticket se rechaza por blindaje SST, para orientar al usuario a corregir y re-enviar.",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("motivos","· Mensaje muy corto (7/20 caracteres mínimo).<br>· Puerto fuera de rango (99999).","Lista de motivos separada por <br> — viene con HTML", true) } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvSatisfaccion, Titulo = "Encuesta de satisfacción",
                Cuando = "Al cerrar un ticket (si el cliente tiene correo): se le envía el link de la encuesta.",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("link","https://…/encuesta/ABC","Link a la encuesta pública"), new("observacionesCierre","Se reinició el puerto.","Observaciones del cierre (si las hay)", true) } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvNpsSolicitar, Titulo = "NPS — solicitud al cliente",
                Cuando = "Al cerrar un ticket, si el cliente tiene correo: se le pide su calificación (0-10) del servicio.",
                EsAutomatico = false,
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("link","https://…/nps/ABC","Link a la calificación"), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("asunto","PC sin red","Asunto."), new("usuarioCierre","María López","Quién atendió el ticket"), new("fechaCierre","26/05/2026 10:00","Fecha de cierre"), new("observacionesCierre","Se reinició el puerto.","Observaciones de cierre (si las hay)", true), new("fechaLimite","02/06/2026","Fecha límite para calificar (10 días)", true) } },
            new EventoCorreoInfo { Evento = HelpDeskNotificador.EvNpsCerrada, Titulo = "NPS — encuesta cerrada (30d)",
                Cuando = "Al vencer los ~30 días sin respuesta: aviso de cierre y el código del ticket para retomarlo si fue un error.",
                Variables = { new("folio","IT-26-000001","Folio del ticket."), new("asunto","PC sin red","Asunto."), new("cliente","Distribuidora Norteña","Empresa del cliente."), new("agente","Ana López","Nombre del agente asignado"), new("observacionesCierre","Se reinició el puerto.","Observaciones del cierre (si las hay)", true), new("clavePublica","Abc123…","Código corto del ticket para retomarlo en /Consulta") } },
        };

        /// <summary>Catálogo de eventos con sus variables (no va a BD).</summary>
        public IReadOnlyList<EventoCorreoInfo> CatalogoEventos => _catalogo;

        /// <summary>Plantillas existentes (por evento), fusionadas con el catálogo para la app.</summary>
        public async Task<List<PlantillaCorreoAdmin>> ListarAdminAsync(string? empresa = null)
        {
            // Only global rows (EmpresaClave IS NULL) are loaded, so company-specific templates
            // never appear in this admin list.
            using var conn = _db.OpenConnection();
            var guardadas = (await conn.QueryAsync<FilaDb>(
                @"SELECT Evento, Asunto, CuerpoHtml, Destinatario, Activa, Enviar, CierreManual
                    FROM dbo.Helpdesk_PlantillaCorreo
                   WHERE EmpresaClave IS NULL")).ToList();

            var resultado = new List<PlantillaCorreoAdmin>();
            // The result follows catalog order and always has exactly one entry per catalog event;
            // saved rows whose event is not in the catalog are dropped.
            foreach (var info in _catalogo)
            {
                // If several global rows share an event, the first one returned wins.
                var p = guardadas.FirstOrDefault(r => r.Evento == info.Evento);
                // For an event with no saved row, Existe is false and the defaults apply: empty
                // subject and body, recipient "Responsable", Activa false, Enviar true,
                // CierreManual false. Enviar true matches DebeEnviarAsync, which also sends when
                // no row exists.
                resultado.Add(new PlantillaCorreoAdmin
                {
                    Evento = info.Evento,
                    Titulo = info.Titulo,
                    Cuando = info.Cuando,
                    EsAutomatico = info.EsAutomatico,
                    Variables = info.Variables,
                    Asunto = p?.Asunto ?? "",
                    CuerpoHtml = p?.CuerpoHtml ?? "",
                    Destinatario = string.IsNullOrWhiteSpace(p?.Destinatario) ? "Responsable" : p!.Destinatario!,
                    Activa = p?.Activa ?? false,
                    Enviar = p?.Enviar ?? true,
                    CierreManual = p?.CierreManual ?? false,
                    Existe = p != null
                });
            }
            return resultado;
        }

        /// <summary>Guarda (inserta o actualiza por evento). Valida que el evento exista en el
        /// catálogo y que el asunto/cuerpo compilen como Scriban antes de guardar.</summary>
        public async Task<(bool ok, string? error)> GuardarAdminAsync(PlantillaCorreoGuardarDto dto)
        {
            // Checks run in this order and return the first failing message; nothing is written
            // unless every check passes.
            if (dto == null || string.IsNullOrWhiteSpace(dto.Evento))
                return (false, "Falta el evento.");
            if (!_catalogo.Any(e => e.Evento == dto.Evento))
                return (false, "Evento desconocido.");
            if (string.IsNullOrWhiteSpace(dto.Asunto)) return (false, "El asunto es requerido.");
            if (string.IsNullOrWhiteSpace(dto.CuerpoHtml)) return (false, "El cuerpo es requerido.");

            // Destinatario: 'AMBOS' se conserva; cualquier otro valor (o vacío) queda como 'Responsable'.
            var dest = (dto.Destinatario ?? "Responsable").Trim().ToUpperInvariant();
            // Because the value was upper-cased first, "ambos" becomes "AMBOS" and is kept, while
            // every other input, including "responsable" (now "RESPONSABLE"), is stored as
            // "Responsable".
            if (dest != "Responsable" && dest != "AMBOS")
                dest = "Responsable";

            // Valida sintaxis Scriban antes de guardar.
            var tAsunto = Template.ParseLiquid(dto.Asunto);
            // Uses the same Liquid parser as Preview and RenderAsync, so a template accepted here
            // also parses when mail is sent; parser messages are joined with "; ".
            if (tAsunto.HasErrors) return (false, "Asunto con error de sintaxis: " + string.Join("; ", tAsunto.Messages));
            var tCuerpo = Template.ParseLiquid(dto.CuerpoHtml);
            if (tCuerpo.HasErrors) return (false, "Cuerpo con error de sintaxis: " + string.Join("; ", tCuerpo.Messages));

            using var conn = _db.OpenConnection();
            // One parameter object feeds both the UPDATE and the INSERT; Dapper binds its
            // properties to the @-parameters by name.
            var parametros = new
            {
                dto.Evento,
                dto.Asunto,
                dto.CuerpoHtml,
                Destinatario = dest,
                dto.Activa,
                dto.Enviar,
                dto.CierreManual,
            };
            // Update first, touching only the global row for the event; filas is the number of
            // rows affected.
            var filas = await conn.ExecuteAsync(@"
                UPDATE dbo.Helpdesk_PlantillaCorreo SET Asunto=@Asunto, CuerpoHtml=@CuerpoHtml,
                       Destinatario=@Destinatario,
                       Activa=@Activa, Enviar=@Enviar, CierreManual=@CierreManual,
                       FechaActualizacion=SYSDATETIME()
                 WHERE Evento=@Evento AND EmpresaClave IS NULL;", parametros);
            // Zero affected rows means the event has no global row yet, so one is inserted with
            // EmpresaClave NULL.
            if (filas == 0)
            {
                await conn.ExecuteAsync(@"
                    INSERT INTO dbo.Helpdesk_PlantillaCorreo
                      (Evento, EmpresaClave, Asunto, CuerpoHtml, Destinatario, Activa, Enviar,
                       CierreManual, FechaActualizacion)
                    VALUES (@Evento, NULL, @Asunto, @CuerpoHtml, @Destinatario, @Activa,
                       @Enviar, @CierreManual, SYSDATETIME());", parametros);
            }
            return (true, null);
        }

        /// <summary>Vista previa: renderiza asunto/cuerpo con los datos de ejemplo del catálogo.</summary>
        public (bool ok, string? error, string asunto, string cuerpo) Preview(string evento, string asunto, string cuerpoHtml)
        {
            // Preview only accepts catalog events, because the sample values come from the
            // catalog.
            var info = _catalogo.FirstOrDefault(e => e.Evento == evento);
            if (info == null) return (false, "Evento desconocido.", "", "");

            // Sintaxis: falla visible si no compila.
            var tA = Template.ParseLiquid(asunto ?? "");
            // A null subject or body is parsed as an empty string; unlike RenderAsync, syntax
            // errors are returned to the caller instead of being hidden.
            if (tA.HasErrors) return (false, "Asunto con error de sintaxis: " + string.Join("; ", tA.Messages), "", "");
            var tC = Template.ParseLiquid(cuerpoHtml ?? "");
            if (tC.HasErrors) return (false, "Cuerpo con error de sintaxis: " + string.Join("; ", tC.Messages), "", "");

            // The model holds only the catalog variables, each set to its sample string. For
            // example, in the assigned-ticket event {{ agente }} renders as "Ana López" and {{
            // folio }} as "IT-26-000001".
            var modelo = new ScriptObject();
            foreach (var v in info.Variables) modelo[v.Nombre] = v.Ejemplo;

            try
            {
                // Subject and body each get their own context, with the same sample model pushed
                // as the global scope.
                var ctxA = new TemplateContext(); ctxA.PushGlobal(modelo);
                var ctxC = new TemplateContext(); ctxC.PushGlobal(modelo);
                // Runtime errors raised while rendering are caught below and returned as a message
                // with empty texts.
                return (true, null, tA.Render(ctxA), tC.Render(ctxC));
            }
            catch (Exception ex)
            {
                return (false, "Error de renderizado: " + ex.Message, "", "");
            }
        }

        /// <summary>¿Este evento debe enviarse? (switch Enviar de la BD; si no hay
        /// fila o no hay tabla todavía, SÍ se envía = comportamiento previo.)</summary>
        public async Task<bool> DebeEnviarAsync(string evento, string? empresa = null)
        {
            // Any failure, including the table not existing yet, is logged and treated as
            // permission to send.
            try
            {
                using var conn = _db.OpenConnection();
                // With empresa null, only the global row matches. With empresa set, that
                // company's row is preferred and the global row is the fallback, so a company
                // without its own row inherits the global switch.
                var v = await conn.QueryFirstOrDefaultAsync<bool?>(
                    @"SELECT TOP 1 Enviar FROM dbo.Helpdesk_PlantillaCorreo
                       WHERE Evento=@Evento AND (EmpresaClave IS NULL OR EmpresaClave=@Empresa)
                       ORDER BY CASE WHEN EmpresaClave=@Empresa THEN 0 ELSE 1 END",
                    new { evento, empresa });
                // No row means send.
                return v ?? true;
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "DebeEnviar({Evento}) falló; se permite el envío.", evento);
                return true;
            }
        }

        /// <summary>¿El evento ALTA lleva aviso de "ticket creado con cierre manual"?</summary>
        public async Task<bool> EsCierreManualAsync()
        {
            try
            {
                using var conn = _db.OpenConnection();
                // Has no company filter and no ordering, so it reads CierreManual from whichever
                // ALTA row the query returns first.
                var v = await conn.QueryFirstOrDefaultAsync<bool?>(
                    "SELECT TOP 1 CierreManual FROM dbo.Helpdesk_PlantillaCorreo WHERE Evento='ALTA'");
                // No row means no manual-close notice.
                return v ?? false;
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "EsCierreManual falló; se devuelve false.");
                return false;
            }
        }

        /// <summary>
        /// Si existe una plantilla ACTIVA para el evento en Helpdesk_PlantillaCorreo, la
        /// renderiza con el modelo indicado y devuelve (asunto, cuerpoHtml). Si no → null
        /// y el notificador usa su texto predeterminado. Jamás lanza (red de seguridad):
        /// cualquier error de BD o de render devuelve null.
        /// </summary>
        public async Task<(string Asunto, string Cuerpo)?> RenderAsync(string evento, object modelo, string? empresa = null)
        {
            // Every path returns either a rendered pair or null, so the notifier can always fall
            // back to its default text.
            try
            {
                // The query ignores inactive rows and prefers the company's own row over the
                // global one. With empresa null, EmpresaClave = NULL is never true in SQL, so only
                // the global row can match.
                using var conn = _db.OpenConnection();
                // Busca la específica de empresa; si no, la global (EmpresaClave IS NULL).
                var fila = await conn.QueryFirstOrDefaultAsync<FilaRender>(
                    @"SELECT TOP 1 Asunto, CuerpoHtml
                        FROM dbo.Helpdesk_PlantillaCorreo
                       WHERE Evento = @Evento AND Activa = 1
                         AND (EmpresaClave = @Empresa OR EmpresaClave IS NULL)
                       ORDER BY CASE WHEN EmpresaClave = @Empresa THEN 0 ELSE 1 END",
                    new { evento, empresa });

                // A missing row or a blank body yields null; a blank subject is allowed and simply
                // renders as empty.
                if (fila == null || string.IsNullOrWhiteSpace(fila.CuerpoHtml)) return null;

                var tAsunto = Template.ParseLiquid(fila.Asunto ?? "");
                var tCuerpo = Template.ParseLiquid(fila.CuerpoHtml);
                // Saved text that no longer parses is logged and skipped, so the default text goes
                // out instead.
                if (tAsunto.HasErrors || tCuerpo.HasErrors)
                {
                    _log.LogWarning("Plantilla '{Evento}' con error de sintaxis; se usa texto predeterminado.", evento);
                    return null;
                }

                // Nombres de propiedad del modelo tal cual, en vez de snake_case.
                var asunto = tAsunto.Render(modelo, member => member.Name);
                // The body is rendered with the same model and renamer as the subject.
                var cuerpo = tCuerpo.Render(modelo, member => member.Name);
                return (asunto, cuerpo);
            }
            catch (Exception ex)
            {
                // Database or render exceptions end here and return null, never reaching the
                // notifier.
                _log.LogWarning(ex, "Render de plantilla '{Evento}' falló; se usa texto predeterminado.", evento);
                return null;
            }
        }

        /// <summary>
        /// Row shape for the admin list; Dapper fills the properties from the columns of the same
        /// name.
        /// </summary>
        private class FilaDb
        {
            public string Evento { get; set; } = "";
            public string? Asunto { get; set; }
            public string? CuerpoHtml { get; set; }
            public string? Destinatario { get; set; }
            public bool Activa { get; set; }
            /// <summary>
            /// Defaults to true, matching the rule that an event sends unless its row says
            /// otherwise.
            /// </summary>
            public bool Enviar { get; set; } = true;
            public bool CierreManual { get; set; }
        }

        /// <summary>
        /// Minimal row for RenderAsync; only subject and body are needed to render.
        /// </summary>
        private class FilaRender
        {
            public string? Asunto { get; set; }
            public string? CuerpoHtml { get; set; }
        }
    }
}
