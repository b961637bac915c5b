/*
 * Captures a lead from a public form and either attaches it to an existing prospect or creates a
 * new one. Input is trimmed first, and a shared dedup service decides whether a match exists. On a
 * match, a dated note block is appended to that prospect and its current assignee is notified.
 * Otherwise the repository saves a new prospect, and direct SQL on its returned id sets the origin
 * company, notes and campaign. Scoring, branch routing, the "prospecto.creado" trigger and a
 * notification to the routed assignee follow; with no assignee, the origin company's configured
 * emails are notified instead.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Datos que entran a través de un formulario / endpoint público (no autenticado).
/// </summary>
public class LeadIntakeDatos
{
    public string Nombre { get; set; } = "";
    public string? Empresa { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public string? Mensaje { get; set; }
    /// <summary>
    /// Origen and Fuente keep these defaults unless the caller overrides them; CapturarAsync passes
    /// them through without trimming.
    /// </summary>
    public string? Origen { get; set; } = "Sitio web";
    public string? Campania { get; set; }
    public string? NotasExtra { get; set; }
    /// <summary>Marca de fuente del formulario.</summary>
    public string? Fuente { get; set; } = "publico";
    /// <summary>
    /// Empresa-origen explícita. No se deriva de los datos de contacto:
    /// cuando viene informada es la única fuente válida.
    /// </summary>
    public string? EmpresaOrigen { get; set; }
}

/// <summary>Resultado del proceso de captura de un lead entrante público.</summary>
public class LeadIntakeResultado
{
    /// <summary>
    /// Holds the matched prospect's id when Adjuntado is true, otherwise the id returned by the
    /// repository save.
    /// </summary>
    public int IdProspecto { get; set; }
    /// <summary>True si el lead se adjuntó a un prospecto existente (duplicado).</summary>
    public bool Adjuntado { get; set; }
    /// <summary>
    /// Holds the stored AsignadoA of the matched prospect, or the routing result for a new one;
    /// either can be null.
    /// </summary>
    public string? AsignadoA { get; set; }
}

public class LeadIntakeService : ILeadIntakeService
{
    private readonly IPipelineRepository _repo;
    private readonly ILeadScoringService _scoring;
    private readonly ILeadRoutingService _routing;
    private readonly IAutomationEngineService _engine;
    private readonly INotificacionesService _notif;
    /// <summary>
    /// Provides two connections: OpenConnection for crm_Prospecto updates and OpenEcpConnection for
    /// the tenant_Empresa email lookup.
    /// </summary>
    private readonly ICrmDbContext _db;
    private readonly IProspectoDedupService _dedup;

    public LeadIntakeService(IPipelineRepository repo, ILeadScoringService scoring,
        ILeadRoutingService routing, IAutomationEngineService engine,
        INotificacionesService notif, ICrmDbContext db, IProspectoDedupService dedup)
    {
        _repo = repo;
        _scoring = scoring;
        _routing = routing;
        _engine = engine;
        _notif = notif;
        _db = db;
        _dedup = dedup;
    }

    public async Task<LeadIntakeResultado> CapturarAsync(LeadIntakeDatos d)
    {
        // Nombre is coalesced even though its property is non-nullable, so a null posted value
        // still yields an empty string.
        var nombre = (d.Nombre ?? "").Trim();
        // Blank or whitespace-only contact fields become null, so dedup and the database receive
        // null rather than empty strings.
        string? correo = string.IsNullOrWhiteSpace(d.Correo) ? null : d.Correo.Trim();
        string? telefono = string.IsNullOrWhiteSpace(d.Telefono) ? null : d.Telefono.Trim();
        string? empresa = string.IsNullOrWhiteSpace(d.Empresa) ? null : d.Empresa.Trim();
        string? mensaje = string.IsNullOrWhiteSpace(d.Mensaje) ? null : d.Mensaje.Trim();

        // Only non-blank parts are joined, e.g. NotasExtra "VIP" and message "Hola" give "VIP |
        // Captura: Hola"; with neither, the result is "". NotasExtra is used untrimmed.
        var notasCombinadas = string.Join(" | ", new[]
        {
            d.NotasExtra ?? "",
            string.IsNullOrWhiteSpace(mensaje) ? "" : $"Captura: {mensaje}"
        }.Where(x => !string.IsNullOrWhiteSpace(x)));

        // 2. Dedupe global compartido con las demás vías de ingesta.
        int idProspecto = 0;
        // If the dedup call throws, idProspecto stays 0 and the lead continues down the
        // new-prospect path.
        try
        {
            // The trimmed EmpresaOrigen, or null when blank, is passed alongside the contact data;
            // a positive return is read as the id of an existing prospect.
            idProspecto = await _dedup.ResolverParaIngestaAsync(new DedupQuery
            {
                Correo = correo,
                Telefono = telefono,
                Nombre = nombre,
                Empresa = empresa,
            }, string.IsNullOrWhiteSpace(d.EmpresaOrigen) ? null : d.EmpresaOrigen.Trim());
        }
        catch { }

        bool adjuntado = idProspecto > 0;

        // The appended block starts with the local time to the minute, then the message or "(sin
        // mensaje)", then " | " plus NotasExtra when present.
        if (adjuntado)
        {
            // 3. Adjuntar al existente: actualiza notas sin tocar campos de valor creados.
            var bloqueNuevo = $"[Captura reciente - {DateTime.Now:yyyy-MM-dd HH:mm}] "
                + (string.IsNullOrWhiteSpace(mensaje) ? "(sin mensaje)" : mensaje)
                + (string.IsNullOrWhiteSpace(d.NotasExtra) ? "" : " | " + d.NotasExtra);

            string? asignadoExistente = null;
            try
            {
                using var c2 = _db.OpenConnection();
                // COALESCE turns NULL notes into an empty string, so the first append yields a
                // CRLF followed by the block; existing notes are kept ahead of it.
                await c2.ExecuteAsync("""
                    UPDATE P
                    SET Notas = COALESCE(CAST(Notas AS NVARCHAR(MAX)),'') + CHAR(13) + CHAR(10) + @n
                    FROM crm_Prospecto P
                    WHERE P.Id = @id
                    """, new { n = bloqueNuevo, id = idProspecto });
                // The assignee is read on the same connection after the update; if either
                // statement throws, it stays null, no notification is sent, and the result still
                // reports Adjuntado true.
                asignadoExistente = await c2.ExecuteScalarAsync<string>(
                    "SELECT AsignadoA FROM crm_Prospecto WHERE Id = @id", new { id = idProspecto });
            }
            catch { }

            // Notifies only when the prospect has an assignee; the link opens the pipeline focused
            // on this prospect id.
            if (!string.IsNullOrWhiteSpace(asignadoExistente) && _notif != null)
            {
                _notif.EnviarAsync(asignadoExistente, "Reingreso de prospecto",
                    "Un prospecto existente volvió a escribir: " + nombre,
                    bloqueNuevo,
                    "/crm/Pipeline?prospecto=" + idProspecto.ToString(), "Abrir pipeline", "Captura web", idProspecto);
            }

            return new LeadIntakeResultado { IdProspecto = idProspecto, Adjuntado = true, AsignadoA = asignadoExistente };
        }

        // No existe prospecto activo: es un prospecto nuevo verdadero.
        // 1. Lead nuevo desde formulario público
        var req = new ProspectoReq
        {
            Nombre = nombre,
            Empresa = empresa,
            Correo = correo,
            Telefono = telefono,
            Origen = d.Origen,
            Estatus = "Nuevo"
        };
        // The message is not part of this request; it reaches the prospect only through the notes
        // update below. Every later step uses the returned id.
        var id = await _repo.GuardarAsync(req, d.Fuente);

        // Marcar empresa-origen explicita si vino informada (sin depender
        // de inferir desde formato de correo/telefono).
        if (!string.IsNullOrWhiteSpace(d.EmpresaOrigen))
        {
            try
            {
                using var c2 = _db.OpenConnection();
                // The IS NULL guard makes this a set-once write that never replaces an origin
                // company already stored on the row.
                await c2.ExecuteAsync("UPDATE crm_Prospecto SET EmpresaOrigenId = @o WHERE Id = @id AND EmpresaOrigenId IS NULL",
                    new { o = d.EmpresaOrigen.Trim(), id = id });
            }
            catch { }
        }

        var campania = string.IsNullOrWhiteSpace(d.Campania) ? null : d.Campania.Trim();

        // 4. Perfil acumulado en Notas (también para leads nuevos verdaderos).
        if (!string.IsNullOrWhiteSpace(notasCombinadas) || !string.IsNullOrWhiteSpace(campania))
        {
            try
            {
                using var c2 = _db.OpenConnection();
                // The block runs when either notes or campaign is non-empty, and the SQL leaves
                // the other untouched: @m = '' keeps Notas, and NULLIF turns an empty @camp into
                // NULL so COALESCE keeps Campania.
                await c2.ExecuteAsync("""
                    UPDATE P
                    SET Notas = CASE WHEN @m = '' THEN Notas
                                     ELSE COALESCE(CAST(Notas AS NVARCHAR(MAX)),'') + CHAR(13) + CHAR(10) + @m END,
                        Campania = COALESCE(NULLIF(@camp,''), Campania)
                    FROM crm_Prospecto P
                    WHERE P.Id = @id
                    """, new { m = notasCombinadas ?? "", camp = campania ?? "", id = id });
            }
            catch { }
        }

        // 5. Scoring inicial visible.
        await _scoring.CalcularYGuardarAsync(id);

        // 1. Asignar sucursal automáticamente.
        var unidades = await _routing.AsignarAutomaticamenteAsync(id, false);

        // Disparar triggers.
        _engine.EvaluarTriggerAsync("prospecto.creado", new()
        {
            ["prospectoId"] = id,
            ["nombre"] = nombre,
            ["empresa"] = empresa ?? "",
            ["origen"] = d.Origen,
            ["asignadoA"] = unidades ?? "",
            // Lead entrante no proviene de empresa cliente: canal Captura web, id del prospecto recien creado.
            ["canal"] = "Captura web",
            ["_canalInbound"] = id,
        });

        // Notificación al asignado.
        if (!string.IsNullOrWhiteSpace(unidades))
        {
            // unidades is the result of AsignarAutomaticamenteAsync(id, false). It was already
            // sent in the trigger payload as asignadoA, and when non-blank it becomes the
            // recipient here and the returned AsignadoA.
            _notif.EnviarAsync(unidades,
                "Nuevo prospecto",
                $"Se generó un nuevo prospecto desde el sitio web de prueba para {nombre}",
                $"Empresa: {empresa ?? "(sin empresa)"} | {correo ?? telefono ?? ""}" +
                    (mensaje != null ? $" | Mensaje: {mensaje}." : ""),
                $"/crm/Pipeline?prospecto={id}", "Abrir pipeline", "Captura web", id);
        }
        else
        {
            // Sin sucursal asignada: último recurso = correos configurados en
            // tenant_Empresa de la empresa-origen.
            try
            {
                // The fallback lookup runs against a different connection from the crm_Prospecto
                // updates.
                using var ce = _db.OpenEcpConnection();
                var empFb = string.IsNullOrWhiteSpace(d.EmpresaOrigen) ? null : d.EmpresaOrigen.Trim();
                // CROSS APPLY turns the four email columns into rows and drops blank ones.
                // Distinct keeps one entry when, for example, EMail and EMailSoporte hold the same
                // address. With no EmpresaOrigen, @emp is NULL, CompanyId = NULL matches no row,
                // and nobody is notified.
                var fallback = (await ce.QueryAsync<string>(
                    "SELECT v.Campo FROM tenant_Empresa E CROSS APPLY (VALUES (E.EMail), (E.EMailGeneral), (E.EMailSoporte), (E.EMailRecursosHumanos)) AS v(Campo) WHERE E.CompanyId = @emp AND LTRIM(RTRIM(COALESCE(v.Campo,''))) <> ''",
                    new { emp = empFb })).Distinct();
                // Each fallback address is sent to the general pipeline page rather than the
                // prospect, with an "Asignar prospecto" action.
                foreach (var dest in fallback)
                {
                    _notif.EnviarAsync(dest, "Nuevo prospecto sin asignar",
                        $"Se generó un nuevo prospecto sin sucursal asignada para {nombre}",
                        $"Empresa: {empresa ?? "(sin empresa)"} | Origen: {d.Origen}" +
                        (mensaje != null ? $" | Mensaje: {mensaje}." : ""),
                        "/crm/Pipeline", "Asignar prospecto", "Captura web", id);
                }
            }
            catch { }
        }

        // Adjuntado is false on this path, and AsignadoA stays null or blank when routing assigned
        // no branch.
        return new LeadIntakeResultado
        {
            IdProspecto = id,
            Adjuntado = false,
            AsignadoA = unidades
        };
    }
}
