/*
 * Keeps integration credentials in one JSON settings file, reading them through IConfiguration for
 * display and editing the file directly for saves. Vista builds an anonymous object from
 * configuration and passes secrets through Enmascarar, so at most their last four characters show.
 * GuardarAsync and RotarIngestTokenAsync both take ConfiguracionJsonLock, load the whole file with
 * LeerRootAsync, get or create sections with Sec, change only the keys that carry a value, and
 * write the full document back through ArchivoJsonSeguro. After a save, ConfiguracionHotReload is
 * told that the file changed.
 */
using System.Text.Json.Nodes;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Lectura/escritura de credenciales de integración (IA, WhatsApp, Calendar, OAuth).
/// Fuente única de verdad para Configuracion, Asistente IA e integraciones.
/// </summary>
public static class CredencialesIntegracion
{
    /// <summary>
    /// Creates the config directory before handing out the path, so callers can write to it even on
    /// first run; CreateDirectory does nothing when the folder already exists.
    /// </summary>
    public static string RutaArchivo()
    {
        Directory.CreateDirectory(AppPaths.ConfigDirectory);
        return AppPaths.AppSettingsGoogleCalendar;
    }

    public static string Enmascarar(string? value)
    {
        if (string.IsNullOrEmpty(value)) return "";
        var s = value;
        // Values prefixed "enc:" are decrypted first, so the visible tail comes from the plain
        // secret and not the ciphertext; a failed decryption, or a result that still starts with
        // "enc:", yields only the mask.
        if (s.StartsWith("enc:", StringComparison.Ordinal))
        {
            try { s = SecretosTextoAes.Descifrar(value) ?? ""; }
            catch { s = ""; }
            if (s.Length == 0 || s.StartsWith("enc:", StringComparison.Ordinal))
                return "*****";
        }
        // Values of eight characters or fewer show only the mask; for example, "abcdefghij" (10
        // characters) gives "*****ghij", while an 8-character value gives "*****".
        if (s.Length <= 8) return "*****";
        return "*****" + s[^4..];
    }

    /// <summary>
    /// Missing keys become empty strings, with three exceptions: CalendarId falls back to
    /// "primary", the provider falls back to GroqSettings.DefaultProvider, and Sandbox is true when
    /// absent.
    /// </summary>
    public static object Vista(IConfiguration config) => new
    {
        whatsAppToken = Enmascarar(config["WhatsAppSettings:Token"]),
        whatsAppPhoneId = config["WhatsAppSettings:PhoneId"] ?? "",
        whatsAppWabaId = config["WhatsAppSettings:WabaId"] ?? "",
        whatsAppVerifyToken = SecretosTextoAes.Descifrar(config["WhatsAppSettings:VerifyToken"] ?? ""),
        whatsAppAppSecret = Enmascarar(config["WhatsAppSettings:AppSecret"]),
        groqApiKey = Enmascarar(config["GroqSettings:ApiKey"]),
        groqModel = GroqSettings.ResolverModelo(config["GroqSettings:Model"]),
        geminiApiKey = Enmascarar(config["GeminiSettings:ApiKey"]),
        geminiModel = GeminiSettings.ResolverModelo(config["GeminiSettings:Model"]),
        geminiSystemPrompt = config["GeminiSettings:ComportamientoDeSistemaPersonalizado"] ?? "",
        claudeApiKey = Enmascarar(config["ClaudeSettings:ApiKey"]),
        claudeModel = ClaudeSettings.ResolverModelo(config["ClaudeSettings:Model"]),
        googleEmail = config["GoogleCalendar:ClientEmail"] ?? "",
        googlePrivateKey = Enmascarar(config["GoogleCalendar:PrivateKey"]),
        googleProjectId = config["GoogleCalendar:ProjectId"] ?? "",
        googleCalendarId = config["GoogleCalendar:CalendarId"] ?? "primary",
        googleOAuthClientId = config["GoogleCalendarOAuth:ClientId"] ?? "",
        googleOAuthClientSecret = Enmascarar(config["GoogleCalendarOAuth:ClientSecret"]),
        aiProvider = config["AI:Provider"] ?? GroqSettings.DefaultProvider,
        facturamaUser = config["FacturamaSettings:User"] ?? "",
        facturamaPassword = Enmascarar(config["FacturamaSettings:Password"]),
        facturamaSandbox = config.GetValue<bool>("FacturamaSettings:Sandbox", true),
        facturamaEnabled = false,
        cuentaBancos = config["CuentasContables:Bancos"] ?? "",
        cuentaVentas = config["CuentasContables:Ventas"] ?? "",
        cuentaIva16 = config["CuentasContables:Iva16"] ?? "",
        cuentaIva8 = config["CuentasContables:Iva8"] ?? ""
    };

