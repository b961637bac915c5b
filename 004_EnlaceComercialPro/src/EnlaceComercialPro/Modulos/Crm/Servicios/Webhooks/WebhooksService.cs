/*
 * Manages per-company outgoing webhooks and their delivery queue. CRUD methods read and write
 * CRM_Webhooks through a company filter, and secrets are encrypted on save and decrypted only just
 * before signing. EncolarEventoAsync chooses the active webhooks whose event list and company
 * match an event, then inserts one pending row per webhook into CRM_WebhooksEnvios. A dispatcher
 * is expected to take due rows with TomarLotePendienteAsync, post them with EnviarAsync, and
 * record the result with MarcarEnviadoAsync or with CalcularReintento plus MarcarFalloAsync.
 * RecuperarWebhooksAtascadosAsync passes a minute threshold to
 * CRM_WebhookEnvios_RecuperarAtascados.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;
using EnlaceComercialPro.Services.Crm;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

public class WebhooksService : IWebhooksService
{
    private readonly ICrmDbContext _db;
    private readonly IHttpClientFactory _http;
    /// <summary>
    /// Optional; without an HTTP context, EncolarEventoAsync has no fallback company.
    /// </summary>
    private readonly IHttpContextAccessor? _ctx;

    /// <summary>
    /// Only its entry count is read, to decide whether webhooks without a company may fire; when it
    /// is null they never do.
    /// </summary>
    private readonly EnlaceComercialPro.Services.BridgePoolRegistry? _registry;

    /// <summary>
    /// Used only to map a ticket id to its prospect id when resolving an event's company.
    /// </summary>
    private readonly ISoporteConsultasService _soporte;
    // Filtro por EmpresaOrigen: con @empOrigen, solo las filas de esa
    // empresa; las legadas (EmpresaOrigen NULL o vacía) siguen visibles.
    // Sin @empOrigen no filtra.
    private const string FiltroEmpresa = "(@empOrigen IS NULL OR ISNULL(NULLIF(EmpresaOrigen,''), @empOrigen) = @empOrigen)";

    // Intentos tras los que un envío queda como fallido definitivo.
    private const int MaxIntentos = 6;const string Columnas = "IdWebhook, Nombre, Url, Eventos, CAST(CASE WHEN Secreto IS NULL OR Secreto = '' THEN 0 ELSE 1 END AS bit) AS TieneSecreto, Activo";

    public WebhooksService(ICrmDbContext db, IHttpClientFactory http,
        ISoporteConsultasService soporte, IHttpContextAccessor? ctx = null,
        EnlaceComercialPro.Services.BridgePoolRegistry? registry = null)
    { _db = db; _http = http; _soporte = soporte; _ctx = ctx; _registry = registry; }

    /// <summary>
    /// Columnas returns a TieneSecreto bit instead of the secret, so neither listing nor GetAsync
    /// ever exposes the stored secret; newest webhooks come first.
    /// </summary>
    public async Task<IEnumerable<WebhookDto>> ListarAsync(string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        return await c.QueryAsync<WebhookDto>(
            $"SELECT {Columnas} FROM CRM_Webhooks WHERE {FiltroEmpresa} ORDER BY IdWebhook DESC",
            new { empOrigen });
    }

    public async Task<WebhookDto?> GetAsync(int id, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<WebhookDto>(
            $"SELECT {Columnas} FROM CRM_Webhooks WHERE IdWebhook = @id AND {FiltroEmpresa}",
            new { id, empOrigen });
    }

    private static string? DescifrarSecreto(string? s) => string.IsNullOrEmpty(s) ? s : CrmCrypto.Descifrar(s);

    public async Task<int> GuardarAsync(WebhookDto d, string usuario, string? empOrigen = null,
        string? empresaSello = null)
    {
        using var c = _db.OpenConnection();
        var eventos = string.IsNullOrWhiteSpace(d.Eventos) ? "(todos)" : d.Eventos.Trim();
        // Secretos cifrados en reposo.
        var secreto = string.IsNullOrWhiteSpace(d.Secreto) ? null : CrmCrypto.Cifrar(d.Secreto.Trim());
        var sello = string.IsNullOrWhiteSpace(empresaSello) ? null : empresaSello.Trim();

        return d.IdWebhook > 0
            ? (await c.ExecuteAsync(
                "CRM_WebhookActualizar",
                new { d.Nombre, d.Url, ev = eventos, Secreto = secreto, d.Activo, d.IdWebhook,
                      sello, empOrigen }, commandType: CommandType.StoredProcedure)) > 0 ? d.IdWebhook : 0
            : await c.ExecuteScalarAsync<int>(
                "CRM_WebhookCrear",
                new { d.Nombre, d.Url, ev = eventos, Secreto = secreto, d.Activo, usuario, sello },
                commandType: CommandType.StoredProcedure);
    }

    public async Task<bool> EliminarAsync(int id, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        return (await c.ExecuteAsync(
            $"DELETE FROM CRM_Webhooks WHERE IdWebhook = @id AND {FiltroEmpresa}",
            new { id, empOrigen })) > 0;
    }

    // ── Encolado del evento ───
    // =========================================================
    private static int? LeerId(Dictionary<string, object?>? d, string k)
    {
        if (d == null || !d.TryGetValue(k, out var v) || v == null) return null;
        // JsonElement values go through ToString so JSON numbers and numeric strings both parse.
        // For example, 42 gives 42, "0" gives null, and "abc" throws FormatException, which is
        // caught and gives null.
        try { object valor = v is JsonElement j ? j.ToString() : v; int x = Convert.ToInt32(valor, CultureInfo.InvariantCulture); return x > 0 ? x : null; }
        catch { return null; }
    }

    /// <summary>
    /// Resolves the event's prospect in this order: idProspecto; then id when entidad is
    /// "prospecto"; then a ticket, task or activity id, each taken from its own key or from id with
    /// the matching entidad, tried in that order. For {entidad:"tarea", id:7}, it reads ProspectoId
    /// of CRM_Tareas row 7 and then returns that prospect's trimmed EmpresaOrigen, or null if it is
    /// blank.
    /// </summary>
    private async Task<string?> EmpresaDelEventoAsync(System.Data.IDbConnection c, Dictionary<string, object?>? ctx)
    {
        int? idProspecto = LeerId(ctx, "idProspecto");
        string tipo = (ctx != null && ctx.TryGetValue("entidad", out var v) ? v?.ToString() : null) ?? "";
        int? idGenerico = LeerId(ctx, "id");
        if (idProspecto == null && tipo.Equals("prospecto", StringComparison.OrdinalIgnoreCase)) idProspecto = idGenerico;
        if (idProspecto == null)
        {
            int? idTicket = LeerId(ctx, "idTicket") ?? (tipo.Equals("ticket", StringComparison.OrdinalIgnoreCase) ? idGenerico : null);
            int? idTarea = LeerId(ctx, "idTarea") ?? (tipo.Equals("tarea", StringComparison.OrdinalIgnoreCase) ? idGenerico : null);
            int? idActividad = LeerId(ctx, "idActividad") ?? (tipo.Equals("actividad", StringComparison.OrdinalIgnoreCase) ? idGenerico : null);
            if (idTicket != null)
                idProspecto = await _soporte.ProspectoDeTicketAsync(idTicket.Value);
            else if (idTarea != null)
                idProspecto = await c.ExecuteScalarAsync<int?>("SELECT ProspectoId FROM CRM_Tareas WHERE Id = @id", new { id = idTarea });
            else if (idActividad != null)
                idProspecto = await c.ExecuteScalarAsync<int?>("SELECT ProspectoId FROM CRM_Actividades WHERE Id = @id", new { id = idActividad });
        }
        if (idProspecto == null || idProspecto <= 0) return null;
        var empresa = await c.ExecuteScalarAsync<string?>("SELECT EmpresaOrigen FROM CRM_Prospectos WHERE Id = @id", new { id = idProspecto.Value });
        return string.IsNullOrWhiteSpace(empresa) ? null : empresa.Trim();
    }
    public async Task EncolarEventoAsync(string evento, Dictionary<string, object?>? contexto)
    {
        // Captura la EmpresaOrigen (grupo/licencia en curso) del contexto HTTP.
        string? empOrigen = null;
        // The company is read before the event name is checked, and any failure just leaves it
        // null.
        try
        {
            var actual = _ctx?.HttpContext?.Items["EmpresaOrigen"]?.ToString();
            empOrigen = string.IsNullOrWhiteSpace(actual) ? null : actual.Trim();
        }
        catch { /* sin contexto HTTP */ }

        if (string.IsNullOrWhiteSpace(evento)) return;
        try
        {
            using var c = _db.OpenConnection();
            var filas = (await c.QueryAsync<(int IdWebhook, string Eventos, string EmpresaOrigen)>(
                @"SELECT IdWebhook, Eventos, ISNULL(EmpresaOrigen,'') AS EmpresaOrigen
                  FROM CRM_Webhooks WHERE Activo = 1")).ToList();
            var haCandidatos = filas.Where(w => w.Eventos == "(todos)"
                || w.Eventos.Split(',').Select(e => e.Trim()).Contains(evento, StringComparer.OrdinalIgnoreCase)).ToList();
            if (haCandidatos.Count > 0)
            {
                string? empEvento;
                // The entity's own company takes priority; the HTTP request's company is only the
                // fallback.
                try { empEvento = await EmpresaDelEventoAsync(c, contexto); }
                catch { empEvento = null; }
                if (empEvento == null) empEvento = empOrigen;
                bool unaEmpresa = false;
                try { unaEmpresa = _registry != null && _registry.GetAll().Count <= 1; }
                catch { unaEmpresa = false; }
                haCandidatos = haCandidatos.Where(w =>
                {
                    // Webhooks without a company fire only when the registry holds at most one
                    // entry. Webhooks with a company need a resolved company that is equal,
                    // ignoring case.
                    if (string.IsNullOrWhiteSpace(w.EmpresaOrigen))
                        return unaEmpresa;
                    return empEvento != null
                        && w.EmpresaOrigen.Trim().Equals(empEvento, StringComparison.OrdinalIgnoreCase);
                }).ToList();
            }
            var candidatos = haCandidatos;
            if (candidatos.Count == 0) return;
            // One payload is serialized once and shared by every queued row, each starting at zero
            // attempts.
            var payload = JsonSerializer.Serialize(new
            {
                evento,
                fecha = DateTime.UtcNow.ToString("o"),
                datos = contexto
            });
            foreach (var w in candidatos)
                await c.ExecuteAsync(
                    "INSERT INTO CRM_WebhooksEnvios (IdWebhook, Evento, NumIntentos, Payload) VALUES(@id, @ev, 0, @p)",
                    new { id = w.IdWebhook, ev = evento, p = payload });
        }
        catch { /* el envío no puede tumbar nada */ }
    }
    // =========================================================
    // Probar (disparo de prueba real, síncrono para mostrar el resultado)
    public async Task<(bool ok, int status, string? mensaje)> ProbarAsync(int idWebhook, string? empOrigen = null)
    {
        // GetAsync applies the company filter first, so the unfiltered secret query below only
        // runs for a webhook the caller may see.
        var w = await GetAsync(idWebhook, empOrigen);
        if (w == null) return (false, 0, "Webhook no encontrado.");
        using var c = _db.OpenConnection();
        // Los secretos están cifrados en reposo: se descifran antes de firmar.
        var secreto = DescifrarSecreto(await c.ExecuteScalarAsync<string?>("SELECT Secreto FROM CRM_Webhooks WHERE IdWebhook = @id", new { id = idWebhook }));
        var payload = JsonSerializer.Serialize(new { evento = "prueba", fecha = DateTime.UtcNow.ToString("o"), datos = new { mensaje = "Disparo de prueba" } });
        return await EnviarAsync(w.Url, secreto, "prueba", payload);
    }

    /// <summary>POST firmado (HMAC-SHA256). No lanza: devuelve el resultado.</summary>
    public async Task<(bool ok, int status, string? mensaje)> EnviarAsync(string url, string? secreto, string evento, string payload)
    {
        // Guardia SSRF (defensa en profundidad).
        if (!Uri.TryCreate(url, UriKind.Absolute, out var u)
            || !string.Equals(u.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)
            || (!u.IsDefaultPort && u.Port != 443))
            return (false, 0, "URL no permitida (solo HTTPS, puerto 443).");
        try
        {
            var http = _http.CreateClient(nameof(WebhooksService));
            // The 10-second timeout is set on each client created here; when it expires, the
            // TaskCanceledException handler below reports it.
            http.Timeout = TimeSpan.FromSeconds(10);
            using var req = new HttpRequestMessage(HttpMethod.Post, url)
            {
                Content = new StringContent(payload, Encoding.UTF8, "application/json")
            };
            req.Headers.TryAddWithoutValidation("X-Crm-Evento", evento);
            if (!string.IsNullOrWhiteSpace(secreto))
                req.Headers.TryAddWithoutValidation("X-Crm-Firma", "sha256=" + FirmarHmac(payload, secreto));
            using var resp = await http.SendAsync(req);
            int status = (int)resp.StatusCode;
            // A non-2xx response gives its code in the message, for example "HTTP 500".
            return (resp.IsSuccessStatusCode, status, resp.IsSuccessStatusCode ? null : "HTTP " + status);
        }
        catch (Exception ex) when (EsSinConexion(ex)) { return (false, 0, "Sin conexión con el destino."); }
        catch (TaskCanceledException) { return (false, 0, "Tiempo de espera agotado."); }
        catch (Exception) { return (false, 0, "Error al enviar."); }
    }

    /// <summary>
    /// Walks the whole InnerException chain, because the resolution error usually sits inside an
    /// HttpRequestException. The text match is case-sensitive.
    /// </summary>
    private static bool EsSinConexion(Exception ex)
    {
        for (Exception? e = ex; e != null; e = e.InnerException)
        {
            if (!string.IsNullOrEmpty(e.Message) && e.Message.Contains("name resolution")) return true;
        }
        return false;
    }

    private static string FirmarHmac(string payload, string secreto)
    {
        using var h = new HMACSHA256(Encoding.UTF8.GetBytes(secreto));
        // Gives 64 lowercase hex characters, keyed by the UTF-8 bytes of the secret.
        return Convert.ToHexString(h.ComputeHash(Encoding.UTF8.GetBytes(payload))).ToLowerInvariant();
    }

    // ── Despacho ──────────
    public async Task<IReadOnlyList<WebhookEnvio>> TomarLotePendienteAsync(int n)
    {
        using var c = _db.OpenConnection();
        // Only rows in state 0 whose next attempt is unset or due are taken, oldest IdEnvio first,
        // up to n.
        var ids = (await c.QueryAsync<long>(
            @"SELECT TOP (@n) IdEnvio FROM CRM_WebhooksEnvios WHERE Estado = 0 AND (ProximoIntento IS NULL OR ProximoIntento <= GETDATE())
              ORDER BY IdEnvio", new { n })).ToList();
        // Returning early also avoids running the IN query with an empty list.
        if (ids.Count == 0) return Array.Empty<WebhookEnvio>();
        // Dapper expands @ids into an IN list. This query has no ORDER BY, so the batch order may
        // differ from the order of the ids.
        var lote = (await c.QueryAsync<WebhookEnvio>(
            $"SELECT e.IdEnvio, e.IdWebhook, e.Evento, e.Payload, e.NumIntentos, w.Url, w.Secreto FROM CRM_WebhooksEnvios e JOIN CRM_Webhooks w ON w.IdWebhook = e.IdWebhook WHERE e.IdEnvio IN @ids",
            new { ids })).ToList();
        foreach (var item in lote)
            item.Secreto = DescifrarSecreto(item.Secreto);
        return lote;
    }

    public async Task<int> RecuperarWebhooksAtascadosAsync(TimeSpan stuckUmbral)
    {
        using var c = _db.OpenConnection();
        // The threshold is truncated to whole minutes, so 90 seconds becomes 1.
        return await c.ExecuteAsync("CRM_WebhookEnvios_RecuperarAtascados",
            new { min = (int)stuckUmbral.TotalMinutes }, commandType: CommandType.StoredProcedure);
    }

    public async Task MarcarEnviadoAsync(long idEnvio)
    {
        using var c = _db.OpenConnection();
        await c.ExecuteAsync("CRM_WebhookEnvios_MarcarEnviado",
            new { id = idEnvio }, commandType: CommandType.StoredProcedure);
    }

    public async Task MarcarFalloAsync(long idEnvio, int intentos, DateTime proxima, string? error, bool definitivo)
    {
        using var c = _db.OpenConnection();
        // A final failure is stored as state "3" with no next attempt; otherwise it is state "2"
        // with proxima. The error text is cut to 1000 characters, and null stays null.
        await c.ExecuteAsync("CRM_WebhookEnvios_MarcarFallo",
            new { estado = definitivo ? "3" : "2",
                  intentos,
                  prox = definitivo ? (DateTime?)null : proxima,
                  err = (error ?? "").Length > 1000 ? error![..1000] : error,
                  id = idEnvio }, commandType: CommandType.StoredProcedure);
    }

    /// <summary>Backoff: 1m, 5m, 15m, 1h, 6h → "falló definitivo" en el 6º intento.</summary>
    public static (bool falloDef, DateTime proxima) CalcularReintento(int nuevosIntentos)
    {
        // Example: attempt 3 waits esperas[2], 15 minutes. Attempt 5 waits 6 hours. Attempt 6
        // reaches MaxIntentos and returns the current time with the final flag.
        bool def = nuevosIntentos >= MaxIntentos;
        var esperas = new[] { TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(15), TimeSpan.FromHours(1), TimeSpan.FromHours(6) };
        // Uses local time, which TomarLotePendienteAsync compares against GETDATE().
        return (def, DateTime.Now.Add(def ? TimeSpan.Zero : esperas[Math.Min(nuevosIntentos - 1, esperas.Length - 1)]));
    }
}
