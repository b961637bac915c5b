/*
 * Handles the external JSON v1 endpoints that turn incoming leads and help-desk tickets into
 * prospect records. Each request is first authenticated by ApiKeyAuthFilter, which leaves the
 * validated key in HttpContext.Items; the actions read that key for scope checks and pass its
 * EmpresaId on to duplicate search and origin stamping. A lead flows through trimming and
 * validation, duplicate detection by email, insertion, interest and campaign attribution, scoring,
 * routing, an automation trigger and a notification. A ticket resolves or creates its prospect
 * through the same dedup logic before the help-desk repository stores it and the optional router
 * assigns it.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Modelos;

// API JSON v1 — integración externa con una llave API con scope, en vez de login
// de cookie.
//
// Cada endpoint exige una llave API; el antiforgery se ignora porque no hay
// cookie de sesión que falsificar: la llave ES la credencial.
// Devuelven 403 si la llave no tiene el scope del endpoint.
namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    [ApiController]
    [AllowAnonymous]
    [IgnoreAntiforgeryToken]
    [Route("api/v1")]
    [ServiceFilter(typeof(ApiKeyAuthFilter))]
    public class ApiV1Controller : ControllerBase
    {
        /// <summary>
        /// Injected collaborators: the repository creates prospects, the scoring, routing and
        /// automation services run after a lead is inserted, and the remaining ones serve duplicate
        /// search, direct SQL through Dapper, notifications and ticket storage.
        /// </summary>
        private readonly IPipelineRepository _repo;
        private readonly ILeadScoringService _scoring;
        private readonly ILeadRoutingService _routing;
        private readonly IAutomationEngineService _engine;
        private readonly INotificacionesService _notif;
        private readonly IProspectoDedupService _dedup;
        private readonly ICrmDbContext _db;
        private readonly IHelpDeskRepository _helpDesk;

        public ApiV1Controller(IPipelineRepository repo, ILeadScoringService scoring,
            ILeadRoutingService routing, IAutomationEngineService engine,
            INotificacionesService notif, IProspectoDedupService dedup, ICrmDbContext db,
            IHelpDeskRepository helpDesk)
        {
            _repo = repo;
            _scoring = scoring;
            _routing = routing;
            _engine = engine;
            _notif = notif;
            _dedup = dedup;
            _db = db;
            _helpDesk = helpDesk;
        }

        /// <summary>
        /// Yields null when the filter stored nothing or stored another type, so every scope check
        /// written as TieneScope(...) != true also turns a missing key into a 403.
        /// </summary>
        private ApiKeyValidada? Key =>
            HttpContext.Items.TryGetValue(ApiKeyAuthFilter.ItemKey, out var o) ? o as ApiKeyValidada : null;

        /// <summary>
        /// Returns null for null, empty or whitespace input; otherwise trims and cuts to max
        /// characters, e.g. "  Ana  " with max 150 gives "Ana", and a 25-character phone with max
        /// 20 keeps its first 20 characters.
        /// </summary>
        private static string? Cap(string? s, int max)
        {
            if (string.IsNullOrWhiteSpace(s)) return null;
            return s.Trim().Length <= max ? s.Trim() : s.Trim()[..max];
        }

        public class LeadReq
        {
            public string? Nombre { get; set; }
            public string? Empresa { get; set; }
            public string? Correo { get; set; }
            public string? Telefono { get; set; }
            public string? Mensaje { get; set; }
            public string? Origen { get; set; }
            public string? Campania { get; set; }
        }

        [HttpPost("leads")]
        public async Task<IActionResult> CrearLead([FromBody] LeadReq req)
        {
            // Scope se verifica a nivel endpoint-metodo para distinguir 403 de 401.
            if (Key?.TieneScope("leads:write") != true)
                return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "La llave no tiene el scope leads:write." });
            // Los textos se recortan a la longitud de su columna para no depender
            // del error "String or binary data would be truncated".
            var nombre = Cap(req?.Nombre, 150);
            // The name is the only mandatory field; whitespace-only names count as missing because
            // Cap returns null for them.
            if (nombre == null) return BadRequest(new { ok = false, error = "Falta el nombre del prospecto." });
            var correo = Cap(req?.Correo, 150);
            if (correo != null && (!correo.Contains('@') || !correo.Contains('.')))
                return BadRequest(new { ok = false, error = "El correo no tiene un formato válido." });
            var telefono = Cap(req?.Telefono, 20);
            // A lead may arrive with only a phone, but then the email-based dedup below is skipped
            // and a new prospect is always inserted.
            if (correo == null && telefono == null)
                return BadRequest(new { ok = false, error = "Se requiere al menos un contacto (correo o teléfono)." });

            var empresa = Cap(req?.Empresa, 150);
            // A caller-supplied origin is kept as sent, up to 20 characters; "API" is used only
            // when the field is blank.
            var origen = Cap(req?.Origen, 20) ?? "API";
            var mensaje = Cap(req?.Mensaje, 1000);

            // Dedup antes de insertar (sólo si hay correo): si ya existe un
            // prospecto casi igual no se inserta otro; se registra una nota sobre
            // el existente y se devuelve su id.
            if (correo != null)
            {
                int? idDuplicado = null;
                try
                {
                    // The key's EmpresaId is passed so the search works against that key's
                    // records; the two null arguments are passed as they stand.
                    var dups = await _dedup.BuscarDuplicadosAsync(new DedupQuery
                    {
                        Correo = correo,
                        Telefono = telefono,
                        Nombre = nombre,
                        Empresa = empresa
                    }, null, null, Key?.EmpresaId);
                    // Takes the first result, in the order the service returns them, whose Score
                    // reaches DedupScoring.UmbralDuplicado; lower scores are ignored and lead to a
                    // normal insert.
                    idDuplicado = dups.FirstOrDefault(x => x.Score >= DedupScoring.UmbralDuplicado)?.IdProspecto;
                }
                catch { /* si la búsqueda falla, se conserva el comportamiento de alta */ }

                if (idDuplicado.HasValue)
                {
                    // The note uses local server time and falls back to "sin mensaje", so the
                    // existing prospect keeps a record of every repeated submission.
                    var resumen = "Lead recibido por API (duplicado) " + DateTime.Now.ToString("yyyy-MM-dd HH:mm") +
                        ": " + (mensaje ?? "sin mensaje");
                    try
                    {
                        using var cnx = _db.OpenConnection();
                        await cnx.ExecuteAsync(
                            "INSERT INTO prospectos_bitacora(IdProspecto,Nota,Usuario,Fecha) VALUES(@P,@N,'API',GETDATE());",
                            new { P = idDuplicado.Value, N = resumen }, commandTimeout: 5);
                    }
                    catch { /* la bitácora no debe tumbar el flujo */ }
                    // A duplicate returns early: no scoring, routing, automation or notification
                    // runs, and the response carries the existing id with deduplicado = true.
                    return Ok(new { ok = true, idProspecto = idDuplicado.Value, deduplicado = true });
                }
            }

            var req0 = new ProspectoReq
            {
                Nombre = nombre,
                Empresa = empresa,
                Correo = correo,
                Telefono = telefono,
                Origen = origen,
                Estatus = "Nuevo"
            };
            // GuardarAsync returns the new prospect id, which every later step uses; unlike the
            // steps that follow, a failure here is not caught.
            var id = await _repo.GuardarAsync(req0, "API");
            await EstamparOrigenAsync(id);

            // Campaña (y detalle del mensaje) quedan atribuidos en un interés del
            // catálogo (se crea si no existe). El catálogo común no lleva EmpresaId.
            var campania = Cap(req?.Campania, 150);
            // The interest record is touched only when there is something to attribute, either a
            // message or a campaign.
            if (mensaje != null || campania != null)
            {
                try
                {
                    using var cnx = _db.OpenConnection();
                    // Existing interest rows only get Descripcion or Campania filled where they
                    // are NULL; if none exist, one row named 'API' with Monto 0 is inserted. When
                    // only a campaign is sent, @D is an empty string, so Descripcion is set to ""
                    // rather than left NULL.
                    await cnx.ExecuteAsync(@"
                        UPDATE productos_intereses
                        SET Descripcion=COALESCE(Descripcion,@D), Campania=COALESCE(Campania,@C)
                        WHERE IdProspecto=@P;
                        IF NOT EXISTS(SELECT 1 FROM productos_intereses WHERE IdProspecto=@P)
                           INSERT INTO productos_intereses(IdProspecto,Nombre,Monto,Estatus,Descripcion,Campania)
                           VALUES(@P,'API',0,'Interesado',@D,@C);",
                        new { P = id, D = mensaje == null ? "" : $"Mensaje del prospecto: {mensaje}", C = campania }, commandTimeout: 3);
                }
                catch { }
            }

            // Calificación + ruteo + regla de automatización.
            string? asignadoA = null;
            // Scoring runs before routing; each is wrapped on its own, so a routing failure leaves
            // asignadoA null and sends the lead down the administrator branch below.
            try { await _scoring.CalcularYGuardarAsync(id); } catch { }
            try { asignadoA = await _routing.AsignarAutomaticamenteAsync(id, false); } catch { }
            // Started without being awaited, so the response does not wait for rules to finish;
            // the prospect id is sent under both "id_prospecto" and "Id", and null fields become
            // empty strings.
            _engine.EvaluarTriggerAsync("prospecto_creado", new Dictionary<string, object>
            {
                ["id_prospecto"] = id, ["nombre"] = nombre, ["empresa"] = empresa ?? "",
                ["origen"] = origen, ["asignado_a"] = asignadoA ?? "", ["estatus"] = "crm",
                ["Id"] = id
            }, null, null);

            if (!string.IsNullOrWhiteSpace(asignadoA))
            {
                // The body shows the email, or the phone when there is no email; the link points
                // to the prospect's listing page.
                _notif.EnviarAsync(asignadoA, "lead_nuevo", $"Lead nuevo (API): {nombre}",
                    $"{empresa ?? "(sin empresa)"} — {correo ?? telefono ?? ""}", $"/CrmPipeline/Listado/{id}", "prospecto", "crm", id);
            }
            else
            {
                // Sin asignado: copia a los administradores para que el lead no
                // quede sin destinatario.
                await LeadSinAsignarAviso.NotificarAsync(
                    _db, _notif, id, nombre, empresa, origen, mensaje, null);
            }

            // asignadoA is null in the response whenever routing found nobody or failed.
            return Ok(new { ok = true, idProspecto = id, asignadoA, deduplicado = false });
        }

        public class TicketReq
        {
            public string? Titulo { get; set; }
            public string? Descripcion { get; set; }
            public string? Prioridad { get; set; }
            public string? ContactoNombre { get; set; }
            public string? ContactoCorreo { get; set; }
            public string? ContactoTelefono { get; set; }
            public string? Empresa { get; set; }
        }

        [HttpPost("tickets")]
        public async Task<IActionResult> CrearTicket([FromBody] TicketReq req,
            [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing.ITicketRoutingService? routing = null)
        {
            // Scope a nivel de endpoint-método para devolver 403 (no 401).
            if (Key?.TieneScope("tickets:write") != true)
                return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "La llave no tiene el scope tickets:write." });

            var titulo = Cap(req?.Titulo, 300);
            if (titulo == null)
                return BadRequest(new { ok = false, error = "Falta el título del ticket." });

            // A missing description becomes an empty string so the ticket always carries text,
            // while the contact fields stay null when absent.
            var descripcion = Cap(req?.Descripcion, 2000) ?? "";
            var correo = Cap(req?.ContactoCorreo, 150);
            var contNombre = Cap(req?.ContactoNombre, 150);
            var telefono = Cap(req?.ContactoTelefono, 20);
            var empresa = Cap(req?.Empresa, 150);

            // Unlike leads, a phone alone is not enough here: a ticket needs an email or a contact
            // name.
            if (correo == null && contNombre == null)
                return BadRequest(new { ok = false, error = "Se requiere un contacto (correo o nombre)." });

            // Resolver/crear prospecto con dedup.
            int idProspecto = await ResolverProspectoAsync(
                contNombre ?? correo ?? "(sin nombre)", correo, telefono, empresa);

            // Crear ticket en origen "API". El estatus inicial lo fija el repositorio.
            int idTicket = await _helpDesk.CrearTicketAsync(new CrearTicketRequest
            {
                IdProspecto = idProspecto,
                Titulo = titulo,
                Descripcion = descripcion,
                Prioridad = req?.Prioridad ?? "Media",
                Canal = "API",
                ContactoReporto = contNombre,
                ContactoCorreo = correo,
                ContactoTelefono = telefono
            }, "API");

            // Ruteo del ticket; los fallos no afectan la alta.
            if (routing != null)
            {
                // Priority defaults to "Media", the same value given to the ticket, and is passed
                // to the router as sent; any routing exception is swallowed, so the ticket id is
                // still returned.
                try { await routing.RutearNuevoAsync(idTicket, new Dictionary<string, object> { ["prioridad"] = req?.Prioridad ?? "Media", ["canal"] = "API" }); } catch { }
            }

            return Ok(new { ok = true, idTicket, idProspecto });
        }

        /// <summary>
        /// Resuelve o crea el prospecto a partir de datos de contacto con dedup.
        /// Si hay correo busca antes; si hay match con score ≥ UmbralDuplicado reutiliza el id.
        /// </summary>
        private async Task<int> ResolverProspectoAsync(string? nombre, string? correo, string? telefono, string? empresa)
        {
            // Without an email no search is made and a new prospect is always created; unlike
            // CrearLead, a match adds no log note and just reuses the existing id.
            if (!string.IsNullOrEmpty(correo))
            {
                try
                {
                    var dups = await _dedup.BuscarDuplicadosAsync(new DedupQuery
                    {
                        Correo = correo, Telefono = telefono, Nombre = nombre, Empresa = empresa
                    }, null, null, Key?.EmpresaId);
                    var dupDirecto = dups.FirstOrDefault(x => x.Score >= DedupScoring.UmbralDuplicado);
                    if (dupDirecto != null) return dupDirecto.IdProspecto;
                }
                catch { }
            }

            // Prospects created for tickets always get Origen "API" and Estatus "Nuevo", whatever
            // the ticket's own fields say.
            int id = await _repo.GuardarAsync(new ProspectoReq
            {
                Nombre = nombre,
                Empresa = empresa,
                Correo = correo,
                Telefono = telefono,
                Origen = "API",
                Estatus = "Nuevo"
            }, "API");
            await EstamparOrigenAsync(id);
            return id;
        }

        /// <summary>
        /// Fills Origen with 'API' only where it is NULL or empty, so a stored "Web" stays while ''
        /// becomes 'API'. The WHERE on EmpresaId restricts the update to the key's tenant, and
        /// nothing runs when the id is not positive or the key has no EmpresaId; errors are
        /// swallowed so stamping never blocks the response.
        /// </summary>
        private async Task EstamparOrigenAsync(int idProspecto)
        {
            try
            {
                var empresaId = Key?.EmpresaId;
                if (idProspecto <= 0 || string.IsNullOrWhiteSpace(empresaId)) return;
                using var cnx = _db.OpenConnection();
                await cnx.ExecuteAsync(
                    "UPDATE prospectosv3 SET Origen=ISNULL(NULLIF(Origen,''),'API') WHERE Id=@Id AND EmpresaId=@E;",
                    new { Id = idProspecto, E = empresaId }, commandTimeout: 3);
            }
            catch { }
        }
    }
}
