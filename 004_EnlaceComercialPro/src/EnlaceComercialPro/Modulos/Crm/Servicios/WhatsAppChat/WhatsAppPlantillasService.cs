/*
 * Lists the stored WhatsApp templates from the database and refreshes them from the Graph API
 * message_templates endpoint. SincronizarAsync lets only one run proceed at a time in the process
 * through a static semaphore. SincronizarCoreAsync then checks the configuration, pages through
 * Graph collecting rows, and upserts them in one transaction keyed by name and language. Rows not
 * touched by the run are deleted only when every page was read. Timeouts, network errors, bad JSON
 * and HTTP error statuses come back as a (false, 0, message) tuple with a user-facing Spanish
 * message rather than as exceptions.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Services.Crm;
using System.Text.Json;
using System.Text.RegularExpressions;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;

/// <summary>
/// Catálogo de plantillas de WhatsApp Business, sincronizado con la Graph API.
/// </summary>
public class WhatsAppPlantillasService : IWhatsAppPlantillasService
{
    private const string VersionGraph = "v22.0";
    private const int FilasPorPagina = 20;

    // El semáforo es estático: quien pida una sincronización mientras haya otra en marcha
    // recibe un mensaje, no otra llamada a Graph.
    private static readonly SemaphoreSlim Candado = new(1, 1);

    private readonly ICrmDbContext _db;
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    private readonly IHttpClientFactory _http;
    private readonly ILogger<WhatsAppPlantillasService> _log;

    public WhatsAppPlantillasService(ICrmDbContext db, Microsoft.Extensions.Configuration.IConfiguration config,
        IHttpClientFactory http, ILogger<WhatsAppPlantillasService> log)
    {
        _db = db;
        _config = config;
        _http = http;
        _log = log;
    }

    /// <summary>
    /// Returns every stored template, or only those with estado exactly 'APPROVED'. The flag is
    /// passed as 1 or 0 so the SQL can compare it with 0. Underscored columns are aliased to
    /// property names so Dapper can map them.
    /// </summary>
    public async Task<IEnumerable<WaPlantilla>> ListarAsync(bool soloAprobadas)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<WaPlantilla>(
            "SELECT nombre,idioma,estado,categoria,cuerpo,num_parametros AS NumParametros,"
            + "motivo,sync_utc AS SyncUtc FROM whatsapp_chat.plantillas "
            + "WHERE (@soloAprobadas = 0 OR estado = 'APPROVED') ORDER BY estado, nombre, idioma;",
            new { soloAprobadas = soloAprobadas ? 1 : 0 });
    }

    public async Task<(bool ok, int n, string? error)> SincronizarAsync()
    {
        // WaitAsync(0) never waits: it takes the semaphore if it is free and otherwise returns
        // false at once.
        if (!await Candado.WaitAsync(0))
            return (false, 0, "Ya hay una sincronización de plantillas en curso. Inténtalo de nuevo en unos segundos.");
        try
        {
            return await SincronizarCoreAsync();
        }
        finally
        {
            // Sits in finally so an exception escaping the core cannot leave the semaphore held
            // and block every later sync; it is only reached after a successful acquire.
            Candado.Release();
        }
    }

    private async Task<(bool ok, int n, string? error)> SincronizarCoreAsync()
    {
        // The account id is trimmed and must be all digits, since it is interpolated into the URL
        // path; the token is used untrimmed.
        var waba = (_config["WHATSAPP_BA_ID"] ?? "").Trim();
        var token = _config["META_PLANTILLAS_TOKEN"];
        if (waba.Length == 0)
            return (false, 0, "Falta configurar el identificador de la cuenta de WhatsApp Business.");
        if (!Regex.IsMatch(waba, @"^\d+$"))
            return (false, 0, "El identificador de la cuenta de WhatsApp Business debe ser numérico.");
        if (string.IsNullOrEmpty(token))
            return (false, 0, "Falta configurar el token de acceso a las plantillas de Meta.");

        var filas = new List<WaPlantilla>();
        // Holds cs_reason values keyed by "name|language", matched case-insensitively, until the
        // upsert loop looks them up with the same key shape.
        var estadosLocales = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        // Requests up to 100 templates per page, so with the 20-page cap a single run reads at
        // most 2000.
        var url = $"https://graph.facebook.com/{VersionGraph}/{waba}/message_templates"
            + "?fields=name,language,status,category,rejected_reason,components,cs_reason&limit=100";

        try
        {
            var cliente = _http.CreateClient();
            // Applies to each request; when it expires, TaskCanceledException is caught below.
            cliente.Timeout = TimeSpan.FromSeconds(30);

            // Stops after 20 pages or when no acceptable next link was found; a url still non-null
            // afterwards means the cap was hit.
            for (var pag = 0; pag < 20 && url != null; pag++)
            {
                using var req = new HttpRequestMessage(HttpMethod.Get, url);
                req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token);

                using var res = await cliente.SendAsync(req);
                // The body is read before the status check so an error response can be parsed by
                // MensajeError.
                var body = await res.Content.ReadAsStringAsync();
                if (!res.IsSuccessStatusCode)
                {
                    _log.LogWarning("Graph API {Codigo}: {Cuerpo}", (int)res.StatusCode, Recorta(body, 200));
                    return (false, 0, MensajeError((int)res.StatusCode, body));
                }

                using var doc = JsonDocument.Parse(body);
                var raiz = doc.RootElement;
                if (raiz.TryGetProperty("data", out var datos) && datos.ValueKind == JsonValueKind.Array)
                    foreach (var pl in datos.EnumerateArray())
                    {
                        var nombre = Texto(pl, "name");
                        var idioma = Texto(pl, "language");
                        // Entries without a name or language are skipped because that pair is the
                        // table key.
                        if (nombre.Length == 0 || idioma.Length == 0) continue;
                        var cuerpo = CuerpoBody(pl);
                        // Fields are cut to fixed lengths, and Estado and Categoria are
                        // upper-cased, so "approved" is stored as "APPROVED" and matches the
                        // ListarAsync filter; Cuerpo is kept whole.
                        filas.Add(new WaPlantilla
                        {
                            Nombre = Recorta(nombre, 128),
                            Idioma = Recorta(idioma, 20),
                            Estado = Recorta(Texto(pl, "status").ToUpperInvariant(), 30),
                            Categoria = Recorta(Texto(pl, "category").ToUpperInvariant(), 30),
                            Cuerpo = cuerpo,
                            NumParametros = NumParametros(cuerpo),
                            Motivo = Recorta(MotivoRechazo(pl), 60),
                        });
                        var est = Texto(pl, "cs_reason");
                        // A later entry with the same key overwrites an earlier one.
                        if (est.Length > 0) estadosLocales[nombre + "|" + idioma] = Recorta(est, 120);
                    }

                // Reset first, so a page without a valid https graph.facebook.com next link ends
                // the loop.
                url = null;
                // Solo se sigue paging.next si apunta por https a graph.facebook.com.
                if (raiz.TryGetProperty("paging", out var paginacion)
                    && paginacion.TryGetProperty("next", out var sig)
                    && sig.ValueKind == JsonValueKind.String
                    && Uri.TryCreate(sig.GetString(), UriKind.Absolute, out var uriSig)
                    && uriSig.Scheme == Uri.UriSchemeHttps
                    && string.Equals(uriSig.Host, "graph.facebook.com", StringComparison.OrdinalIgnoreCase))
                    url = uriSig.ToString();
            }
        }
        catch (TaskCanceledException)
        {
            return (false, 0, "Meta no respondió a tiempo. Inténtalo de nuevo más tarde.");
        }
        catch (HttpRequestException ex)
        {
            _log.LogError(ex, "Error de red al consultar las plantillas en Graph API");
            return (false, 0, "No se pudo conectar con Meta. Revisa la conexión del servidor.");
        }
        catch (JsonException ex)
        {
            // Raised by JsonDocument.Parse when a successful response is not valid JSON.
            _log.LogError(ex, "Respuesta no válida de Graph API al listar plantillas");
            return (false, 0, "Meta devolvió una respuesta no válida.");
        }

        var completa = url == null;   // false si se cortó por el tope de páginas
        // An empty listing returns before the database is opened, so it never triggers the delete
        // below.
        if (filas.Count == 0) return (false, 0, "Meta no devolvió ninguna plantilla.");

        using var cn = _db.OpenConnection();
        using var tx = cn.BeginTransaction();
        // One timestamp is shared by every upserted row, so the delete removes exactly the rows
        // this run did not see.
        var ahoraUtc = DateTime.UtcNow;
        foreach (WaPlantilla p in filas)
        {
            // csr is null when no cs_reason was captured, and that null is written on both insert
            // and update.
            estadosLocales.TryGetValue(p.Nombre + "|" + p.Idioma, out var csr);
            await cn.ExecuteAsync(
                "INSERT INTO whatsapp_chat.plantillas "
                + "(nombre,idioma,estado,categoria,cuerpo,num_parametros,motivo,cs_reason,sync_utc) "
                + "VALUES (@n,@i,@e,@cat,@cu,@np,@mo,@mid,@sync) "
                + "ON CONFLICT (nombre,idioma) DO UPDATE SET estado=excluded.estado, "
                + "categoria=excluded.categoria, cuerpo=excluded.cuerpo, num_parametros=excluded.num_parametros, "
                + "motivo=excluded.motivo, cs_reason=excluded.cs_reason, sync_utc=excluded.sync_utc;",
                new
                {
                    n = p.Nombre,
                    i = p.Idioma,
                    e = p.Estado,
                    cat = p.Categoria,
                    cu = p.Cuerpo,
                    np = p.NumParametros,
                    mid = csr,
                    mo = p.Motivo,
                    sync = ahoraUtc
                },
                transaction: tx);
        }
        // DELETE sólo con un dataset completo de Graph: si se paró por el tope de páginas,
        // la limpieza borraría las plantillas aún no listadas.
        if (completa)
            await cn.ExecuteAsync("DELETE FROM whatsapp_chat.plantillas WHERE sync_utc < @sync;",
                new { sync = ahoraUtc }, transaction: tx);
        // Nothing from this run is committed before this point.
        tx.Commit();
        if (!completa)
        {
            _log.LogInformation("Plantillas WhatsApp: {N} sincronizadas; se alcanzó el tope de {Paginas} páginas.",
                filas.Count, 20);
            // A partial sync reports ok = true but still fills the message slot, so callers cannot
            // treat a non-null message alone as failure.
            return (true, filas.Count, "Se sincronizaron " + filas.Count
                + " plantillas, pero se alcanzó el tope de páginas: puede haber más en Meta.");
        }
        return (true, filas.Count, null);
    }

    /// <summary>
    /// Gives "" for a missing or non-string property, so callers only need a length check.
    /// </summary>
    private static string Texto(JsonElement e, string k) =>
        e.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : "";

    /// <summary>
    /// Null passes through as null; otherwise the string is cut to its first max characters, e.g.
    /// ("abcdef", 4) gives "abcd".
    /// </summary>
    private static string Recorta(string? s, int max) => s == null || s.Length <= max ? s! : s[..max];

    /// <summary>
    /// Returns the text of the first component whose type is BODY in any case, or "" if there is
    /// none.
    /// </summary>
    private static string CuerpoBody(JsonElement t)
    {
        if (t.TryGetProperty("components", out var comps) && comps.ValueKind == JsonValueKind.Array)
            foreach (var c in comps.EnumerateArray())
                if (Texto(c, "type").Equals("BODY", StringComparison.OrdinalIgnoreCase))
                    return Texto(c, "text");
        return "";
    }

    private static string MotivoRechazo(JsonElement t)
    {
        var m = Texto(t, "rejected_reason");
        // The literal "NONE" is stored as an empty reason.
        return m.Equals("NONE", StringComparison.OrdinalIgnoreCase) ? "" : m;
    }

    /// <summary>
    /// Returns the highest placeholder number, not a count: "Hola {{1}}, pedido {{3}}" gives 3,
    /// "{{1}} {{1}}" gives 1, and no placeholders gives 0.
    /// </summary>
    private static int NumParametros(string cuerpo)
    {
        var n = 0;
        foreach (Match m in Regex.Matches(cuerpo ?? "", @"\{\{(\d+)\}\}"))
            if (int.TryParse(m.Groups[1].Value, out var v) && v > n) n = v;
        return n;
    }

    /// <summary>
    /// Takes error.code from the body when it parses; parse failures are swallowed, leaving code 0
    /// so only the HTTP status decides. Checks run in the order token, permission, rate limit,
    /// generic. For example, HTTP 400 with code 190 gives the token message, and a non-JSON HTTP
    /// 500 gives "Error de Graph API (HTTP 500).".
    /// </summary>
    private static string MensajeError(int http, string body)
    {
        var code = 0;
        try
        {
            using var d = JsonDocument.Parse(body);
            if (d.RootElement.TryGetProperty("error", out var e) && e.TryGetProperty("code", out var c) && c.TryGetInt32(out var n))
                code = n;
        }
        catch { }
        if (code == 190 || http == 401) return "El token de Meta no es válido o ha caducado.";
        if (code == 100 || code == 33 || code == 200 || http == 403 || http == 404)
            return "El token no tiene permiso sobre la cuenta de WhatsApp Business o el identificador no es correcto.";
        if (code == 4 || code == 17 || code == 613 || http == 429)
            return "Meta está limitando las llamadas. Espera unos minutos y vuelve a intentarlo.";
        return "Error de Graph API (HTTP " + http + ").";
    }
}
