/*
 * Runs stored automation rules when a CRM event fires, and also stores, lists and deletes those
 * rules. EvaluarTriggerAsync first publishes the event to webhooks. It then loads the active rules
 * for the trigger type and filters them by their before/after values and their JSON conditions.
 * Each surviving rule's JSON actions run through EjecutarAccionesAsync, and every outcome is
 * written to CrmAutomatizacionLog. Two AsyncLocal values are shared by all nested calls in one
 * async flow: a depth counter and a set of already-run rule/entity pairs. Actions that change an
 * opportunity's stage hand this engine to the pipeline service, so one trigger can lead to further
 * triggers.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion;
using SynoBex.Services;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion
{
    /// <summary>
    /// Implements IAutomationEngineService. Each database call opens its own connection from
    /// ICrmDbContext and disposes it when the call ends, so no connection is shared between steps.
    /// </summary>
    public class AutomationEngineService : IAutomationEngineService
    {
        private readonly ICrmDbContext _db;
        private readonly INotificacionesService _notif;
        private readonly SmtpEmailService _smtp;
        /// <summary>
        /// Optional: when null, EMAIL actions are skipped entirely, because emails are only ever
        /// queued through the outbox.
        /// </summary>
        private readonly Outbox.IOutboxService _outbox;
        /// <summary>
        /// Optional: when null, EvaluarTriggerAsync publishes nothing and goes straight to the
        /// rules.
        /// </summary>
        private readonly Webhooks.IWebhooksService _webhooks;
        /// <summary>
        /// Used to resolve help-desk services at the moment an action runs. Each lookup may return
        /// null, and every action checks for that or falls back.
        /// </summary>
        private readonly IServiceProvider _sp;
        private readonly Microsoft.Extensions.Logging.ILogger<AutomationEngineService> _logger;

        /// <summary>
        /// The last three parameters default to null, so the engine can be built without SMTP,
        /// outbox or webhook services.
        /// </summary>
        public AutomationEngineService(
            ICrmDbContext db,
            INotificacionesService notif,
            Microsoft.Extensions.Logging.ILogger<AutomationEngineService> logger,
            IServiceProvider sp,
            SmtpEmailService smtp = null,
            Outbox.IOutboxService outbox = null,
            Webhooks.IWebhooksService webhooks = null)
        {
            _db = db;
            _notif = notif;
            _smtp = smtp;      // opcional: el DI puede o no tenerlo
            _outbox = outbox;   // opcional
            _webhooks = webhooks;   // opcional (null-safe: si no está, no se publica salida)
            _logger = logger;
            _sp = sp;
        }

        /// <summary>
        /// Upper bound on nested evaluations in one flow. The outermost call sees depth 0 and the
        /// fifth nested call sees depth 4; a sixth nested call sees 5 and returns 0 without running
        /// any rule.
        /// </summary>
        private const int MAX_PROFUNDIDAD = 5;
        /// <summary>
        /// AsyncLocal keeps the depth per async flow, so concurrent requests don't share a counter.
        /// A nested call made from an action sees the value its caller set.
        /// </summary>
        private static readonly AsyncLocal<int> _profundidad = new();
        /// <summary>
        /// The outermost call creates the set, and nested calls add to the same instance by
        /// reference. A rule that already ran for an entity is therefore skipped if the chain
        /// triggers it again.
        /// </summary>
        private static readonly AsyncLocal<HashSet<string>> _idempotencia = new();

        // Helper: ITicketAccionesAutomatizacionService puede ser null en DI -> instanciar localmente
        private EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion.ITicketAccionesAutomatizacionService _ticketSvc()
            => _sp.GetService(typeof(EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion.ITicketAccionesAutomatizacionService))
               as EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion.ITicketAccionesAutomatizacionService
               ?? new EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion.TicketAccionesAutomatizacionService(_db);

        /// <summary>
        /// Returns how many rules ran their actions without throwing. Rules that are skipped or
        /// fail are logged but not counted, and any unexpected error also yields 0. The previous
        /// and new values are compared only against rules that declare them.
        /// </summary>
        public async Task<int> EvaluarTriggerAsync(
            string triggerTipo,
            Dictionary<string, object> contexto,
            string valorAnterior = null,
            string valorNuevo = null)
        {
            // The outer catch turns every failure into a logged error and a 0 result, so callers
            // never see an exception from this method.
            try
            {
                // Publicar el evento a webhooks externos, independiente de si hay automatizaciones internas que disparar.
                if (_webhooks != null)
                    await _webhooks.EncolarEventoAsync(triggerTipo, contexto);

                // The webhook has already been queued by this point, so an event cut off by the
                // depth limit is still published externally.
                var prof = _profundidad.Value;
                if (prof >= MAX_PROFUNDIDAD)
                {
                    _logger.LogWarning("Max profundidad alcanzada ({N}/{Max}) para {T}", prof, MAX_PROFUNDIDAD, triggerTipo);
                    return 0;
                }

                // The increment is undone in the finally block below. This keeps sibling triggers
                // fired at the same level at the same depth instead of accumulating it.
                _profundidad.Value = prof + 1;
                // The set compares keys case-insensitively, so differently cased entity types give
                // the same key.
                var idempotencia = _idempotencia.Value ??= new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                try
                {
                    using var db = _db.OpenConnection();
                    // Only active rules for this trigger type are loaded. The query has no ORDER
                    // BY, so rules run in the order the database returns them, not by Prioridad.
                    var autos = (await db.QueryAsync<dynamic>(@"
                        SELECT * FROM CrmAutomatizaciones
                        WHERE Activo=1 AND TriggerTipo=@t",
                        new { t = triggerTipo })).ToList();

                    int ejecutadas = 0;
                    foreach (var a in autos)
                    {
                        // A blank rule value matches anything. A filled one must equal the given
                        // value, ignoring case. Example: a rule with TriggerValorAnterior
                        // "Abierto" and an empty TriggerValorNuevo runs for ("abierto", anything),
                        // is skipped for ("Cerrado", anything), and is skipped silently without a
                        // log row.
                        string trgAnterior = (string)a.TriggerValorAnterior;
                        string trgNuevo = (string)a.TriggerValorNuevo;
                        if ((!string.IsNullOrWhiteSpace(trgAnterior) && !string.Equals(trgAnterior, valorAnterior, StringComparison.OrdinalIgnoreCase)) ||
                            (!string.IsNullOrWhiteSpace(trgNuevo) && !string.Equals(trgNuevo, valorNuevo, StringComparison.OrdinalIgnoreCase)))
                            continue;

                        // Evaluar condiciones del trigger
                        if (!CumpleCondiciones((string)a.CondicionesJson, contexto))
                        {
                            // Rules that fail their conditions are logged as Omitida, unlike rules
                            // skipped by the trigger-value filter above.
                            await LogAsync((int)a.Id, contexto, "Omitida", "No cumple condiciones");
                            continue;
                        }

                        // Idempotencia intra-cadena
                        string fpTrigger = $"{(int)a.Id}:{EntidadTipo(contexto)}:{EntidadId(contexto)}";
                        // The key is rule id, entity type and entity id, for example
                        // "12:Ticket:345". HashSet.Add returns false when the key is already
                        // present. A missing EntidadId gives 0, so all id-less events for one rule
                        // share one key in a chain.
                        if (!idempotencia.Add(fpTrigger))
                        {
                            await LogAsync((int)a.Id, contexto, "Omitida", "Ya ejecutada en esta cadena");
                            continue;
                        }

                        // Each rule has its own try, so one failing rule is logged as Error and
                        // the loop continues with the next one.
                        try
                        {
                            // Ejecutar acciones
                            await EjecutarAccionesAsync((int)a.Id, (string)a.AccionesJson, contexto);
                            // UltimaEjecucion is stamped only after EjecutarAccionesAsync returns.
                            // Individual action failures are caught inside that method, so the
                            // rule still counts as run.
                            await db.ExecuteAsync(
                                "UPDATE CrmAutomatizaciones SET UltimaEjecucion=GETDATE() WHERE Id=@id",
                                new { id = (int)a.Id });
                            await LogAsync((int)a.Id, contexto, "OK", "Ejecutada");
                            ejecutadas++;
                        }
                        catch (Exception exAuto)
                        {
                            _logger.LogError(exAuto, "Error ejecutando automatización {Id}", (int)a.Id);
                            await LogAsync((int)a.Id, contexto, "Error", exAuto.Message);
                        }
                    }
                    return ejecutadas;
                }
                finally
                {
                    // Runs on every exit path, including the return above and exceptions, so the
                    // depth always goes back to the caller's value.
                    _profundidad.Value = prof;
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error evaluando trigger {T}", triggerTipo);
                return 0;
            }
        }

        /// <summary>
        /// Shared options that let JSON property names such as "campo" or "CAMPO" bind to Campo.
        /// Keys inside a Dictionary are not affected by this setting.
        /// </summary>
        private static readonly JsonSerializerOptions _jsonOpts = new() { PropertyNameCaseInsensitive = true };

        // ── Condiciones: ["campo","operador","valor"] ──
        private sealed class CondicionItem
        {
            /// <summary>
            /// Key looked up in the context dictionary. The lookup is case-sensitive unless the
            /// caller built the dictionary with another comparer.
            /// </summary>
            public string Campo { get; set; }
            public string Operador { get; set; }
            public string Valor { get; set; }
        }

        /// <summary>
        /// The conditions are a JSON array of objects with Campo, Operador and Valor, and all of
        /// them must hold (AND). Null, blank or empty-array JSON means no conditions and passes.
        /// Example: [{"Campo":"Monto","Operador":"&gt;","Valor":"1000"}] with Monto=1500 in the
        /// context passes, and with Monto missing it fails.
        /// </summary>
        private static bool CumpleCondiciones(string json, Dictionary<string, object> ctx)
        {
            if (string.IsNullOrWhiteSpace(json)) return true;
            try
            {
                var condiciones = JsonSerializer.Deserialize<List<CondicionItem>>(json, _jsonOpts);
                if (condiciones == null || condiciones.Count == 0) return true;

                foreach (var c in condiciones)
                {
                    // A field absent from the context fails the whole rule. A present field
                    // holding null is compared as an empty string.
                    if (!ctx.TryGetValue(c.Campo ?? "", out var val))
                        return false;
                    var valStr = val?.ToString() ?? "";
                    if (!EvaluarCondicion(valStr, c.Operador ?? "=", c.Valor ?? ""))
                        return false;
                }
                return true;
            }
            catch
            {
                // Malformed JSON makes the rule fail its conditions rather than throw, so it is
                // logged as Omitida.
                return false;
            }
        }

        /// <summary>
        /// Operator names must match exactly as written, including case, and an unknown operator is
        /// false. The numeric operators parse both sides as decimal with the current culture; if
        /// either side does not parse, the result is false, even for "&lt;=".
        /// </summary>
        private static bool EvaluarCondicion(string a, string op, string b)
        {
            return op switch
            {
                "=" => string.Equals(a, b, StringComparison.OrdinalIgnoreCase),
                "!=" => !string.Equals(a, b, StringComparison.OrdinalIgnoreCase),
                "CONTIENE" => a.IndexOf(b, StringComparison.OrdinalIgnoreCase) >= 0,
                ">" => decimal.TryParse(a, out var na) && decimal.TryParse(b, out var nb) && na > nb,
                "<" => decimal.TryParse(a, out var na2) && decimal.TryParse(b, out var nb2) && na2 < nb2,
                ">=" => decimal.TryParse(a, out var na3) && decimal.TryParse(b, out var nb3) && na3 >= nb3,
                "<=" => decimal.TryParse(a, out var na4) && decimal.TryParse(b, out var nb4) && na4 <= nb4,
                "STARTSWITH" => a.StartsWith(b, StringComparison.OrdinalIgnoreCase),
                _ => false
            };
        }

        // ── Acciones: [{tipo, params}] ──
        private sealed class AccionItem
        {
            public string Tipo { get; set; }
            /// <summary>
            /// With System.Text.Json each value arrives as a JsonElement. Its ToString gives the
            /// text of a string or the raw number, so "Dias": 3 reads as "3".
            /// </summary>
            public Dictionary<string, object> Params { get; set; }
        }

        /// <summary>
        /// Runs the actions in array order. Each known action catches and logs its own exceptions,
        /// so later actions still run. Bad JSON throws out of here, and the caller then logs the
        /// whole rule as Error.
        /// </summary>
        private async Task EjecutarAccionesAsync(int idAuto, string json, Dictionary<string, object> ctx)
        {
            if (string.IsNullOrWhiteSpace(json)) return;

            var acciones = JsonSerializer.Deserialize<List<AccionItem>>(json, _jsonOpts);
            if (acciones == null) return;

            foreach (var a in acciones)
            {
                // Action types match ignoring case, so "email" and "EMAIL" both run. A break
                // inside a case's try ends that action only.
                switch (a.Tipo?.ToUpperInvariant())
                {
                    case "NOTIFICAR":
                        try
                        {
                            // Every text parameter goes through {{Clave}} substitution from the
                            // context. The notification level is always "info", and the Url
                            // defaults to "/dashboard".
                            var para = ParamStr(a, "Para", ctx, "");
                            await _notif.EnviarAsync(para, "info",
                                ParamStr(a, "Titulo", ctx, "Automatización"),
                                ParamStr(a, "Mensaje", ctx, ""),
                                ParamStr(a, "Modulo", ctx, ""),
                                ParamStr(a, "Url", ctx, "/dashboard"),
                                null, null);
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción NOTIFICAR");
                        }
                        break;

                    case "EMAIL":
                        // An action with an empty Para is dropped without logging. The email is
                        // queued with origin "Automatizacion" and is not sent here.
                        if (_outbox == null) break; // sin Outbox nunca se envía directo
                        try
                        {
                            var destino = ParamStr(a, "Para", ctx, "");
                            var asunto = ParamStr(a, "Asunto", ctx, "");
                            // The template is read raw and then substituted with HTML-encoded
                            // values, so "Ana López" reads "Ana López" in the HTML body.
                            var cuerpo = SubHtml(ParamRaw(a, "Template", ""), ctx);
                            if (string.IsNullOrWhiteSpace(destino)) break;
                            await _outbox.EncolarEmailAsync(new Outbox.EncolarEmailRequest
                            {
                                Destinatario = destino,
                                Asunto = asunto,
                                CuerpoHtml = cuerpo
                            }, "Automatizacion");
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción EMAIL");
                        }
                        break;

                    case "AGREGAR_CAMPANA":
                        try
                        {
                            // The opportunity comes only from the IdOportunidad context key, not
                            // from EntidadId. A missing or unparseable value becomes 0 and skips
                            // the insert.
                            int.TryParse(ParamStr(a, "IdCampana", ctx, "0"), out int idCampana);
                            int.TryParse(ctx.GetValueOrDefault("IdOportunidad")?.ToString() ?? "0", out int idOp);
                            if (idCampana <= 0 || idOp <= 0) break;
                            using var db = _db.OpenConnection();
                            await db.ExecuteAsync(
                                "INSERT INTO CrmCampanaMiembros(IdCampana,IdOportunidad) VALUES(@c,@p)",
                                new { c = idCampana, p = idOp });
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción AGREGAR_CAMPANA");
                        }
                        break;

                    case "CREAR_TAREA":
                        try
                        {
                            // IdOportunidad is tried first. If that gives no positive id and the
                            // event entity is an Oportunidad, its EntidadId is used instead.
                            int idOp = 0;
                            if (ctx.TryGetValue("IdOportunidad", out var valOp))
                                int.TryParse(valOp?.ToString(), out idOp);
                            if (idOp <= 0 && string.Equals(EntidadTipo(ctx), "Oportunidad", StringComparison.OrdinalIgnoreCase))
                                idOp = EntidadId(ctx);
                            if (idOp <= 0) break;

                            // The due date is the current time plus Dias days. Missing,
                            // unparseable, zero or negative values all become 1.
                            int.TryParse(ParamStr(a, "Dias", ctx, "1"), out int dias);
                            if (dias <= 0) dias = 1;
                            var asunto = ParamStr(a, "Asunto", ctx, "");
                            // Each text has a fallback key: Asunto falls back to Titulo and then
                            // to "Tarea automática"; Notas falls back to Mensaje.
                            if (string.IsNullOrWhiteSpace(asunto)) asunto = ParamStr(a, "Titulo", ctx, "Tarea automática");
                            var notas = ParamStr(a, "Notas", ctx, "");
                            if (string.IsNullOrWhiteSpace(notas)) notas = ParamStr(a, "Mensaje", ctx, "");
                            var tipoTarea = ParamStr(a, "Tipo", ctx, "Manual");

                            using var db = _db.OpenConnection();
                            await db.ExecuteAsync(
                                @"INSERT INTO CrmOportunidadTareas(IdOportunidad,TipoTarea,FechaLimite,Titulo,Descripcion)
                                  VALUES(@ip,@tipo,DATEADD(DAY,@dias,GETDATE()),@asunto,@notas)",
                                new { ip = idOp, tipo = tipoTarea, dias, asunto, notas });
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción CREAR_TAREA");
                        }
                        break;

                    case "CAMBIAR_ESTADO":
                        try
                        {
                            // Estado is read first, then IdEstado, and the value is passed on
                            // unchanged as text. Entity types other than Ticket or Oportunidad do
                            // nothing.
                            int idEntidad = EntidadId(ctx);
                            var tipoEntidad = EntidadTipo(ctx);
                            var estadoTk = ParamStr(a, "Estado", ctx, "");
                            if (string.IsNullOrWhiteSpace(estadoTk)) estadoTk = ParamStr(a, "IdEstado", ctx, "");
                            if (idEntidad <= 0 || string.IsNullOrWhiteSpace(estadoTk)) break;

                            using var db = _db.OpenConnection();
                            if (string.Equals(tipoEntidad, "Ticket", StringComparison.OrdinalIgnoreCase))
                            {
                                // When no help-desk repository is registered, the ticket is left
                                // unchanged and only a warning is logged.
                                var helpDeskRepo = _sp.GetService(typeof(EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskRepository))
                                         as EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskRepository;
                                if (helpDeskRepo != null)
                                    await helpDeskRepo.CambiarEstadoAsync(idEntidad, estadoTk, "Automatización");
                                else
                                    _logger.LogWarning("Sin repositorio de HelpDesk para cambiar el estado del ticket {Id}", idEntidad);
                            }
                            else if (string.Equals(tipoEntidad, "Oportunidad", StringComparison.OrdinalIgnoreCase))
                            {
                                // The user id becomes null unless it parses to a positive number.
                                int? idUsuario = int.TryParse(ParamStr(a, "IdUsuario", ctx, ""), out int usr) && usr > 0 ? usr : null;
                                try
                                {
                                    // The pipeline service gets this engine instance, so
                                    // stage-change triggers it fires are evaluated inside the same
                                    // depth and idempotency chain. A rule rejection is only a
                                    // warning; other errors reach the outer catch of this case.
                                    await new PipelineAvanzadoService(_db, this, _logger)
                                        .CambiarEtapaAsync(idEntidad, estadoTk, "Automatización", idUsuario, false, true, true);
                                }
                                catch (PipelineReglaException exRegla)
                                {
                                    _logger.LogWarning("Cambio de etapa rechazado para {Id}: {Motivo}", idEntidad, exRegla.Message);
                                }
                            }
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción CAMBIAR_ESTADO");
                        }
                        break;

                    case "ASIGNAR_TICKET":
                        try
                        {
                            // The agent comes from Agente, or from Para when Agente is blank.
                            // Tickets and opportunities take different paths below.
                            int idEntidad = EntidadId(ctx);
                            var tipoEntidad = EntidadTipo(ctx);
                            var agente = ParamStr(a, "Agente", ctx, "");
                            if (string.IsNullOrWhiteSpace(agente)) agente = ParamStr(a, "Para", ctx, "");
                            if (idEntidad <= 0 || string.IsNullOrWhiteSpace(agente)) break;

                            if (string.Equals(tipoEntidad, "Ticket", StringComparison.OrdinalIgnoreCase))
                            {
                                // The ticket service is resolved on every call. When none is
                                // registered, a new TicketAccionesAutomatizacionService is built
                                // over the same ICrmDbContext.
                                await _ticketSvc().AsignarAgenteAsync(idEntidad, agente);
                            }
                            else if (string.Equals(tipoEntidad, "Oportunidad", StringComparison.OrdinalIgnoreCase))
                            {
                                // For opportunities the agent value is written directly into
                                // ResponsableEmail.
                                using var db = _db.OpenConnection();
                                await db.ExecuteAsync(
                                    "UPDATE CrmOportunidades SET ResponsableEmail=@a WHERE Id=@id",
                                    new { a = agente, id = idEntidad });
                            }
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción ASIGNAR_TICKET");
                        }
                        break;

                    case "AGREGAR_TAG":
                        try
                        {
                            // Applies only to Ticket entities. The tag comes from Tag, or from
                            // Valor when Tag is blank.
                            int idEntidad = EntidadId(ctx);
                            var tag = ParamStr(a, "Tag", ctx, "");
                            if (string.IsNullOrWhiteSpace(tag)) tag = ParamStr(a, "Valor", ctx, "");
                            if (idEntidad <= 0 || string.IsNullOrWhiteSpace(tag) ||
                                !string.Equals(EntidadTipo(ctx), "Ticket", StringComparison.OrdinalIgnoreCase))
                                break;
                            await _ticketSvc().AgregarTagAsync(idEntidad, tag);
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción AGREGAR_TAG");
                        }
                        break;

                    case "ESCALAR_TICKET":
                        try
                        {
                            // Applies only to Ticket entities and takes no parameters.
                            int idEntidad = EntidadId(ctx);
                            if (idEntidad <= 0 ||
                                !string.Equals(EntidadTipo(ctx), "Ticket", StringComparison.OrdinalIgnoreCase))
                                break;
                            await _ticketSvc().EscalarNivelAsync(idEntidad);
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción ESCALAR_TICKET");
                        }
                        break;

                    case "ASIGNAR_EQUIPO":
                        try
                        {
                            // The team id comes from IdEquipo, or from Equipo when IdEquipo is
                            // blank, and must parse to a positive int. Otherwise the action is
                            // skipped for non-ticket entities too.
                            int idEntidad = EntidadId(ctx);
                            var equipo = ParamStr(a, "IdEquipo", ctx, "");
                            if (string.IsNullOrWhiteSpace(equipo)) equipo = ParamStr(a, "Equipo", ctx, "");
                            if (idEntidad <= 0 ||
                                !string.Equals(EntidadTipo(ctx), "Ticket", StringComparison.OrdinalIgnoreCase) ||
                                !int.TryParse(equipo, out int idEquipo) || idEquipo <= 0)
                                break;

                            // Elegir miembro menos cargado del equipo
                            var helpDeskExtras = _sp.GetService(typeof(EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskExtrasService))
                                       as EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskExtrasService;
                            var helpDeskRepo = _sp.GetService(typeof(EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskRepository))
                                     as EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskRepository;
                            // Both services must be registered, or nothing happens and nothing is
                            // logged. An empty email from the team lookup also leaves the ticket
                            // unassigned.
                            if (helpDeskExtras != null && helpDeskRepo != null)
                            {
                                var email = await helpDeskExtras.ElegirMiembroMenosCargadoAsync(idEquipo, idEntidad);
                                if (!string.IsNullOrWhiteSpace(email))
                                    await helpDeskRepo.AsignarAsync(idEntidad, email, "automatizacion");
                            }
                        }
                        catch (Exception exAcc)
                        {
                            _logger.LogWarning(exAcc, "Error en acción ASIGNAR_EQUIPO");
                        }
                        break;

                    default:
                        // Unknown or missing types are only logged at information level, and the
                        // loop goes on.
                        _logger.LogInformation("Acción desconocida: {Tipo}", a.Tipo);
                        break;
                }
            }
        }

        // Contexto: entidad que originó el evento
        private static int EntidadId(Dictionary<string, object> ctx)
        {
            // Returns 0 for a missing, null or non-integer EntidadId. Every action treats 0 or
            // less as "no entity" and skips.
            if (!ctx.TryGetValue("EntidadId", out var v) || !int.TryParse(v?.ToString(), out int id))
                return 0;
            return id;
        }

        /// <summary>
        /// Returns an empty string when EntidadTipo is missing, so the string comparisons never see
        /// null.
        /// </summary>
        private static string EntidadTipo(Dictionary<string, object> ctx)
            => ctx.GetValueOrDefault("EntidadTipo")?.ToString() ?? "";

        // Helpers de params (str / raw)
        private static string ParamStr(AccionItem a, string key, Dictionary<string, object> ctx, string fallback = "")
        {
            // Keys are matched case-sensitively. A present, non-null value is substituted from the
            // context; otherwise the fallback is returned unsubstituted.
            if (a.Params != null && a.Params.TryGetValue(key, out var v) && v != null)
                return Sub(v.ToString() ?? "", ctx);
            return fallback;
        }

        // Sub() con patrón {{Clave}}
        private static string Sub(string template, Dictionary<string, object> ctx)
        {
            // Placeholders are replaced one context key at a time. A placeholder with no matching
            // key stays literally, for example "{{Nombre}}" when Nombre is absent. Null values
            // become empty.
            if (string.IsNullOrEmpty(template)) return "";
            foreach (var kv in ctx)
                template = template.Replace("{{" + kv.Key + "}}", kv.Value?.ToString() ?? "");
            return template;
        }

        // Variante HTML-Encoded
        private static string SubHtml(string template, Dictionary<string, object> ctx)
        {
            // Same walk as Sub, but each value is passed through WebUtility.HtmlEncode before
            // insertion.
            if (string.IsNullOrEmpty(template)) return "";
            foreach (var kv in ctx)
                template = template.Replace("{{" + kv.Key + "}}", System.Net.WebUtility.HtmlEncode(kv.Value?.ToString() ?? ""));
            return template;
        }

        /// <summary>
        /// Returns the parameter text without substitution, so the caller can choose the
        /// substitution variant.
        /// </summary>
        private static string ParamRaw(AccionItem a, string key, string fallback = "")
        {
            if (a.Params != null && a.Params.TryGetValue(key, out var v) && v != null)
                return v.ToString() ?? "";
            return fallback;
        }

        /// <summary>
        /// Writes one row to the run log and swallows every error, so a log failure never changes
        /// the outcome of a rule.
        /// </summary>
        private async Task LogAsync(int idAuto, Dictionary<string, object> ctx, string estado, string msg)
        {
            try
            {
                using var db = _db.OpenConnection();
                string entidadTipo = ctx.GetValueOrDefault("EntidadTipo")?.ToString();
                int? entidadId = null;
                // Here an absent or unparseable EntidadId is stored as NULL, while the EntidadId
                // helper above turns it into 0.
                if (ctx.TryGetValue("EntidadId", out var ei) && int.TryParse(ei?.ToString(), out int parsedEi))
                    entidadId = parsedEi;

                await db.ExecuteAsync(
                    @"INSERT INTO CrmAutomatizacionLog(IdAutomatizacion, EntidadTipo, EntidadId, Estado, Mensaje)
                      VALUES(@id, @et, @ei, @e, @m)",
                    new
                    {
                        id = idAuto,
                        et = entidadTipo,
                        ei = entidadId,
                        e = estado,
                        m = msg
                    });
            }
            catch { }
        }

        // ============================================================
        // CRUD de automatizaciones
        // ============================================================

        public async Task<IEnumerable<AutomatizacionDto>> ListarAsync()
        {
            using var db = _db.OpenConnection();
            // ISNULL turns missing JSON into "[]" so clients always get an array. Higher Prioridad
            // comes first, then ties are ordered by Nombre.
            return await db.QueryAsync<AutomatizacionDto>(@"
                SELECT Id AS IdAutomatizacion, Nombre, Descripcion, TriggerTipo,
                       TriggerValorAnterior, TriggerValorNuevo,
                       ISNULL(CondicionesJson,'[]') AS CondicionesJson,
                       ISNULL(AccionesJson,'[]') AS AccionesJson,
                       Prioridad, Activo
                FROM CrmAutomatizaciones ORDER BY Prioridad DESC, Nombre");
        }

        /// <summary>
        /// A positive IdAutomatizacion updates that row and returns the same id, even when no row
        /// matched. Zero or less inserts a new row and returns its identity from SCOPE_IDENTITY.
        /// </summary>
        public async Task<int> GuardarAsync(AutomatizacionDto req)
        {
            using var db = _db.OpenConnection();
            if (req.IdAutomatizacion > 0)
            {
                await db.ExecuteAsync(@"
                    UPDATE CrmAutomatizaciones
                    SET Nombre=@Nombre, Descripcion=@Descripcion,
                        TriggerTipo=@TriggerTipo,
                        TriggerValorAnterior=@TriggerValorAnterior,
                        TriggerValorNuevo=@TriggerValorNuevo,
                        CondicionesJson=@CondicionesJson,
                        AccionesJson=@AccionesJson,
                        Prioridad=@Prioridad, Activo=@Activo
                    WHERE Id=@IdAutomatizacion", req);
                return req.IdAutomatizacion;
            }
            else
            {
                return await db.ExecuteScalarAsync<int>(@"
                    INSERT INTO CrmAutomatizaciones(Nombre,Descripcion,TriggerTipo,
                        TriggerValorAnterior,TriggerValorNuevo,CondicionesJson,AccionesJson,
                        Prioridad,Activo)
                    VALUES(@Nombre,@Descripcion,@TriggerTipo,
                        @TriggerValorAnterior,@TriggerValorNuevo,@CondicionesJson,@AccionesJson,
                        @Prioridad,@Activo);
                    SELECT CAST(SCOPE_IDENTITY() AS INT);", req);
            }
        }

        /// <summary>
        /// Removes the rule's log rows before the rule itself. The two deletes run as separate
        /// statements, so if the second fails the log rows are already gone.
        /// </summary>
        public async Task EliminarAsync(int id)
        {
            using var db = _db.OpenConnection();
            await db.ExecuteAsync("DELETE FROM CrmAutomatizacionLog WHERE IdAutomatizacion=@id", new { id });
            await db.ExecuteAsync("DELETE FROM CrmAutomatizaciones WHERE Id=@id", new { id });
        }

        /// <summary>
        /// Returns at most limit entries for one rule, newest first by FechaDisparo. A limit of 0
        /// returns nothing.
        /// </summary>
        public async Task<IEnumerable<AutomatizacionLogDto>> LogAsync(int idAutomatizacion, int limit)
        {
            using var db = _db.OpenConnection();
            return await db.QueryAsync<AutomatizacionLogDto>(@"
                SELECT TOP (@lim) Id, EntidadTipo, EntidadId, Estado, Mensaje, FechaDisparo
                FROM CrmAutomatizacionLog WHERE IdAutomatizacion=@id
                ORDER BY FechaDisparo DESC", new { id = idAutomatizacion, lim = limit });
        }

    }
}
