/*
 * Builds checkout preferences and reads payments from the payment provider's REST API, using
 * HttpClient instances that send the access token as a Bearer header. The constructor resolves the
 * token once, from configuration or else from a JSON file, and every request made through Http()
 * carries it. CrearPreferenciaAsync posts a JSON body built from dictionaries and returns the
 * preference id and checkout link, and it throws if the provider rejects the request.
 * ObtenerPagoAsync and BuscarPagosPorReferenciaAsync fetch payment JSON and pass each payment
 * object through MapearPago, which fills an MpPago and uses defaults for missing fields.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using SynoBex.Modulos.Finanzas.Servicios.MercadoPago;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

/// <summary>
/// Cliente Mercado Pago nativo (Preferences, Payments y Search) sobre HttpClient directo.
/// El Access Token se toma de la configuración o, en su defecto, del archivo JSON
/// de secretos en secreto.access_token.
/// </summary>
public class MercadoPagoClient : IMercadoPagoClient
{
    private const string Base = "https://api.mercadopago.com";
    private readonly IHttpClientFactory _httpFactory;
    private readonly ILogger<MercadoPagoClient> _logger;
    /// <summary>
    /// Set only in the constructor, and empty when neither source yields a value, which makes
    /// Configurado false.
    /// </summary>
    private readonly string _token;

    public MercadoPagoClient(IConfiguration config, IHttpClientFactory httpFactory, ILogger<MercadoPagoClient> log)
    {
        _httpFactory = httpFactory;
        _logger = log;
        // A missing configuration value becomes an empty string, and whitespace is trimmed before
        // the emptiness check below.
        _token = (config[Crypto.Kv(18702)] ?? "").Trim();
        // Fallback al archivo JSON de secretos (junto a la aplicación o en el directorio actual).
        if (string.IsNullOrWhiteSpace(_token))
        {
            try
            {
                string ruta = Path.Combine(AppContext.BaseDirectory, Crypto.Kv(24866));
                // The executable's folder is tried first, and the working directory is used only
                // when no file with that name exists there.
                if (!File.Exists(ruta)) ruta = Path.Combine(Directory.GetCurrentDirectory(), Crypto.Kv(24866));
                if (File.Exists(ruta))
                {
                    using var doc = JsonDocument.Parse(File.ReadAllText(ruta));
                    // A missing secreto or access_token property throws, is caught below, and
                    // leaves the token empty; a JSON null yields an empty string.
                    _token = doc.RootElement.GetProperty("secreto").GetProperty("access_token").GetString() ?? "";
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo resolver el token de Mercado Pago por JIT Secrets");
            }
        }
    }

    public bool Configurado => !string.IsNullOrWhiteSpace(_token);

    /// <summary>
    /// Each call gets a new client from the factory with a 25-second timeout and the Bearer header
    /// already set, and callers dispose it with using.
    /// </summary>
    private HttpClient Http()
    {
        var http = _httpFactory.CreateClient();
        http.Timeout = TimeSpan.FromSeconds(25);
        http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token);
        return http;
    }

    /// <summary>
    /// Crea la preferencia de cobro con un item en ARS y auto_return al detectar
    /// el pago aprobado. external_reference estampa el token de reintegro.
    /// La preferencia expira en 30 días.
    /// </summary>
    public async Task<MpPreferencia> CrearPreferenciaAsync(string titulo, decimal monto, string moneda,
        string externalReference, string notificationUrl, string backUrl)
    {
        // Dictionaries keep the keys exactly as written, because the Web serializer options rename
        // properties to camelCase but leave dictionary keys alone. Quantity is fixed at 1, so
        // monto is the whole charge, and a blank moneda falls back to ARS. Because UtcNow has a
        // zero offset, zzz renders +00:00, so the expiry has the shape
        // yyyy-MM-ddTHH:mm:ss.000+00:00, thirty days ahead.
        var body = new Dictionary<string, object>
        {
            ["items"] = new[]
            {
                new Dictionary<string, object>
                {
                    ["title"] = titulo,
                    ["quantity"] = 1,
                    ["currency_id"] = string.IsNullOrWhiteSpace(moneda) ? "ARS" : moneda,
                    ["unit_price"] = monto
                }
            },
            ["external_reference"] = externalReference,
            ["expires"] = true,
            ["expiration_date_to"] = DateTimeOffset.UtcNow.AddDays(30).ToString("yyyy-MM-ddTHH:mm:ss.000zzz", System.Globalization.CultureInfo.InvariantCulture)
        };
        // The optional fields are added only when they are not blank.
        if (!string.IsNullOrWhiteSpace(notificationUrl)) body["notification_url"] = notificationUrl;
        if (!string.IsNullOrWhiteSpace(backUrl))
        {
            body["back_urls"] = new Dictionary<string, string>
            {
                ["success"] = backUrl,
                ["failure"] = backUrl,
                ["pending"] = backUrl,
            };
            // auto_return is sent only together with back_urls, and all three outcomes return to
            // the same URL.
            body["auto_return"] = "approved";
        }

        using var http = Http();
        using var resp = await http.PostAsync(Base + "/checkout/preferences",
            new StringContent(JsonSerializer.Serialize(body, _jsonOpts), Encoding.UTF8, "application/json"));
        // The body is read before the status check so that a rejection can be logged with the
        // provider's response text.
        string raw = await resp.Content.ReadAsStringAsync();
        if (!resp.IsSuccessStatusCode)
        {
            _logger.LogWarning("Mercado Pago preferences {Status}: {Body}", (int)resp.StatusCode, raw);
            throw new InvalidOperationException($"Mercado Pago rechazó la preferencia ({(int)resp.StatusCode}).");
        }
        // A success response without id or init_point throws here.
        using var d = JsonDocument.Parse(raw);
        return new MpPreferencia
        {
            Id = d.RootElement.GetProperty("id").GetString() ?? "",
            InitPoint = d.RootElement.GetProperty("init_point").GetString() ?? ""
        };
    }

    /// <summary>Obtiene un pago completo por id (usado al notificar por webhook).</summary>
    public async Task<MpPago?> ObtenerPagoAsync(long paymentId)
    {
        using var http = Http();
        using var resp = await http.GetAsync(Base + $"/v1/payments/{paymentId}");
        // Any non-success status, not found included, returns null; network errors, timeouts and
        // malformed JSON still throw.
        if (!resp.IsSuccessStatusCode) return null;
        string raw = await resp.Content.ReadAsStringAsync();
        using var d = JsonDocument.Parse(raw);
        return MapearPago(d.RootElement);
    }

    /// <summary>
    /// Consulta alternativa: pagos asociados a una referencia externa (token de reintegro).
    /// Cubre el escenario donde el webhook pudo haber fallado.
    /// </summary>
    public async Task<List<MpPago>> BuscarPagosPorReferenciaAsync(string externalReference)
    {
        var resultados = new List<MpPago>();
        using var http = Http();
        // The reference is URL-escaped, so characters such as & or spaces cannot break the query
        // string.
        using var resp = await http.GetAsync(Base + "/v1/payments/search?external_reference=" + Uri.EscapeDataString(externalReference) + Crypto.Kv(24878));
        // An error status returns the same empty list as a search with no matches, and so does a
        // body without results.
        if (!resp.IsSuccessStatusCode) return resultados;
        string raw = await resp.Content.ReadAsStringAsync();
        using var d = JsonDocument.Parse(raw);
        if (d.RootElement.TryGetProperty("results", out var arr))
            foreach (var el in arr.EnumerateArray())
                resultados.Add(MapearPago(el));
        return resultados;
    }

    /// <summary>
    /// Missing fields keep their defaults: id 0, empty strings, zero amounts and a null approval
    /// date. Amounts are read only when they are JSON numbers, so a string amount is ignored rather
    /// than throwing, but a present id must be numeric.
    /// </summary>
    private static MpPago MapearPago(JsonElement el)
    {
        var p = new MpPago
        {
            Id = el.TryGetProperty("id", out var id) ? id.GetInt64() : 0,
            Status = Str(el, "status"),
            StatusDetail = Str(el, "status_detail"),
            ExternalReference = Str(el, "external_reference"),
            PaymentMethodId = Str(el, "payment_method_id"),
            PaymentTypeId = Str(el, "payment_type_id"),
            CurrencyId = Str(el, "currency_id"),
        };
        if (el.TryGetProperty("transaction_amount", out var amt) && amt.ValueKind == JsonValueKind.Number)
            p.TransactionAmount = amt.GetDecimal();
        if (el.TryGetProperty("transaction_amount_refunded", out var refAmt) && refAmt.ValueKind == JsonValueKind.Number)
            p.TransactionAmountRefunded = refAmt.GetDecimal();
        // Parsed with DateTime.TryParse under the current culture, and an unparseable string
        // leaves DateApproved null.
        if (el.TryGetProperty("date_approved", out var da) && da.ValueKind == JsonValueKind.String &&
            DateTime.TryParse(da.GetString(), out var dt)) p.DateApproved = dt;
        return p;
    }

    /// <summary>
    /// Returns an empty string when the property is absent, null, or not a JSON string, for example
    /// a number.
    /// </summary>
    private static string Str(JsonElement el, string prop)
        => el.TryGetProperty(prop, out var v) && v.ValueKind == JsonValueKind.String ? (v.GetString() ?? "") : "";

    /// <summary>
    /// Web defaults give camelCase property naming, and here they serialize only the preference
    /// body.
    /// </summary>
    private static readonly JsonSerializerOptions _jsonOpts = new(JsonSerializerDefaults.Web);
}

/// <summary>
/// Result of CrearPreferenciaAsync: the preference id and the init_point checkout URL for the
/// payer.
/// </summary>
public class MpPreferencia
{
    public string Id { get; set; } = "";
    public string InitPoint { get; set; } = "";
}

/// <summary>
/// Flattened payment built by MapearPago, in which amounts stay 0 and strings stay empty when the
/// response omits them.
/// </summary>
public class MpPago
{
    public long Id { get; set; }
    public string Status { get; set; } = "";
    public string StatusDetail { get; set; } = "";
    public string ExternalReference { get; set; } = "";
    public decimal TransactionAmount { get; set; }
    public string PaymentMethodId { get; set; } = "";
    public string PaymentTypeId { get; set; } = "";
    public DateTime? DateApproved { get; set; }
    public string CurrencyId { get; set; } = "";
    public decimal TransactionAmountRefunded { get; set; }
}
