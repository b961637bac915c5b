/*
 * Plain data shapes with no behaviour. They cover request bodies carrying a database name, a
 * release window in minutes, module switches and settings, a messaging number and a block of
 * service credentials. They also cover rows and results that hold query or check outcomes. Nothing
 * here validates values or links the types together; callers fill and read them.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed class BdDto { public string? Db { get; set; } }
public sealed class LiberarDto {
    public string? Db { get; set; }
    /// <summary>
    /// Minutos starts at 2 when a caller leaves it out; nothing here rejects zero or negative
    /// values.
    /// </summary>
    public int Minutos { get; set; } = 2;
}
public sealed class SesionSql {
    public int Id { get; set; }
    public string? Programa { get; set; }
    public string? Equipo { get; set; }
    public string? Usuario { get; set; }
    public string? Estado { get; set; }
    public DateTime? Ultima { get; set; }
}
/// <summary>
/// Pairs a status number with any payload object, and Cuerpo may be null.
/// </summary>
public sealed record RespuestaCentro(int Estado, object? Cuerpo);
public class ModuloRequest {
    public string Clave { get; set; } = "";
    public bool Activo { get; set; }
}
public class ModuloConfigRequest {
    public string Clave { get; set; } = "";
    public string? Nombre { get; set; }
    /// <summary>
    /// Activo and RequierePin are nullable, so a request can leave either one unset (null), which
    /// is distinct from sending false.
    /// </summary>
    public bool? Activo { get; set; }
    public bool? RequierePin { get; set; }
}
public sealed class ModuloGestorFila {
    public string Clave { get; set; } = "";
    public string Nombre { get; set; } = "";
    public bool Activo { get; set; }
    public bool RequierePin { get; set; }
}
public sealed class ValorPrevio {
    public string? Valor { get; set; }
    public int Existe { get; set; }
}
public class WaNumeroEmpresaRequest { public string? Numero { get; set; } }
/// <summary>
/// ErrorInterno defaults to false, so a result built from only Ok, Numero and Error is not marked
/// internal.
/// </summary>
public sealed record ResultadoNumeroWhatsApp(bool Ok, string? Numero, string? Error, bool ErrorInterno = false);

/// <summary>
/// String members start as empty strings, so an omitted field reads as "". The MercadoPago strings
/// and the two Facturama flags stay null instead, and readers must tell these cases apart.
/// </summary>
public class CredencialesRequest {
    public static bool EsSecretoNuevo(string v) => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.EsValorNuevo(v);
    public bool HasMercadoPagoSettings() => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.TocaMercadoPago(this);
    public string WhatsAppToken { get; set; } = "";
    public string WhatsAppPhoneId { get; set; } = "";
    public string WhatsAppWabaId { get; set; } = "";
    public string WhatsAppVerifyToken { get; set; } = "";
    public string WhatsAppAppSecret { get; set; } = "";
    public string GroqApiKey { get; set; } = "";
    public string GroqModel { get; set; } = "";
    public string GeminiApiKey { get; set; } = "";
    public string GeminiModel { get; set; } = "";
    public string GeminiSystemPrompt { get; set; } = "";
    public string ClaudeApiKey { get; set; } = "";
    public string ClaudeModel { get; set; } = "";
    public string GoogleEmail { get; set; } = "";
    public string GooglePrivateKey { get; set; } = "";
    public string GoogleProjectId { get; set; } = "";
    public string GoogleCalendarId { get; set; } = "";
    public string GoogleOAuthClientId { get; set; } = "";
    public string GoogleOAuthClientSecret { get; set; } = "";
    public string AIProvider { get; set; } = "";
    public string FacturamaUser { get; set; } = "";
    public string FacturamaPassword { get; set; } = "";
    public bool? FacturamaSandbox { get; set; }
    public bool? FacturamaEnabled { get; set; }
    public string CuentaBancos { get; set; } = "";
    public string CuentaVentas { get; set; } = "";
    public string CuentaIva16 { get; set; } = "";
    public string CuentaIva8 { get; set; } = "";
    public string? MercadoPagoAccessToken { get; set; }
    public string? MercadoPagoWebhookSecret { get; set; }
    public string? MercadoPagoNotificationUrl { get; set; }
    public string? MercadoPagoBackUrl { get; set; }
}