    private static async Task<JsonObject> LeerRootAsync(string path)
    {
        // A missing file counts as empty settings, so the first save creates the file from
        // scratch.
        if (!File.Exists(path)) return new JsonObject();
        var content = await File.ReadAllTextAsync(path);
        // A file holding JSON null also gives an empty object; malformed JSON or a non-object root
        // throws out to the caller.
        var parsed = JsonNode.Parse(content)?.AsObject();
        return parsed ?? new JsonObject();
    }

    private static JsonObject Sec(JsonObject root, string nombre)
    {
        // Adds the section when it is absent, so every section touched by GuardarAsync ends up in
        // the file, even if it stays empty.
        if (root[nombre] is null)
            root[nombre] = new JsonObject();
        return root[nombre]!.AsObject();
    }

    private static void SetIfValue(JsonObject s, string clave, string? valor)
    {
        // Null, empty or whitespace values leave the existing key untouched, which keeps a stored
        // secret when a form field is left blank; the value is stored as given, without trimming.
        if (!string.IsNullOrWhiteSpace(valor))
            s[clave] = valor;
    }

    /// <summary>Fusiona el request con el archivo existente (no borra secciones ausentes).</summary>
    public static async Task GuardarAsync(CredencialesRequest req)
    {
        // The lock covers read, merge and write; without it, two concurrent saves could each read
        // the old file, and the later write would drop the other's changes.
        using var _ = await ConfiguracionJsonLock.EnterAsync();

        var path = AppPaths.AppSettingsGoogleCalendar;
        var root = await LeerRootAsync(path);

        var wa = Sec(root, "WhatsAppSettings");
        // Token, WabaId and AppSecret are trimmed before storing, unlike the fields saved through
        // SetIfValue.
        if (!string.IsNullOrWhiteSpace(req.WhatsAppToken))
            wa["Token"] = req.WhatsAppToken.Trim();
        SetIfValue(wa, "PhoneId", req.WhatsAppPhoneId);
        if (!string.IsNullOrWhiteSpace(req.WhatsAppWabaId))
            wa["WabaId"] = req.WhatsAppWabaId.Trim();
        SetIfValue(wa, "VerifyToken", req.WhatsAppVerifyToken);
        if (!string.IsNullOrWhiteSpace(req.WhatsAppAppSecret))
            wa["AppSecret"] = req.WhatsAppAppSecret.Trim();

        var groq = Sec(root, "GroqSettings");
        SetIfValue(groq, "ApiKey", req.GroqApiKey);
        SetIfValue(groq, "Model", req.GroqModel);

        var gem = Sec(root, "GeminiSettings");
        SetIfValue(gem, "ApiKey", req.GeminiApiKey);
        SetIfValue(gem, "Model", req.GeminiModel);
        SetIfValue(gem, "ComportamientoDeSistemaPersonalizado", req.GeminiSystemPrompt);

        var claude = Sec(root, "ClaudeSettings");
        SetIfValue(claude, "ApiKey", req.ClaudeApiKey);
        SetIfValue(claude, "Model", req.ClaudeModel);

        var gc = Sec(root, "GoogleCalendar");
        SetIfValue(gc, "ClientEmail", req.GoogleEmail);
        SetIfValue(gc, "PrivateKey", req.GooglePrivateKey);
        SetIfValue(gc, "ProjectId", req.GoogleProjectId);
        SetIfValue(gc, "CalendarId", req.GoogleCalendarId);

        try
        {
            // Logs only the lengths of the received OAuth id and secret, with -1 when a value is
            // null; any failure while writing this log is swallowed, so it never stops the save.
            var diag = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro", "logs", "config_debug.txt");
            File.AppendAllText(diag,
                $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] [Credenciales] GoogleOAuth recibido Id.len={req.GoogleOAuthClientId?.Length ?? -1} Secret.len={req.GoogleOAuthClientSecret?.Length ?? -1}{Environment.NewLine}");
        } catch { }

        var goAuth = Sec(root, "GoogleCalendarOAuth");
        SetIfValue(goAuth, "ClientId", req.GoogleOAuthClientId);
        SetIfValue(goAuth, "ClientSecret", req.GoogleOAuthClientSecret);

        // The AI section is created only when a provider is sent.
        if (!string.IsNullOrWhiteSpace(req.AIProvider))
        {
            var ai = Sec(root, "AI");
            ai["Provider"] = req.AIProvider;
        }

        var fm = Sec(root, "FacturamaSettings");
        SetIfValue(fm, "User", req.FacturamaUser);
        SetIfValue(fm, "Password", req.FacturamaPassword);
        // The nullable flag tells "not sent" apart from false, so an omitted Sandbox keeps its
        // stored value.
        if (req.FacturamaSandbox.HasValue)
            fm["Sandbox"] = req.FacturamaSandbox.Value;
        if (req.FacturamaEnabled.HasValue)
            fm["Enabled"] = false;

        var cuentas = Sec(root, "CuentasContables");
        SetIfValue(cuentas, "Bancos", req.CuentaBancos);
        SetIfValue(cuentas, "Ventas", req.CuentaVentas);
        SetIfValue(cuentas, "Iva16", req.CuentaIva16);
        SetIfValue(cuentas, "Iva8", req.CuentaIva8);

        if (req.HasMercadoPagoSettings())
        {
            var mp = Sec(root, "MercadoPagoSettings");
            var accessToken = (req.MercadoPagoAccessToken ?? "").Trim();
            var webhookSecret = (req.MercadoPagoWebhookSecret ?? "").Trim();
            // Trimmed secrets are stored only when CredencialesRequest.EsSecretoNuevo accepts
            // them; any other value leaves the stored one in place.
            if (CredencialesRequest.EsSecretoNuevo(accessToken))
                mp["AccessToken"] = accessToken;
            if (CredencialesRequest.EsSecretoNuevo(webhookSecret))
                mp["WebhookSecret"] = webhookSecret;
            var notifyUrl = req.MercadoPagoNotificationUrl?.Trim();
            var backUrl = req.MercadoPagoBackUrl?.Trim();
            // Unlike the secrets, a non-null URL is always written, so an empty string clears it;
            // trailing slashes are removed, turning "/hook/" into "/hook".
            if (notifyUrl != null)
                mp["NotificationUrl"] = notifyUrl.TrimEnd('/');
            if (backUrl != null)
                mp["BackUrl"] = backUrl;
        }

        // Writes the whole merged document back, indented, still under the lock.
        await ArchivoJsonSeguro.EscribirAsync(path, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), null);
        // Notification failures are ignored; the file has already been written by this point.
        try { ConfiguracionHotReload.NotificarCambioArchivo(path); } catch { }
    }

    /// <summary>Genera y persiste un nuevo token de ingesta para Puntos.</summary>
    public static async Task<string> RotarIngestTokenAsync()
    {
        // 24 random bytes become 48 lowercase hex characters, so the token is "ingest_" plus 48
        // characters, 55 in all; it is generated before taking the lock, so only the file access
        // waits.
        var nuevo = "ingest_" + Convert.ToHexString(System.Security.Cryptography.RandomNumberGenerator.GetBytes(24)).ToLowerInvariant();

        using var _ = await ConfiguracionJsonLock.EnterAsync();

        var path = AppPaths.AppSettingsGoogleCalendar;
        var root = await LeerRootAsync(path);
        var puntos = Sec(root, "PuntosPlataforma");
        // The file holds the encrypted form, while the caller receives the plain token.
        puntos["IngestToken"] = SecretosTextoAes.Cifrar(nuevo);
        await ArchivoJsonSeguro.EscribirAsync(path, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), null);
        return nuevo;
    }
}
