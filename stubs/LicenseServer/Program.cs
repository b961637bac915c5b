/*
 * Stand-in for the licence server of 004_EnlaceComercialPro (not the vendor's server). It listens
 * on 127.0.0.1 at the port given as first argument or in LICENSE_SERVER_PORT (default 5090) and
 * answers every call the licence code makes: /health says it is up, and every licence request
 * (validate, trial-request, activate, register, verificar-registro, refresh-bridge,
 * module-missing) is refused in the shape the licence code reads as a refusal. It holds no keys
 * and signs nothing, so no request can pass the licence check.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

var puerto = args.Length > 0 && int.TryParse(args[0], out var p) ? p
    : int.TryParse(Environment.GetEnvironmentVariable("LICENSE_SERVER_PORT"), out p) ? p : 5090;

var builder = WebApplication.CreateSlimBuilder(args);
builder.WebHost.UseUrls($"http://127.0.0.1:{puerto}");
var app = builder.Build();

app.MapGet("/health", () => Results.Json(new { status = "ok", servidor = "licencias (stand-in)" }));

// Envelope { valid, license, signature, message, needsRegistration }: valid=false is an explicit denial.
app.MapPost("/validate", (JsonObject? req) => Rechazo(req, "validar",
    "El equipo {hwid} no tiene licencia en este servidor."));
app.MapPost("/activate", (JsonObject? req) => Rechazo(req, "activar",
    "La clave {licenseKey} no es válida: este servidor no tiene licencias que activar."));
app.MapPost("/trial-request", (JsonObject? req) => Rechazo(req, "prueba",
    "Este servidor no concede licencias de prueba (equipo {hwid})."));

// Registration answers { valid, mensaje, necesitaCodigo, necesitaClave, codigoVencido, correoEnmascarado }.
app.MapPost("/register", (JsonObject? req) => RechazoRegistro(req,
    "El RFC {rfc} no se puede registrar en este servidor."));
app.MapPost("/verificar-registro", (JsonObject? req) => RechazoRegistro(req,
    "El código de verificación para {rfc} no es válido."));

app.MapPost("/refresh-bridge", (JsonObject? req) => Results.Json(
    new { valid = false, error = "Sin licencia: no hay bridge que refrescar." }, statusCode: StatusCodes.Status403Forbidden));
app.MapPost("/module-missing", (JsonObject? req) => Results.Json(
    new { valid = false, error = $"Sin licencia para el módulo {Campo(req, "modulo")}." }, statusCode: StatusCodes.Status403Forbidden));

Console.WriteLine($"[LICENCIAS stand-in] Escuchando en http://127.0.0.1:{puerto} (rechaza toda solicitud)");
app.Run();

static IResult Rechazo(JsonObject? req, string operacion, string plantilla)
{
    if (req is null || string.IsNullOrWhiteSpace(Campo(req, "hwid")))
        return Results.Json(new { valid = false, message = $"Solicitud de {operacion} sin hwid.", error = "hwid requerido" },
            statusCode: StatusCodes.Status400BadRequest);
    Console.WriteLine($"[LICENCIAS stand-in] {operacion} rechazada para {Campo(req, "hwid")}");
    return Results.Json(new { valid = false, needsRegistration = false, message = Rellenar(plantilla, req) });
}

static IResult RechazoRegistro(JsonObject? req, string plantilla)
{
    if (req is null || string.IsNullOrWhiteSpace(Campo(req, "rfc")))
        return Results.Json(new { valid = false, mensaje = "Falta el RFC." }, statusCode: StatusCodes.Status400BadRequest);
    Console.WriteLine($"[LICENCIAS stand-in] registro rechazado para {Campo(req, "rfc")}");
    return Results.Json(new
    {
        valid = false, necesitaCodigo = false, necesitaClave = false, codigoVencido = false,
        correoEnmascarado = "", mensaje = Rellenar(plantilla, req)
    });
}

static string Campo(JsonObject? req, string nombre) =>
    req?[nombre] is JsonValue v && v.TryGetValue<string>(out var s) ? s : "";

static string Rellenar(string plantilla, JsonObject req) =>
    System.Text.RegularExpressions.Regex.Replace(plantilla, @"\{(\w+)\}", m => Campo(req, m.Groups[1].Value));
