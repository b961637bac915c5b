/*
 * Runs the correction-request workflow for employee records from two sides. On the employee side,
 * everything is resolved from a link secret: the secret is hashed with SHA-256 and looked up, and
 * only a link in status Vigente is accepted. The record's current values are then compared with
 * the proposed ones, and a request row is stored, with an optional proof file. On the staff side,
 * requests for a record are listed, and a Pendiente request is moved to Aprobado, Rechazado or
 * captured. Each staff action checks that the row belongs to the given record and treats a row
 * count other than 1 from SolicitudesDb as a concurrent resolution. Face-photo requests share the
 * same table but are approved by claiming, applying, then confirming or reopening, and only their
 * waiting photos are ever deleted.
 */
using System.Text.Encodings.Web;
using System.Text.Json;
using EnlaceComercialPro.Consumos;
using EnlaceComercialPro.Modulos.Identidad.Servicios;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceSuite.Shared;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Flujo de solicitudes de cambio de datos de un trabajador.
///
/// El trabajador, con su enlace vigente:
///   - Ve sus datos actuales y sus solicitudes recientes.
///   - Puede solicitar CORRECCIONES a su expediente (campo a campo). Cada campo
///     sale de SolicitudCambioReglas.
///   - Puede CANCELAR una solicitud suya mientras siga "Pendiente".
///
/// El expediente se resuelve SIEMPRE por el token del enlace; un trabajador
/// no puede alterar el de otro.
///
/// El staff revisa, aprueba, rechaza o marca como capturadas las solicitudes.
/// </summary>
public static partial class SolicitudesCambioService
{
    /// <summary>
    /// Cuántos minutos dura un enlace enviado por WhatsApp.
    /// </summary>
    public const int MinutosWhatsApp = 30;

    /// <summary>
    /// Cuántos minutos dura un enlace que genera Capital Humano; también es
    /// el máximo que acepta cualquier enlace.
    /// </summary>
    public const int MinutosRh = 2880; // 2 días

    /// <summary>
    /// Prefijo del nombre de archivo de las fotos de rostro en espera; solo
    /// esas se borran al resolver o reemplazar la solicitud.
    /// </summary>
    public const string PrefijoFotoRostro = "rostro-sol-";

    // Tope del comprobante: 10 MB.
    public const long MaxComprobante = 10L * 1024 * 1024;

    /// <summary>
    /// Shared serializer options for the JSON stored in ValorAnterior and ValorNuevo. The relaxed
    /// encoder writes accented and other non-ASCII letters as they are instead of as escape
    /// sequences.
    /// </summary>
    internal static readonly JsonSerializerOptions Jopt = new JsonSerializerOptions
    {
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
    };

    /// <summary>
    /// Builds the folder for one company's proof files: the archive root, then
    /// Personal/Solicitudes/&lt;empresa&gt;. A null empresa counts as empty, and every ".."
    /// sequence is removed before combining. GetFullPath makes the result absolute. Each request's
    /// file goes one level deeper, under the record id.
    /// </summary>
    public static string Raiz(IConfiguration config, string empresa) =>
        Path.GetFullPath(Path.Combine(ExpedienteService.RaizArchivos(config),
            "Personal", "Solicitudes", (empresa ?? "").Replace("..", "")));

