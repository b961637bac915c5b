/*
 * Registers an unknown phone number as a new WhatsApp prospect and returns its id. It returns 0
 * when the phone is blank or the dedup service resolves it to an existing prospect. After the
 * pipeline repository saves the row, the first message becomes its first log note. Scoring and
 * routing then run with their failures swallowed, so capture still returns the new id. Finally the
 * automation trigger starts, and a notification goes either to the routed advisor or through the
 * shared helper.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Services.Crm;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Captación de prospecto desde WhatsApp: registrar el contacto como
/// prospecto si su teléfono no existe todavía.
///
/// Se ASIENTA el mensaje entrante del cliente como su bitácora inicial
/// (<c>prospecto_bitacora</c>). Después se calcula el score, se intenta la
/// asignación automática de asesor y se evalúa el trigger de automatización.
/// Si hubo asesor se le notifica; si no, se notifica el prospecto sin asesor.
///
/// Idempotente: si el teléfono ya existe no hace nada.
/// </summary>
public class WhatsAppLeadCaptureService : IWhatsAppLeadCaptureService
{
    private readonly ICrmDbContext _db;
    private readonly IPipelineRepository _repo;
    private readonly ILeadScoringService _scoring;
    private readonly ILeadRoutingService _routing;
    private readonly IAutomationEngineService _engine;
    private readonly INotificacionesService _notif;
    private readonly IProspectoDedupService _dedup;

    public WhatsAppLeadCaptureService(
        ICrmDbContext db,
        IPipelineRepository repo,
        ILeadScoringService scoring,
        ILeadRoutingService routing,
        IAutomationEngineService engine,
        INotificacionesService notif,
        IProspectoDedupService dedup)
    {
        _db = db;
        _repo = repo;
        _scoring = scoring;
        _routing = routing;
        _engine = engine;
        _notif = notif;
        _dedup = dedup;
    }

    public async Task<int> CapturarSiEsNuevoAsync(string telefono, string? nombrePerfil, string primerMensaje)
    {
        // A blank phone returns 0, the same value as an already known prospect, so callers cannot
        // tell the two cases apart.
        if (string.IsNullOrWhiteSpace(telefono)) return 0;

        var telefonoNormalizado = telefono.Trim();
        // The phone is trimmed and then cut to its first 20 characters, so a 25-character input
        // keeps 20. Dedup and the saved prospect both use this shortened value.
        if (telefonoNormalizado.Length > 20) telefonoNormalizado = telefonoNormalizado[..20];

        var existente = await _dedup.ResolverParaIngestaAsync(new DedupQuery { Telefono = telefonoNormalizado }, null);
        if (existente > 0) return 0;

        // When the profile name is blank, a name is built from the phone. Either way the name is
        // capped at 200 characters.
        var nombre = string.IsNullOrWhiteSpace(nombrePerfil)
            ? $"Prospecto WhatsApp {telefonoNormalizado}"
            : nombrePerfil.Trim();
        if (nombre.Length > 200) nombre = nombre[..200];

        var prospecto = new ProspectoReq
        {
            Nombre = nombre,
            Telefono = telefonoNormalizado,
            Origen = "whatsapp",
            Estatus = "Nuevo"
        };

        // The returned id keys every later step: the log row, scoring, routing, the trigger and
        // the notification link.
        var idNuevo = await _repo.GuardarAsync(prospecto, "messages");

        // Asentar el mensaje entrante como la bitácora inicial del prospecto.
        if (!string.IsNullOrWhiteSpace(primerMensaje))
        {
            try
            {
                var bitacora = primerMensaje.Trim();
                // The cap of 8000 applies before the "Mensaje inicial (WhatsApp): " prefix is
                // added, so the stored note can be slightly longer than 8000.
                if (bitacora.Length > 8000) bitacora = bitacora[..8000];

                using var conn = _db.OpenConnection();
                await conn.ExecuteAsync(
                    "INSERT INTO prospecto_bitacora (prospecto_id, nota) VALUES (@id, @m);",
                    new { m = "Mensaje inicial (WhatsApp): " + bitacora, id = idNuevo });
            }
            catch { /* la bitácora no bloquea la captación */ }
        }

        try
        {
            await _scoring.CalcularYGuardarAsync(idNuevo);
        }
        catch { }

        string? asesor = null;
        try
        {
            // The advisor stays null if routing throws, and null or blank selects the helper path
            // below.
            asesor = await _routing.AsignarAutomaticamenteAsync(idNuevo, false);
        }
        catch { }

        // This call is not awaited, so execution continues at once. When no advisor was assigned,
        // "asesor" is passed as an empty string.
        _engine.EvaluarTriggerAsync("Nuevo prospecto creado", new Dictionary<string, object?>
        {
            ["prospecto_id"] = idNuevo,
            ["nombre"] = nombre,
            ["telefono"] = telefonoNormalizado,
            ["origen"] = "whatsapp",
            ["asesor"] = asesor ?? "",
            ["evento"] = "ingreso",
            ["event_id"] = idNuevo
        });

        if (!string.IsNullOrWhiteSpace(asesor))
        {
            // The body uses the raw first message, neither trimmed nor capped, unlike the stored
            // log note.
            _notif.EnviarAsync(
                asesor,
                "asignacion",
                "Nuevo prospecto de WhatsApp: " + nombre,
                "Teléfono: " + telefonoNormalizado
                    + (string.IsNullOrWhiteSpace(primerMensaje) ? "" : "\nMensaje: \"" + primerMensaje + "\""),
                $"/Crm/Prospectos/Detalle/{idNuevo}",
                "prospecto",
                "ingreso",
                idNuevo);
            return idNuevo;
        }

        // Without an advisor, the same id, name, origin and first message go to the helper
        // instead.
        await LeadSinAsignarAviso.NotificarAsync(_db, _notif, idNuevo, nombre, null, "whatsapp", primerMensaje, null);

        return idNuevo;
    }
}
