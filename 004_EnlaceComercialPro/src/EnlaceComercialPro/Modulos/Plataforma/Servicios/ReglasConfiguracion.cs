/*
 * Pure checks and fixed tables for the settings screen: callers pass values they have already
 * resolved and get back a verdict, an audit text or a lookup list. ValidarCredenciales runs the
 * credential checks in a fixed order and returns the first ErrorCredenciales that fails, or null.
 * It relies on EsCapturado so that empty or masked secrets sent back by the form skip format
 * checks, and on TocaMercadoPago to decide whether the card-payment block runs at all. The other
 * members are independent helpers and read-only data, with no shared mutable state and no required
 * call order.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Positional record holding the two strings given to each seed entry, the key first and the
/// display text second.
/// </summary>
public sealed record ModuloSemilla(string K, string N);

/// <summary>
/// Reglas puras de Configuración — sin HTTP, sin BD, sin almacenamiento: reciben los valores
/// ya resueltos y devuelven un veredicto.
/// </summary>
public static class ReglasConfiguracion
{
    private static readonly Regex PatronClaveModulo = new("");

    /// <summary>
    /// Rejects null, empty or whitespace before trimming, so Trim never runs on null; surrounding
    /// spaces are ignored by the pattern match.
    /// </summary>
    public static bool EsClaveModulo(string clave) => !string.IsNullOrWhiteSpace(clave) && PatronClaveModulo.IsMatch(clave.Trim());

    /// <summary>
    /// Audit text for a module change; a null previous value prints as "(ninguno)", so ("ModKPI",
    /// null, "1") gives "ModKPI: (ninguno) → 1".
    /// </summary>
    public static string DetalleCambioModulo(string clave, string? antes, string despues)
        => $"{clave}: {antes ?? "(ninguno)"} → {despues}";

    /// <summary>
    /// Maps the tri-state switch to stored text: null stays null, true becomes "1" and false
    /// becomes "0".
    /// </summary>
    public static string? ValorInterruptor(bool? activo) => activo is null ? null : activo.Value ? "1" : "0";

    /// <summary>
    /// Classifies by prefix alone, checked in order: null or empty gives "sin credenciales",
    /// "TEST-abc" gives "sandbox", and any other prefix gives "desconocido"; the rest of the token
    /// is never inspected.
    /// </summary>
    public static string ModoMercadoPago(string token) =>
        string.IsNullOrEmpty(token) ? "sin credenciales" :
        token.StartsWith("APP_USR-") ? "producción" :
        token.StartsWith("TEST-") ? "sandbox" : "desconocido";

    /// <summary>Un valor cuenta como "capturado" si no viene vacío ni enmascarado.</summary>
    private static bool EsCapturado(string v) => v.Length > 0 && !v.Contains('•');

    /// <summary>
    /// Checks run in a fixed order and the first failure wins, so a request with both a bad WABA id
    /// and a bad token reports only the WABA error. Only the WABA error is built with true as its
    /// second argument; every other error uses false.
    /// </summary>
    public static ErrorCredenciales? ValidarCredenciales(CredencialesRequest req)
    {
        // A blank WABA id skips this check; otherwise the trimmed value must begin with the
        // expected prefix.
        if (!string.IsNullOrWhiteSpace(req.WhatsAppWabaId)
            && !req.WhatsAppWabaId.Trim().StartsWith("<WABA_ID>"))
            return new(ErroresCredenciales.WabaFueraDeAlcance, true);

        if (!string.IsNullOrWhiteSpace(req.WhatsAppAppSecret)
            && !req.WhatsAppAppSecret.Trim().StartsWith("<APP_SECRET_PREFIX>"))
            return new(ErroresCredenciales.AppSecretFueraDeAlcance, false);

        // The whole card-payment block is skipped unless TocaMercadoPago finds a captured secret
        // or a non-null URL, so a request that leaves those fields out passes here.
        if (TocaMercadoPago(req))
        {
            var mp = (req.MercadoPagoAccessToken ?? "").Trim();
            var wh = (req.MercadoPagoWebhookSecret ?? "").Trim();
            // Values containing '•' count as not captured and skip the format check, so sending
            // back the masked token shown by the form does not fail; a newly typed token must
            // start with APP_USR- or TEST-.
            if (EsCapturado(mp) && !MpTokenRegex.IsMatch(mp))
                return new(ErroresCredenciales.MpAccessTokenFormato, false);
            // MpSecretRegex has no anchors, so the secret passes when a run of 32 lowercase hex
            // characters appears anywhere in it.
            if (EsCapturado(wh) && !MpSecretRegex.IsMatch(wh))
                return new(ErroresCredenciales.MpWebhookSecretFormato, false);

            var nUrl = req.MercadoPagoNotificationUrl?.Trim();
            // An empty URL is accepted. Otherwise the URL must be absolute https with no query
            // string, and its path, after trailing slashes are dropped, must end with
            // /api/mercadopago/webhook ignoring case, so a path ending in
            // /API/MercadoPago/Webhook/ passes.
            if (!string.IsNullOrEmpty(nUrl) && (!Uri.TryCreate(nUrl, UriKind.Absolute, out var u)
                || u.Scheme != Uri.UriSchemeHttps
                || !u.AbsolutePath.TrimEnd('/').EndsWith("/api/mercadopago/webhook", StringComparison.OrdinalIgnoreCase)
                || u.Query.Length != 0))
                return new(ErroresCredenciales.MpNotificationUrlInvalida, false);

            var back = req.MercadoPagoBackUrl?.Trim();
            // The back URL only has to be absolute https; its path and query are not checked.
            if (!string.IsNullOrEmpty(back) && (!Uri.TryCreate(back, UriKind.Absolute, out var b)
                || b.Scheme != Uri.UriSchemeHttps))
                return new(ErroresCredenciales.MpBackUrlInvalida, false);
        }
        // Null means every check passed or was skipped.
        return null;
    }

    /// <summary>True si el request trae un secreto de Mercado Pago capturado o alguna de sus URLs.
    /// Null = el front reenvió sin el campo.</summary>
    public static bool TocaMercadoPago(CredencialesRequest req) =>
        EsCapturado((req.MercadoPagoAccessToken ?? "").Trim())
        || EsCapturado((req.MercadoPagoWebhookSecret ?? "").Trim())
        || req.MercadoPagoNotificationUrl is not null
        || req.MercadoPagoBackUrl is not null;

    /// <summary>
    /// Null-safe wrapper over EsCapturado that trims first, so whitespace-only and masked values
    /// both count as not new.
    /// </summary>
    public static bool EsValorNuevo(string v)
        => EsCapturado((v ?? "").Trim());

    /// <summary>
    /// Needs at least 12 bytes because the last signature reads positions 8 to 11; a null or
    /// shorter array is rejected even when its first bytes would match another signature.
    /// </summary>
    public static bool EsImagen(byte[] cab)
    {
        if (cab == null || cab.Length < 12) return false;
        bool png = cab[0] == 0x89 && cab[1] == 0x50 && cab[2] == 0x4E && cab[3] == 0x47;
        bool jpg = cab[0] == 0xFF && cab[1] == 0xD8 && cab[2] == 0xFF;
        bool gif = cab[0] == 0x47 && cab[1] == 0x49 && cab[2] == 0x46 && cab[3] == 0x38;
        bool webp = cab[0] == 0x52 && cab[1] == 0x49 && cab[2] == 0x46 && cab[3] == 0x46
                 && cab[8] == 0x57 && cab[9] == 0x45 && cab[10] == 0x42 && cab[11] == 0x50;
        return png || jpg || gif || webp;
    }

    /// <summary>
    /// Logo size limit: 2 × 1024 × 1024 = 2,097,152 bytes; the L suffix makes the product a long.
    /// </summary>
    public const long MaxBytesLogo = 2L * 1024 * 1024;

    /// <summary>
    /// Key and display-name pairs; nothing in this class reads this list.
    /// </summary>
    public static readonly IReadOnlyList<(string K, string N)> ModulosEnDesarrollo = new[]
    {
        ("ModRSS", "RSS"), ("ModPagosLote", "Pagos por lote"), ("ModMotorPagos", "Motor de pagos"),
        ("ModKPI", "KPIs"), ("ModInventou", "Inventou"),
    };
    /// <summary>
    /// Seed entries in a fixed order; keys are unique within the list, and none of them appears in
    /// ModulosEnDesarrollo.
    /// </summary>
    public static readonly IReadOnlyList<ModuloSemilla> ModulosSemilla = new[]
    {
        new ModuloSemilla("MovimientoModulo", "Movimiento de módulos"),
        new ModuloSemilla("ModChatbotVendedor", "Chatbot de venta por WhatsApp"),
        new ModuloSemilla("ModChatbotFactura", "Chatbot de factura por WhatsApp"),
        new ModuloSemilla("ModGuiasCorreos", "Guías de correos"),
        new ModuloSemilla("ModReporteIA", "Reporte IA"),
        new ModuloSemilla("ModReporteIAAnexos", "Reporte IA: adjuntar imágenes"),
        new ModuloSemilla("ModPortalCobranza", "Portal de cobranza"),
        new ModuloSemilla("ModMercadoPago", "Cobros con tarjeta (Mercado Pago)"),
        new ModuloSemilla("ModAutosondeo", "Autosondeo de deudas"),
        new ModuloSemilla("ModRecordatorios", "Recordatorios de actividades"),
        new ModuloSemilla("ModCalendarioGoogle", "Calendario de Google"),
        new ModuloSemilla("ModGraficasDashboard", "Gráficas del dashboard"),
        new ModuloSemilla("ModDepartamentos", "Departamentos"),
        new ModuloSemilla("ModAsistenteWebChat", "Asistente HAL9000 (chat web)"),
        new ModuloSemilla("ModPlantillaWebChat", "Plantilla de menú del asistente web"),
        new ModuloSemilla("ModAsistenteWebDatos", "Datos del asistente web (lectura)"),
        new ModuloSemilla("ModAsistenteWebConsultas", "Consultas SQL del asistente web"),
        new ModuloSemilla("ModAsistenteWebAccionesOperativas", "Acciones operativas (pagos, recordatorios)"),
        new ModuloSemilla("ModAsistenteWebRegistros", "Registros de actividad e historial"),
        new ModuloSemilla("ModAsistenteWebEnviarCorreo", "Enviar correo"),
        new ModuloSemilla("ModAsistenteWebEnviarWhatsAppTexto", "Enviar WhatsApp — texto"),
        new ModuloSemilla("ModAsistenteWebEnviarWhatsAppReporte", "Enviar WhatsApp — reporte"),
        new ModuloSemilla("ModAsistenteWebEnviarPdf", "Enviar PDF (Adjuntar PDFs)"),
        new ModuloSemilla("ModAsistenteWebEnviarPortal", "Enviar enlace al portal de cobranza"),
        new ModuloSemilla("ModAsistenteWebWhatsappEnviar", "Consola de WhatsApp — enviar"),
        new ModuloSemilla("ModAsistenteSQLDesdeChat", "Consultas SQL por WhatsApp"),
        new ModuloSemilla("ModAsistenteBasesDatos", "Asistente de bases de datos"),
        new ModuloSemilla("ModAsistenteConsultasSQL", "Consultas SQL en lenguaje natural"),
        new ModuloSemilla("ModAsistenteGraficas", "Gráficas interactivas del asistente"),
        new ModuloSemilla("ModAsistenteWebEnviarReportesAnexos", "Reportes anexos (adjuntar PDFs)"),
        new ModuloSemilla("ModAsistenteWebEnviarContabilidadElectronica", "Enviar contabilidad electrónica — ZIP"),
        new ModuloSemilla("ModAsistenteWebEnviarCotizacion", "Enviar cotización (PDF + WhatsApp)"),
        new ModuloSemilla("ModAsistenteWebEnviarCotizacionPendientes", "Enviar cotización "
            + "- Productos pendientes de conseguir"),
        new ModuloSemilla("ModAsistenteWebCompras", "Compras (lectura)"),
        new ModuloSemilla("ModAsistenteWebInventario", "Inventario (lectura)"),
        new ModuloSemilla("ModAsistenteWebVentas", "Ventas (lectura)"),
        new ModuloSemilla("ModAsistenteWebDashboardDirectivo", "Dashboard ejecutivo (lectura)"),
        new ModuloSemilla("ModAlertasMargenFactura", "Alertas de margen en factura"),
        new ModuloSemilla("ModAsistenteWebTickets", "Tickets de soporte (lectura)"),
        new ModuloSemilla("ModPendiente1", "Módulo pendiente 1"),
        new ModuloSemilla("ModPendiente2", "Módulo pendiente 2"),
        new ModuloSemilla("ModPendiente3", "Módulo pendiente 3"),
        new ModuloSemilla("ModPendiente4", "Módulo pendiente 4"),
        new ModuloSemilla("ModPendiente5", "Módulo pendiente 5"),
        new ModuloSemilla("ModPendiente6", "Módulo pendiente 6"),
    };

    /// <summary>
    /// Maps a key to replacement text: for some keys the value repeats the seed display name, and
    /// for others it is a different key spelling, such as mod_estado_cuenta to mod_EstadoCuenta.
    /// Lookups use the dictionary's default case-sensitive comparer.
    /// </summary>
    public static readonly IReadOnlyDictionary<string, string> NombresReparables = new Dictionary<string, string>
    {
        ["ModChatbotVendedor"] = "Chatbot de venta por WhatsApp",
        ["ModChatbotFactura"] = "Chatbot de factura por WhatsApp",
        ["ModReporteIAAnexos"] = "Reporte IA: adjuntar imágenes",
        ["ModPortalCobranza"] = "Portal de cobranza",
        ["ModGraficasDashboard"] = "Gráficas del dashboard",
        ["mod_MeseroAutorizaCobroTarjeta"] = "mod_MeseroAutorizaCobroTarjetaWhatsApp",
        ["ModAsistenteWebRegistros"] = "Registros de actividad e historial",
        ["ModAsistenteBasesDatos"] = "Asistente de bases de datos",
        ["clave_cambio_admin"] = "mod_ClaveCambioAdmin",
        ["ModAsistenteWebInventario"] = "Inventario (lectura)",
        ["ModAlertasMargenFactura"] = "Alertas de margen en factura",
        ["ModPendiente1"] = "Módulo pendiente 1",
        ["ModPendiente3"] = "Módulo pendiente 3",
        ["ModPendiente6"] = "Módulo pendiente 6",
        ["mod_estado_cuenta"] = "mod_EstadoCuenta",
        ["mod_CobrosLote"] = "mod_ConsolaCobrosLote",
        ["mod_SegundaPasadaAutosondeo"] = "mod_AutosondeoSegundaPasada",
        ["numero_reglas_con_segunda_pasada"] = "num_ReglasConSegundaPasada",
    };

    /// <summary>
    /// Anchored only at the start, so any token that begins with APP_USR- or TEST- passes; these
    /// are the same prefixes that ModoMercadoPago recognises.
    /// </summary>
    public static readonly Regex MpTokenRegex = new(@"^(APP_USR|TEST)-", RegexOptions.Compiled);
    public static readonly Regex MpSecretRegex = new(@"[0-9a-f]{32}", RegexOptions.Compiled);
}