    /// <summary>
    /// Returns the lowercase hex SHA-256 of the UTF-8 text, always 64 characters, and hashes null
    /// as the empty string. Only this hash of a link secret is stored and looked up.
    /// </summary>
    private static string Sha256(string s) =>
        Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
            System.Text.Encoding.UTF8.GetBytes(s ?? ""))).ToLowerInvariant();

    // -----------------------------------------------------------------
    // Generar un enlace de solicitud de cambio. Solo se guarda el hash
    // del token; el Origen identifica para qué se generó el enlace.
    // -----------------------------------------------------------------
    public static async Task<string> CrearEnlaceAsync(
        SqlConnection db, string empresa, int expedienteId,
        string origen, int minutos, string creadoPor)
    {
        // Token aleatorio en base64 apto para URL.
        var token = Convert.ToBase64String(
            System.Security.Cryptography.RandomNumberGenerator.GetBytes(36))
                .TrimEnd('=')
                .Replace('/', '_')   // '/' rompe routes MVC (StatusCode 404)
                .Replace('+', '-');

        // Only the hash reaches the database, never the token; 36 random bytes give 48 base64
        // characters, and the replacements make them URL-friendly. The lifetime is clamped to
        // 5..MinutosRh, so 1 becomes 5 and 5000 becomes 2880. creadoPor is cut to its first 50
        // characters, and null passes through unchanged.
        await EnlaceConsumosService.InsertarAsync(
            db, Sha256(token), expedienteId, origen,
            Math.Clamp(minutos, 5, MinutosRh),
            creadoPor != null && creadoPor.Length > 50 ? creadoPor[..50] : creadoPor);

        // The caller gets empresa and the raw token joined by a hyphen. This return value is the
        // only place the plain token exists, so it cannot be recovered later from the stored hash.
        return $"{empresa}-{token}";
    }

    // Parte un enlace "TOKEN.NN" → (token, sufijo); null si no tiene el
    // formato esperado.
    public static (string token, string suf)? Partir(string token)
    {
        // Null becomes empty and surrounding spaces are dropped. The split uses the last dot, so
        // "ab.c.12" gives ("ab.c", "12").
        token = (token ?? "").Trim();
        var p = token.LastIndexOf('.');
        // Returns null when there is no dot, when the dot is first (empty token) or last (empty
        // suffix), or when the trimmed text exceeds 200 characters. For example, ".12" and "abc."
        // both give null.
        if (p <= 0 || p == token.Length - 1 || token.Length > 200) return null;
        var suf = token[(p + 1)..];
        // The suffix must be all ASCII digits, so "abc.1a" gives null. It is returned as text, so
        // the leading zero in "07" is kept.
        if (!suf.All(char.IsAsciiDigit)) return null;
        return (token[..p], suf);
    }

    public static async Task<EnlaceDatosFila?> EnlaceAsync(SqlConnection db, string secreto)
    {
        // Returns null when the request tables are not available, so every employee endpoint built
        // on this treats the link as unusable.
        if (!await SolicitudesDb.DisponibleAsync(db)) return null;
        var conCodigo = await ExpedienteService.CodigoDisponibleAsync(db);
        // The lookup uses only the secret's hash and passes on whether the record code column is
        // available.
        var l = await EnlaceConsumosService.ResumenCodigoAsync(db, Sha256(secreto), conCodigo);
        // Any status other than Vigente, compared case-insensitively, is treated like a missing
        // link and gives null.
        return l != null && string.Equals(l.Estatus, "Vigente", StringComparison.OrdinalIgnoreCase)
            ? l : null;
    }

    internal static Dictionary<string, string> Leer(string? json)
    {
        // Always returns a dictionary. Null, blank or malformed JSON, a JSON null, a non-object,
        // or an object with a non-string value all give an empty one, so callers can look up keys
        // without further checks.
        if (string.IsNullOrWhiteSpace(json)) return new Dictionary<string, string>();
        try { return JsonSerializer.Deserialize<Dictionary<string, string>>(json!) ?? new(); }
        catch { return new Dictionary<string, string>(); }
    }

    // Valores actuales del trabajador, normalizados a campo -> valores.
    static async Task<Dictionary<string, Dictionary<string, string>>> AplicadosAsync(
        SqlConnection db, int expedienteId, string? telefono, string? correo, string? codigo)
    {
        // Gathers the current values from three sources: payroll data found by the record code,
        // the emergency contact, and the phone and email on the link row. SolicitudCambioReglas
        // turns them into per-field dictionaries, which SinCambios and ValorDeJson then read.
        var cpq = await ExpedienteService.DatosCpqAsync(db, codigo);
        var e = await ClienteWeb.EmergenciaAsync(db, expedienteId);
        return SolicitudCambioReglas.ActualesNormalizados(telefono, correo, cpq, e);
    }

    // Primer nombre del trabajador, con mayúscula inicial.
    static string Inicial(EnlaceDatosFila l)
    {
        // Uses Nombre when it is non-empty, otherwise NombreCompleto, and splits it on spaces
        // dropping empty parts.
        var p = (l.Nombre is { Length: > 0 } ? l.Nombre : l.NombreCompleto ?? "")
            .Trim().Split(' ', StringSplitOptions.RemoveEmptyEntries);
        // Capitalises the first word's first letter and lowercases the rest, so "MARÍA JOSÉ" gives
        // "María". With no words at all the result is empty.
        return p.Length == 0 ? "" : char.ToUpper(p[0][0]) + p[0][1..].ToLowerInvariant();
    }

    // Datos de la página del trabajador: campos solicitables con su valor
    // actual y sus solicitudes recientes.
    public static async Task<object> InfoTrabajadorAsync(SqlConnection db, EnlaceDatosFila l)
    {
        // Every load of the page records the link as opened before any data is read.
        await EnlaceConsumosService.MarcarAbiertoAsync(db, l.Id);
        var act = await AplicadosAsync(db, l.ExpedienteId, l.Telefono, l.Correo, l.Codigo);
        // Only the 10 most recent requests are shown, and the per-field pending flags below come
        // from these same 10.
        var lista = await SolicitudesDb.DeExpedienteAsync(db, l.ExpedienteId, 10);
        var pendientes = lista.Where(s => s.Estado == "Pendiente").Select(s => s.Campo).ToHashSet();

        // segundos is the remaining link life and is never negative: a link expiring 90 s from now
        // gives 90, an expired one gives 0. For a field with no current value, actual is empty.
        // The false argument selects the employee formatting. nota is sent only for rejected
        // requests. capturado is true for an approved request that needs no payroll capture or
        // already has its capture date.
        return new
        {
            ok = true,
            nombre = Inicial(l),
            segundos = (int)Math.Max(0, (l.Expira - DateTime.UtcNow).TotalSeconds),
            ligadoCpq = !string.IsNullOrWhiteSpace(l.Codigo),
            estados = SolicitudCambioReglas.Estados,
            campos = SolicitudCambioReglas.Campos.Select(c => new
            {
                clave = c.Clave,
                nombre = c.Nombre,
                pideComprobante = c.PideComprobante,
                queComprobante = c.QueComprobante,
                actual = act.TryGetValue(c.Clave, out var a)
                    ? SolicitudCambioReglas.ValorDeJson(c.Clave, a, false) : "",
                pendiente = pendientes.Contains(c.Clave),
            }),
            solicitudes = lista.Select(s => new
            {
                id = s.Id,
                campo = SolicitudCambioReglas.NombreDe(s.Campo),
                estado = s.Estado,
                fecha = s.FechaAlta,
                texto = SolicitudCambioReglas.ValorDeJson(s.Campo, Leer(s.ValorNuevo), false),
                nota = s.Estado == "Rechazado" ? s.Nota : null,
                capturado = s.Estado == "Aprobado" && (!s.CapturarCpq || s.FechaCapturado.HasValue),
            }),
        };
    }

    /// <summary>
    /// Registra una solicitud. campo = una de SolicitudCambioReglas.Campos.
    /// entrada = lo que capturó en formulario.
    /// archivo = comprobante opcional; nombreArchivo es el nombre que se muestra.
    /// </summary>
    public static async Task<(bool ok, string msg)> SolicitarAsync(
        SqlConnection db, IConfiguration config, string empresa, EnlaceDatosFila l,
        string campo, IDictionary<string, string?> entrada,
        byte[]? archivo, string? nombreArchivo)
    {
        // Checks run in order, each returning a message for the employee: unknown field, invalid
        // input, an existing pending request for the field, no difference from the record, and
        // finally the proof file.
        var c = SolicitudCambioReglas.Campo(campo);
        if (c == null) return (false, "Ese dato no se puede solicitar.");

        // When the new values come back null, the second item carries the reason shown to the
        // employee.
        var (nuevos, ignorada) = SolicitudCambioReglas.ValoresNuevos(c.Clave, entrada);
        if (nuevos == null) return (false, ignorada!);

        // This pre-check saves work only; the insert below still reports a duplicate by returning
        // 0 if another request arrived in between.
        if (await SolicitudesDb.HayPendienteAsync(db, l.ExpedienteId, c.Clave))
            return (false, "Ya tienes una solicitud de " + c.Nombre + " pendiente.");

        var actual = await AplicadosAsync(db, l.ExpedienteId, l.Telefono, l.Correo, l.Codigo);
        actual.TryGetValue(c.Clave, out var valorActual);
        // Compares the proposed values with the current ones, so submitting the page unchanged
        // registers nothing.
        if (SolicitudCambioReglas.SinCambios(c.Clave, nuevos, valorActual))
            return (false, "La página tiene la misma información que tu expediente; no hay nada que solicitar.");

        (string, string)? comp = null;
        // An empty byte array counts as no file. A file over MaxComprobante (10,485,760 bytes), or
        // one Comprobantes.Por does not recognise, is refused. The first item of the result is
        // appended to the stored file name, and the second is kept as ComprobanteTipo.
        if (archivo is { Length: > 0 })
        {
            if (archivo.Length > MaxComprobante)
                return (false, "El comprobante excede los 10 MB.");
            comp = Comprobantes.Por(archivo);
            if (comp == null) return (false, "El comprobante no es válido: solo imagen (JPG, PNG, HEIC) o PDF.");
        }
        // Fields that require proof are refused unless a recognised, non-empty file came with the
        // request.
        if (c.PideComprobante && comp == null)
            return (false, "Adjunta como comprobante: " + c.QueComprobante);

        // El comprobante va antes de la fila: si la fila no se registra,
        // el archivo se borra.
        string? compArchivo = null;
        try
        {
            if (comp != null)
            {
                // Files go under Raiz/<record id>, named "sol-" plus a random GUID. Names
                // therefore do not collide and never start with PrefijoFotoRostro, so
                // BorrarComprobante never deletes them.
                var carpeta = Path.Combine(Raiz(config, empresa), l.ExpedienteId.ToString());
                Directory.CreateDirectory(carpeta);
                compArchivo = Path.Combine(carpeta,
                    string.Concat("sol-", Guid.NewGuid().ToString("N"), comp.Value.Item1));
                await File.WriteAllBytesAsync(compArchivo, archivo!);
            }

            // Only the last path segment of the uploaded name is kept, and double quotes are
            // removed. A name that ends up empty or longer than 150 characters becomes
            // "comprobante" plus the file suffix.
            var nombre = Path.GetFileName(nombreArchivo ?? "").Replace("\"", "");
            // ValorAnterior stays null when the field had no current value, and both values are
            // stored as JSON using Jopt. CapturarCpq copies the field's DeBritevex flag, which
            // later decides whether an approved request waits for manual payroll capture.
            var fila = new SolicitudCambioFila
            {
                ExpedienteId = l.ExpedienteId,
                Campo = c.Clave,
                ValorAnterior = valorActual == null ? null : JsonSerializer.Serialize(valorActual, Jopt),
                ValorNuevo = JsonSerializer.Serialize(nuevos, Jopt),
                ComprobanteRuta = compArchivo,
                ComprobanteTipo = comp?.Item2,
                ComprobanteNombre = comp.HasValue
                    ? (nombre.Length > 0 && nombre.Length <= 150 ? nombre : "comprobante" + comp.Value.Item1)
                    : null,
                Origen = l.Origen,
                CapturarCpq = c.DeBritevex,
            };

            // A return of 0 means no row was added, which is reported as a pending duplicate. The
            // file written above is then deleted so no orphan remains.
            if (await SolicitudesDb.InsertarAsync(db, fila, null) == 0)
            {
                if (compArchivo != null)
                {
                    try { File.Delete(compArchivo); } catch { }
                }
                return (false, "Ya tienes una solicitud de " + c.Nombre + " pendiente; no se registró otra.");
            }
            return (true, "Tu solicitud de " + c.Nombre + " quedó registrada.");
        }
        catch
        {
            // Any exception after the file was written also deletes it, ignoring delete errors,
            // and then rethrows the original exception.
            if (compArchivo != null)
            {
                try { File.Delete(compArchivo); } catch { }
            }
            throw;
        }
    }

    public static async Task<bool> CancelarAsync(SqlConnection db, EnlaceDatosFila l, int id)
    {
        // Ids of zero or below are refused without touching the database.
        if (id <= 0) return false;
        // The row is read before cancelling so its file path is still known afterwards. Ownership
        // is enforced by the cancel, which filters by the link's record, and the file is touched
        // only when exactly one row changed.
        var f = await SolicitudesDb.FilaAsync(db, id, null);
        var hecho = await SolicitudesDb.CancelarDelTrabajadorAsync(db, id, l.ExpedienteId);
        if (hecho != 1) return false;
        // BorrarComprobante removes only waiting face photos; ordinary proof files stay on disk.
        if (f != null) BorrarComprobante(f);
        return true;
    }

    public static async Task<object?> InfoAsync(string conn, string secreto)
    {
        // Returns null when the link is missing, expired or not Vigente. The connection lives only
        // for this call.
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        var l = await EnlaceAsync(db, secreto);
        if (l == null) return null;
        return await InfoTrabajadorAsync(db, l);
    }

    public static async Task<(bool ok, string msg)?> SolicitarAsync(
        string conn, IConfiguration config, string empresa, string secreto, string campo,
        IDictionary<string, string?> entrada, byte[]? archivo, string? nombreArchivo)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        var l = await EnlaceAsync(db, secreto);
        // A null result, unlike (false, message), tells the caller the link itself was unusable.
        if (l == null) return null;
        return await SolicitarAsync(db, config, empresa, l, campo, entrada, archivo, nombreArchivo);
    }

    public static async Task<bool?> CancelarAsync(string conn, string secreto, int id)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        var l = await EnlaceAsync(db, secreto);
        // There are three outcomes: null for an unusable link, false when nothing was cancelled,
        // and true when exactly one of the worker's own requests was cancelled.
        return l == null ? null : await CancelarAsync(db, l, id);
    }

    // ---------------- Staff: pantalla "Solicitudes de Cambio" -----------

    /// <summary>
    /// Resultado de una transición del staff: <c>Status</c> es el código HTTP
    /// que devuelve el endpoint, <c>Mensaje</c> es el texto que ve el operador.
    /// </summary>
    public sealed record Resultado(int Status, string Mensaje);

    public static async Task<object> ListaRhAsync(string conn, int expedienteId)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        // The record code is looked up only when the code column exists; otherwise null is passed
        // on.
        var codigo = await ExpedienteService.CodigoDisponibleAsync(db)
            ? await ExpedienteService.CodigoAsync(db, expedienteId)
            : null;
        return await ListaRhAsync(db, expedienteId, codigo);
    }

    /// <summary>
    /// The staff overloads taking a connection string each open their own connection and delegate
    /// unchanged to the overloads that take an open SqlConnection.
    /// </summary>
    public static async Task<Resultado> AprobarAsync(
        string conn, int expedienteId, int id, string? confirmacion, string usuario)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await AprobarAsync(db, expedienteId, id, confirmacion, usuario);
    }

    public static async Task<string?> CampoDeAsync(string conn, int expedienteId, int id)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await CampoDeAsync(db, expedienteId, id);
    }

    public static async Task<Resultado> RechazarAsync(
        string conn, int expedienteId, int id, string motivo, string usuario)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await RechazarAsync(db, expedienteId, id, motivo, usuario);
    }

    public static async Task<Resultado> CapturadoAsync(string conn, int expedienteId, int id, string usuario)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await CapturadoAsync(db, expedienteId, id, usuario);
    }

    public static async Task<(string? ruta, string tipo, string nombre)> ComprobanteAsync(
        string conn, int expedienteId, int id)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await ComprobanteAsync(db, expedienteId, id);
    }

    /// <summary>Genera un enlace de Capital Humano para un expediente vigente.</summary>
    public static async Task<(string? enlace, string? error)> EnlaceRhAsync(
        string conn, string empresa, int expedienteId, string usuario)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        // Only a record whose status is exactly "Vigente" gets a link. The link lasts MinutosRh,
        // has Origen "RH", and stores the staff user as creator, cut to 50 characters.
        if (!await SolicitudesDb.DisponibleAsync(db))
            return (null, "Las solicitudes de cambio todavía no están disponibles.");
        var estatus = await ExpedienteService.EstatusAsync(db, expedienteId);
        if (estatus == null) return (null, "No se encontró el expediente.");
        if (estatus != "Vigente") return (null, "El expediente no está vigente.");
        var enlace = await CrearEnlaceAsync(db, empresa, expedienteId, "RH", MinutosRh, usuario);
        return (enlace, null);
    }

    public static async Task<object> ListaRhAsync(SqlConnection db, int expedienteId, string? codigo)
    {
        // When the tables are missing, the screen receives only disponible = false and no other
        // properties.
        if (!await SolicitudesDb.DisponibleAsync(db)) return new { disponible = false };

        // Up to 50 requests are shown. Payroll data is loaded only when at least one approved
        // request still waits for capture, because only those rows compare against it.
        var lista = await SolicitudesDb.DeExpedienteAsync(db, expedienteId, 50);
        // Los datos del CPQ solo hacen falta si hay algo aprobado por capturar.
        var cpq = lista.Any(s => s.CapturarCpq && s.Estado == "Aprobado" && !s.FechaCapturado.HasValue)
            ? await ExpedienteService.DatosCpqAsync(db, codigo)
            : null;
        // The current emergency contact is always included, either as its own object or as null.
        var contacto = await ClienteWeb.EmergenciaAsync(db, expedienteId);

        return new
        {
            disponible = true,
            emergencia = contacto == null ? null : new
            {
                nombre = contacto.Nombre,
                parentesco = contacto.Parentesco,
                telefono = contacto.Telefono,
                fecha = contacto.FechaModificacion,
            },
            solicitudes = lista.Select(s =>
            {
                // c0 is null for a field key not found in SolicitudCambioReglas, and deBritevex
                // then falls back to false. antes and despues use the staff formatting, selected
                // by the true argument.
                var c0 = SolicitudCambioReglas.Campo(s.Campo);
                var nuevo = Leer(s.ValorNuevo);
                // porCapturar means approved, marked for payroll capture and without a capture
                // date. yaEnBritevex is evaluated only in that case and is false otherwise.
                var porCapturar = s.Estado == "Aprobado" && s.CapturarCpq && !s.FechaCapturado.HasValue;
                // comprobante is true whenever a path is stored, but face photos also need the
                // file to exist, since their files are deleted on resolution. pideConfirmacion
                // flags account requests, and face photos whose new-value JSON has origen "CPQ".
                return new
                {
                    id = s.Id,
                    campo = s.Campo,
                    nombre = SolicitudCambioReglas.NombreDe(s.Campo),
                    estado = s.Estado,
                    origen = s.Origen,
                    fecha = s.FechaAlta,
                    antes = SolicitudCambioReglas.ValorDeJson(s.Campo, Leer(s.ValorAnterior), true),
                    despues = SolicitudCambioReglas.ValorDeJson(s.Campo, nuevo, true),
                    deBritevex = c0?.DeBritevex ?? false,
                    comprobante = s.ComprobanteRuta != null
                        && (s.Campo != SolicitudCambioReglas.CapFotoRostro || File.Exists(s.ComprobanteRuta)),
                    esRostro = s.Campo == SolicitudCambioReglas.CapFotoRostro,
                    pideConfirmacion = s.Campo == SolicitudCambioReglas.CapCuenta
                        || (s.Campo == SolicitudCambioReglas.CapFotoRostro
                            && nuevo.TryGetValue("origen", out var o) && o == "CPQ"),
                    nota = s.Nota,
                    resueltoPor = s.ResueltoPor,
                    fechaResuelto = s.FechaResuelto,
                    porCapturar,
                    yaEnBritevex = porCapturar && SolicitudCambioReglas.YaEnCpq(s.Campo, nuevo, cpq),
                    capturadoPor = s.CapturadoPor,
                    fechaCapturado = s.FechaCapturado,
                };
            }),
        };
    }

    /// <summary>
    /// Aprobar una solicitud: valida, aplica el cambio al expediente, registra
    /// el comprobante como documento y marca la solicitud, todo en una sola
    /// transacción.
    /// </summary>
    public static async Task<Resultado> AprobarAsync(
        SqlConnection db, int expedienteId, int id, string? confirmacion, string usuario)
    {
        // Returns 503 when the request tables are not available, before any transaction is opened.
        if (!await SolicitudesDb.DisponibleAsync(db))
            return new Resultado(503, "Las solicitudes de cambio todavía no están disponibles.");

        // Declared outside the transaction block so the log entry and final message can still use
        // them after commit.
        int? documentoId = null;
        string? campo = null;
        // Every return inside this block leaves without CommitAsync. Disposing an uncommitted
        // SqlTransaction rolls it back, so any record change already made is undone.
        await using (var tx = (SqlTransaction)await db.BeginTransactionAsync())
        {
            // The row is read inside the transaction. A missing id and an id belonging to another
            // record both give 404, a request no longer Pendiente gives 409, and face photos are
            // refused here with 400.
            var s = await SolicitudesDb.FilaAsync(db, id, tx);
            if (s == null || s.ExpedienteId != expedienteId)
                return new Resultado(404, "No se encontró la solicitud.");
            if (s.Estado != "Pendiente")
                return new Resultado(409, "La solicitud ya fue resuelta por otra persona.");
            if (s.Campo == SolicitudCambioReglas.CapFotoRostro)
                return new Resultado(400, "La foto de rostro se revisa desde su propia pantalla.");

            campo = s.Campo;
            var nuevos = Leer(s.ValorNuevo);
            // Missing keys read as empty strings, so the checks below treat an absent value and an
            // empty one alike.
            string Valor(string k) => nuevos.TryGetValue(k, out var v) ? v : "";

            if (s.Campo == SolicitudCambioReglas.CapTelefono)
            {
                // The stored phone is normalised again, and a null result is refused. A phone
                // already used by another record gives 409 before anything is written.
                var telefono = SolicitudCambioReglas.NormalizarTelefono(Valor("telefono"));
                if (telefono == null)
                    return new Resultado(400, "El teléfono propuesto no es válido.");
                if (await ExpedienteService.TelefonoEnUsoAsync(db, expedienteId, telefono, tx))
                    return new Resultado(409, "Ese teléfono ya pertenece a otro trabajador.");
                await ExpedienteService.ActualizarTelefonoAsync(db, expedienteId, telefono, usuario, tx);
            }
            else if (s.Campo == SolicitudCambioReglas.CapCorreo)
            {
                // An email needs only a non-empty value. A contact needs both name and phone,
                // while parentesco may be absent and is then passed as null.
                if (Valor("correo").Length == 0)
                    return new Resultado(400, "La solicitud no trae el correo propuesto.");
                await ExpedienteService.ActualizarCorreoAsync(db, expedienteId, Valor("correo"), usuario, tx);
            }
            else if (s.Campo == SolicitudCambioReglas.CapContacto)
            {
                if (Valor("nombre").Length == 0 || Valor("telefono").Length == 0)
                    return new Resultado(400, "El contacto de emergencia necesita nombre y teléfono.");
                await ClienteWeb.GuardarEmergenciaAsync(db, expedienteId, Valor("nombre"),
                    nuevos.GetValueOrDefault("parentesco"), Valor("telefono"), usuario, tx);
            }
            else if (s.Campo == SolicitudCambioReglas.CapCuenta)
            {
                // Nothing is written to the record for an account; approval only checks the
                // operator's retyped value. The confirmation keeps only its digits, so "0123 4567"
                // becomes "01234567", and must equal SoloDigitos of the proposed value.
                var tecleado = new string((confirmacion ?? "").Where(char.IsDigit).ToArray());
                if (tecleado != NominaVinculo.SoloDigitos(Valor("cuenta")))
                    return new Resultado(400, "La confirmación no coincide con el dato propuesto.");
            }

            var c = SolicitudCambioReglas.Campo(s.Campo);
            // A proof file becomes a record document only when the field defines a TipoDocumento
            // and the file still exists; otherwise approval proceeds without a document. The size
            // and lowercase SHA-256 hex are computed from the bytes read here.
            if (c?.TipoDocumento != null && s.ComprobanteRuta != null && File.Exists(s.ComprobanteRuta))
            {
                var bytes = await File.ReadAllBytesAsync(s.ComprobanteRuta);
                documentoId = await ExpedienteService.RegistrarDocumentoAsync(
                    db, expedienteId, c.TipoDocumento,
                    "Solicitud de cambio: " + c.Nombre.ToLowerInvariant(),
                    s.ComprobanteNombre ?? Path.GetFileName(s.ComprobanteRuta),
                    s.ComprobanteRuta,
                    s.ComprobanteTipo ?? "application/octet-stream",
                    bytes.Length,
                    Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(bytes)).ToLowerInvariant(),
                    usuario, tx);
            }

            // The status change runs last, in the same transaction. A count other than 1 means
            // another operator resolved the request first, and returning here rolls back the
            // record change and the document.
            var hecho = await SolicitudesDb.MarcarResueltoAsync(db, id, "Aprobado", null, usuario, documentoId, tx);
            if (hecho != 1) return new Resultado(409, "La solicitud ya fue resuelta por otra persona.");

            await tx.CommitAsync();
        }

        // Reached only after a successful commit, and written outside the transaction.
        await Bitacora.RegistrarAsync(db, usuario, "SolicitudAprobada",
            $"Expediente {expedienteId}, solicitud {id}: {campo}", null, null);

        // For fields marked DeBritevex, the message reminds the operator that the value still has
        // to be entered in the payroll system. The wording says "la cuenta" only for the account
        // field.
        var def = SolicitudCambioReglas.Campo(campo);
        return new Resultado(200, def?.DeBritevex == true
            ? "Aprobada. Falta capturar "
                + (campo == SolicitudCambioReglas.CapCuenta ? "la cuenta" : "el dato")
                + " en BriteVex."
            : "Aprobada y aplicada al expediente.");
    }

    public static async Task<string?> CampoDeAsync(SqlConnection db, int expedienteId, int id)
    {
        // Returns null when the tables are unavailable, the id is unknown, or the request belongs
        // to another record, so a foreign request's field is never revealed.
        if (!await SolicitudesDb.DisponibleAsync(db)) return null;
        var s = await SolicitudesDb.FilaAsync(db, id, null);
        return s != null && s.ExpedienteId == expedienteId ? s.Campo : null;
    }

    public static async Task<Resultado> RechazarAsync(
        SqlConnection db, int expedienteId, int id, string motivo, string usuario)
    {
        // The reason is trimmed, must have at least 3 characters and is cut to 500. It is
        // validated before any database access.
        motivo = (motivo ?? "").Trim();
        if (motivo.Length < 3) return new Resultado(400, "Indica el motivo del rechazo (se le avisa al trabajador).");
        if (motivo.Length > 500) motivo = motivo[..500];

        if (!await SolicitudesDb.DisponibleAsync(db))
            return new Resultado(503, "Las solicitudes de cambio no están disponibles.");

        // The row is read only to check ownership and to keep the field and file path. The
        // rejection itself has no transaction and relies on MarcarResueltoAsync reporting exactly
        // one changed row.
        var s = await SolicitudesDb.FilaAsync(db, id, null);
        if (s == null || s.ExpedienteId != expedienteId)
            return new Resultado(404, "No se encontró la solicitud.");

        var hecho = await SolicitudesDb.MarcarResueltoAsync(db, id, "Rechazado", motivo, usuario, null, null);
        if (hecho != 1) return new Resultado(409, "La solicitud ya fue resuelta por otra persona.");

        // Runs only after a successful rejection, and deletes the waiting file only for face
        // photos; other proofs stay on disk.
        BorrarComprobante(s);
        await Bitacora.RegistrarAsync(db, usuario, "SolicitudRechazada",
            $"Expediente {expedienteId}, solicitud {id}: {s.Campo}", null, null);

        if (s.Campo == SolicitudCambioReglas.CapFotoRostro)
            return new Resultado(200, "Rechazada. La foto de rostro no se cambió.");
        return new Resultado(200, "Rechazada. Se le avisa por correo.");
    }

    /// <summary>
    /// "Capturado en sistema": el dato aprobado ya se capturó a mano en
    /// BriteVex.
    /// </summary>
    public static async Task<Resultado> CapturadoAsync(SqlConnection db, int expedienteId, int id, string usuario)
    {
        if (!await SolicitudesDb.DisponibleAsync(db))
            return new Resultado(503, "Las solicitudes de cambio no están disponibles.");

        // Only ownership is checked here. Whether the request is approved and still awaiting
        // capture is decided by MarcarCapturadoAsync, and any count other than 1 gives 409.
        var f = await SolicitudesDb.FilaAsync(db, id, null);
        if (f == null || f.ExpedienteId != expedienteId)
            return new Resultado(404, "No se encontró la solicitud.");

        var hecho = await SolicitudesDb.MarcarCapturadoAsync(db, id, usuario);
        if (hecho != 1) return new Resultado(409, "La solicitud no está pendiente de captura.");
        return new Resultado(200, "Marcada como capturada en sistema.");
    }

    public static async Task<(string? ruta, string tipo, string nombre)> ComprobanteAsync(
        SqlConnection db, int expedienteId, int id)
    {
        // A null path with empty type and name covers every miss: tables unavailable, unknown or
        // foreign id, no stored file, or a file no longer on disk.
        if (!await SolicitudesDb.DisponibleAsync(db)) return (null, "", "");
        var s = await SolicitudesDb.FilaAsync(db, id, null);
        if (s == null || s.ExpedienteId != expedienteId || s.ComprobanteRuta == null
            || !File.Exists(s.ComprobanteRuta))
            return (null, "", "");
        // Falls back to a generic binary content type and to the name "comprobante" when none was
        // stored.
        return (s.ComprobanteRuta,
                s.ComprobanteTipo ?? "application/octet-stream",
                s.ComprobanteNombre ?? "comprobante");
    }

    // ---------------- Foto de rostro ------------------------------------

    /// <summary>
    /// Registra una foto de rostro en espera; una solicitud de rostro previa
    /// todavía pendiente se cancela y su foto se borra. Devuelve el id nuevo,
    /// o 0 si no se pudo registrar.
    /// </summary>
    public static async Task<int> NuevaRostroAsync(
        SqlConnection db, int expedienteId, string rutaFoto, string textoAntes,
        string valorNuevoJson, string origen)
    {
        // Declared outside the transaction so the previous request's photo can be deleted after
        // commit.
        SolicitudCambioFila? previa;
        int nuevoId;
        await using (var tx = (SqlTransaction)await db.BeginTransactionAsync())
        {
            // Cancelling the previous pending face photo and inserting the new request share one
            // transaction, so they commit or roll back together.
            previa = await SolicitudesDb.PendienteDeAsync(db, expedienteId, SolicitudCambioReglas.CapFotoRostro, tx);
            if (previa != null)
                await SolicitudesDb.CancelarAsync(db, previa.Id, "Reemplazada por una foto nueva.", tx);

            // The photo is stored as the request's proof with a fixed JPEG type and name.
            // textoAntes is wrapped as a JSON object with a texto property, and origen is cut to
            // 10 characters.
            nuevoId = await SolicitudesDb.InsertarAsync(db, new SolicitudCambioFila
            {
                ExpedienteId = expedienteId,
                Campo = SolicitudCambioReglas.CapFotoRostro,
                ValorAnterior = JsonSerializer.Serialize(new { texto = textoAntes }, Jopt),
                ValorNuevo = valorNuevoJson,
                ComprobanteRuta = rutaFoto,
                ComprobanteTipo = "image/jpeg",
                ComprobanteNombre = "rostro.jpg",
                Origen = origen.Length > 10 ? origen[..10] : origen,
                CapturarCpq = false,
            }, tx);

            // Rolling back on 0 also undoes the cancellation above, leaving the previous request
            // pending and its photo on disk.
            if (nuevoId == 0)
            {
                await tx.RollbackAsync();
                return 0;
            }
            await tx.CommitAsync();
        }

        // The old photo is deleted only after commit, so a rollback never leaves a pending row
        // whose photo is gone.
        if (previa != null) BorrarComprobante(previa);
        return nuevoId;
    }

    public static async Task<SolicitudCambioFila?> UltimaRostroAsync(SqlConnection db, int expedienteId)
    {
        // Returns null when the tables are unavailable; otherwise returns the face-photo row that
        // UltimaAsync gives for the record.
        return await SolicitudesDb.DisponibleAsync(db)
            ? await SolicitudesDb.UltimaAsync(db, expedienteId, SolicitudCambioReglas.CapFotoRostro)
            : null;
    }

    public static async Task<SolicitudCambioFila?> RostroPendienteAsync(SqlConnection db, int expedienteId, int id)
    {
        // Returns the row only if it exists, belongs to the record, is a face-photo request and is
        // still Pendiente; otherwise returns null.
        if (!await SolicitudesDb.DisponibleAsync(db)) return null;
        var s = await SolicitudesDb.FilaAsync(db, id, null);
        return s != null && s.ExpedienteId == expedienteId
               && s.Campo == SolicitudCambioReglas.CapFotoRostro && s.Estado == "Pendiente"
            ? s : null;
    }

    // Marca la solicitud de rostro como aprobada antes de aplicar la foto;
    // false si otra persona ya la resolvió.
    public static async Task<bool> ReclamarRostroAsync(SqlConnection db, SolicitudCambioFila s, string usuario)
    {
        // Returns true only when exactly one row changed, which is how a resolution by someone
        // else is detected. No document is linked.
        return await SolicitudesDb.MarcarResueltoAsync(db, s.Id, "Aprobado", null, usuario, null, null) == 1;
    }

    // Devuelve a Pendiente una solicitud de rostro reclamada cuya foto no se
    // pudo aplicar.
    public static async Task ReabrirRostroAsync(SqlConnection db, SolicitudCambioFila s)
    {
        try
        {
            // Any error while reopening is swallowed, so this method never throws, and the request
            // then stays in its claimed state.
            await SolicitudesDb.ReabrirAsync(db, s.Id);
        }
        catch
        {
        }
    }

    public static async Task<Resultado> RostroAprobadaAsync(SqlConnection db, SolicitudCambioFila s, string usuario)
    {
        // Deletes the waiting photo and logs the approval. It does not change the request's
        // status.
        BorrarComprobante(s);
        await Bitacora.RegistrarAsync(db, usuario, "SolicitudAprobada",
            $"Expediente {s.ExpedienteId}, solicitud {s.Id}: {s.Campo}", null, null);
        return new Resultado(200, "Foto de rostro aprobada.");
    }

    public static async Task<bool> CancelarRostroPendienteAsync(SqlConnection db, int expedienteId, string nota)
    {
        // Returns false when the tables are unavailable, nothing is pending, or the cancel did not
        // change exactly one row. The photo is removed only after a successful cancel.
        if (!await SolicitudesDb.DisponibleAsync(db)) return false;
        var s = await SolicitudesDb.PendienteDeAsync(db, expedienteId, SolicitudCambioReglas.CapFotoRostro, null);
        if (s == null || await SolicitudesDb.CancelarAsync(db, s.Id, nota, null) != 1) return false;
        BorrarComprobante(s);
        return true;
    }

    // Borra la foto en espera de una solicitud de rostro; los demás
    // comprobantes se conservan.
    internal static void BorrarComprobante(SolicitudCambioFila s)
    {
        // Does nothing for other fields or an empty path. The file name must also start with
        // PrefijoFotoRostro, compared case-insensitively, so request proofs named "sol-" are never
        // removed. Delete errors are ignored.
        if (s.Campo != SolicitudCambioReglas.CapFotoRostro || string.IsNullOrWhiteSpace(s.ComprobanteRuta)) return;
        try
        {
            if (Path.GetFileName(s.ComprobanteRuta).StartsWith(PrefijoFotoRostro, StringComparison.OrdinalIgnoreCase)
                && File.Exists(s.ComprobanteRuta))
                File.Delete(s.ComprobanteRuta);
        }
        catch
        {
        }
    }
}
