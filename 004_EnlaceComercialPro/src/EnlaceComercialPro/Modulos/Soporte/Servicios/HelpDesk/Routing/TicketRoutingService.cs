/*
 * Routes a newly opened support ticket. It reads the ticket's account, title, priority and owner
 * from Soporte.Tickets. If the ticket has no owner and a default desk id is configured, it picks a
 * member through the help-desk extras service and assigns them through the repository. It then
 * passes a payload to the automation engine's ticket-created trigger. Everything after the id
 * check runs inside one try block, so any failure is logged and never propagates to the caller.
 */
using System.Collections.Generic;
using Microsoft.Data.SqlClient;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing
{
    public partial class TicketRoutingService : ITicketRoutingService
    {
        private readonly ICrmDbContext                _db;
        private readonly ICrmConfigService            _config;
        private readonly IHelpDeskExtrasService        _extras;
        private readonly IHelpDeskRepository          _repo;
        private readonly IAutomationEngineService     _engine;
        private readonly ILogger<TicketRoutingService> _logger;

        public TicketRoutingService(
            ICrmDbContext db,
            ICrmConfigService cfg,
            IHelpDeskExtrasService extras,
            IHelpDeskRepository repo,
            IAutomationEngineService engine,
            ILogger<TicketRoutingService> logger)
        {
            _db     = db;
            _config = cfg;
            _extras = extras;
            _repo   = repo;
            _engine = engine;
            _logger = logger;
        }

        public async Task RutearNuevoAsync(int idTicket, IDictionary<string, object> extra = null)
        {
            // Non-positive ids return silently, with no database read and no trigger.
            if (idTicket <= 0) return;

            try
            {
                TicketInfo t;
                // The connection is disposed right after the read, so the assignment and trigger
                // calls never run on it.
                using (var cn = _db.OpenConnection())
                {
                    t = await cn.QueryFirstOrDefaultAsync<TicketInfo>(
                        @"SELECT IdProspecto, Titulo, Prioridad, AsignadoA FROM Soporte.Tickets WHERE IdTicket = @id", new { id = idTicket });
                }
                // An unknown ticket id ends the call with no assignment and no trigger.
                if (t == null) return;

                if (string.IsNullOrEmpty(t.AsignadoA))
                {
                    var idMesaRaw = await _config.GetAsync("Soporte:HD:MesaDefaultId");
                    // A missing, non-numeric or non-positive setting such as "abc" or "0" skips
                    // assignment, but the trigger still fires.
                    if (int.TryParse(idMesaRaw, out var idMesa) && idMesa > 0)
                    {
                        var responsable = await _extras.ElegirMiembroMenosCargadoAsync(idMesa, idTicket);
                        // An empty pick leaves the ticket unassigned and the flow continues to the
                        // trigger.
                        if (!string.IsNullOrEmpty(responsable))
                        {
                            await _repo.AsignarAsync(idTicket, responsable, "ruleta");
                            t.AsignadoA = responsable;
                        }
                    }
                }

                // asignado_a comes from the row read before assignment, or from the member assigned
                // just above.
                var payload = new Dictionary<string, object>
                {
                    ["ticket_id"]       = idTicket,
                    ["cuenta_id"]       = t.IdProspecto,
                    ["asunto"]          = t.Titulo ?? "",
                    ["prioridad"]       = t.Prioridad ?? "",
                    ["categoria"]       = "",
                    ["categoria_slug"]  = "",
                    ["asignado_a"]      = t.AsignadoA ?? "",
                    ["name"]            = TicketManualName,
                    ["EntityId"]        = idTicket,
                };
                // Extra entries overwrite payload keys with the same name; for example, an extra
                // "prioridad" replaces the stored priority.
                if (extra != null) foreach (var kv in extra) payload[kv.Key] = kv.Value;

                await _engine.EvaluarTriggerAsync(CrmTriggerTypes.SoporteTicketCreado, payload);
            }
            catch (System.Exception ex) { _logger.LogError(ex, "Routing fallo (nuevo) ticket {Id}", idTicket); }
        }

        /// <summary>
        /// Dapper fills these properties by matching them to the selected column names.
        /// </summary>
        private sealed class TicketInfo
        {
            public int IdProspecto { get; set; }
            public string Titulo { get; set; }
            public string Prioridad { get; set; }
            public string AsignadoA { get; set; }
        }
    }
}
