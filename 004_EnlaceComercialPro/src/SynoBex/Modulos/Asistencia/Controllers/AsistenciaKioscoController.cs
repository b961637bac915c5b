/*
 * Kiosk endpoints where a linked device punches employees in and out by QR badge, PIN or face
 * match. Every API call first resolves the X-Kiosco-Token header into a company database
 * connection string and a device row, and an unresolved token answers 410. Estado reports device
 * status and shift. ChecarPin, Checar and ChecarRostro each pick the employee and the punch time
 * their own way, then hand off to RegistrarAsync, which resolves the shift, detects duplicates,
 * decides the review state, inserts the punch and stores the photo. Guia serves face-framing hints
 * and caches validated tokens in a static dictionary shared across requests.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using SynoBex.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Primitives;

namespace SynoBex.Modulos.Asistencia.Controllers;

/// <summary>
/// API del kiosco de asistencia (QR, PIN y rostro).
/// AllowAnonymous: sin cuenta de empleado, pero con dispositivo registrado
/// (el token del kiosco llega en el header X-Kiosco-Token).
/// </summary>
[AllowAnonymous]
[Route("asistencia/kiosco")]
public class AsistenciaKioscoController : Controller
{
    private readonly IConfiguration _config;
    private readonly ILogger<AsistenciaKioscoController> _log;
    /// <summary>
    /// Upper bound on the decoded photo size in bytes (400 × 1024), checked in FotoJpeg after
    /// base64 decoding, so it limits the image itself and not the request body.
    /// </summary>
    private const int MaxFotoBytes = 409600;

    // Más allá de este tiempo en la cola offline el picado se descarta.
    private static readonly TimeSpan MaxCola = TimeSpan.FromHours(24);
    // Picados offline con más cola que esto quedan en revisión.
    private static readonly TimeSpan ColaRevision = TimeSpan.FromHours(1);

    public AsistenciaKioscoController(ICompanyContext empresa, BridgePoolRegistry registry,
        IConfiguration config, ILogger<AsistenciaKioscoController> log)
    {
        _config = config;
        _log = log;
    }

    /// <summary>Página del reloj del kiosco.</summary>
    [AllowAnonymous]
    [HttpGet("")]
    public IActionResult Pagina()
    {
        // El kiosco defiende su API con token + dispositivo vinculado; la
        // página solo sirve el cascarón.
        Response.Headers["X-Robots-Tag"] = "noindex, nofollow";
        return View("~/Pages/Asistencia/Kiosco.cshtml");
    }

    // /asistencia/kiosco/app = el mismo cascarón en modo APP (celular personal).
    [AllowAnonymous]
    [HttpGet("app")]
    public IActionResult PaginaApp()
    {
        Response.Headers["X-Robots-Tag"] = "noindex, nofollow";
        // Sin caché en el HTTP: el service worker decide qué se actualiza.
        Response.Headers["Cache-Control"] = "no-store";
        return View("~/Pages/Asistencia/KioscoApp.cshtml");
    }

    /// <summary>
    /// Returns null for every kind of rejection: a malformed header, an unknown company, an
    /// unavailable kiosk module or an unknown token. Callers turn null into NoVinculada. On success
    /// it passes the client IP to TocarDispositivoAsync, so each validated call also writes to the
    /// database.
    /// </summary>
    private async Task<(string emp, string cs, DispositivoKiosco disp)?> ValidarTokenDispositivoAsync()
    {
        // Formato del header: <empresa>.<token>
        var raw = Request.Headers["X-Kiosco-Token"].ToString().Trim();
        // The split is at the last dot, so the company part may itself contain dots; for example
        // "a.b.Xy_9" gives emp "a.b" and token "Xy_9".
        var sep = raw.LastIndexOf('.');
        // Rejects a header with no dot or a leading dot (sep <= 0), a trailing dot (empty token),
        // or a length over 200.
        if (sep <= 0 || sep == raw.Length - 1 || raw.Length > 200) return null;
        var emp = raw.Substring(0, sep);
        var token = raw.Substring(sep + 1);
        if (!Regex.IsMatch(token, "^[A-Za-z0-9_-]+$")) return null;

        string? cs;
        try
        {
            // The company part picks the connection string. A lookup failure other than
            // maintenance becomes null, which the caller reports as an unlinked device.
            cs = Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions
                .GetRequiredService<PersonalBases>(HttpContext.RequestServices).ConnectionStringFor(emp, true);
        }
        // Nómina en mantenimiento NO es "dispositivo no vinculado": la excepción sube.
        catch (NominaEnMantenimientoException) { throw; }
        catch { cs = null; }
        if (cs == null) return null;

        await using var db = new SqlConnection(cs);
        if (!await Q.KioscoDisponibleAsync(db)) return null;
        // Only a hash of the token is used for the lookup; the raw token itself is never passed to
        // the query.
        var d = await Q.GetKioscoPorTokenAsync(db, Q.KioscoTokenHash(token));
        if (d == null) return null;
        await Q.TocarDispositivoAsync(db, d.Id, Q.ClientIp(HttpContext));
        return (emp, cs, d);
    }

    /// <summary>
    /// 410 with vincular = true tells the client that its device link is gone, as distinct from a
    /// 500 for a transient failure.
    /// </summary>
    private IActionResult NoVinculada() => StatusCode(410,
        new { ok = false, vincular = true, mensaje = "Este kiosco no está configurado." });

    /// <summary>Latido del kiosco: cámara, reloj del dispositivo y sistema/navegador.</summary>
    public sealed class EstadoDto
    {
        public string? Camara { get; set; }
        public string? Zona { get; set; }
        public int? Offset { get; set; }
        public long? Ms { get; set; }
    }

    /// <summary>
    /// Accepts one to three slash-separated segments of letters, digits, underscore, plus or
    /// hyphen, for example "America/Mexico_City"; anything else is not treated as an IANA zone
    /// name.
    /// </summary>
    private static readonly Regex _iana = new(@"^[A-Za-z0-9_+\-]+(/[A-Za-z0-9_+\-]+){0,2}$", RegexOptions.Compiled);

    /// <summary>Lo que reporta el reloj del kiosco, ya saneado: zona IANA con
    /// forma válida, desfase de zona dentro de -840..840 min y diferencia en
    /// segundos entre el reloj del dispositivo y el del servidor (con tope).
    /// Fuera de rango o de forma = sin dato (null).</summary>
    private static (string? zona, int? offset, int? dms) RelojReportado(EstadoDto? b)
    {
        var zona = b?.Zona;
        // The zone is trimmed before the regex and kept only if the untrimmed value has 1 to 64
        // characters.
        string? zonaOk = (zona is { Length: > 0 and <= 64 } && _iana.IsMatch(zona.Trim()))
            ? zona.Trim() : null;
        // The -840..840 range is in minutes, which allows offsets of up to ±14 hours.
        int? offset = b?.Offset is int o && o >= -840 && o <= 840 ? o : null;
        int? dms = null;
        // A timestamp outside this fixed millisecond window is treated as a bogus clock, and no
        // drift is reported.
        if (b?.Ms is long ms
            && ms > 946_684_800_000L
            && ms < 4_102_444_800_000L)
        {
            // Drift is device time minus server time in whole seconds. Integer division truncates
            // toward zero, so 1999 ms ahead gives 1. The result is clamped to ±86400, so a clock
            // three days fast reports 86400.
            dms = (int)Math.Clamp((ms - DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()) / 1000, -86_400L, 86_400L);
        }
        return (zonaOk, offset, dms);
    }

    [AllowAnonymous]
    [HttpPost("api/estado")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Estado([FromBody] EstadoDto? body)
    {
        // Any failure after validation, including a maintenance exception rethrown by
        // ValidarTokenDispositivoAsync, ends in a 500 with a generic message.
        try
        {
            var v = await ValidarTokenDispositivoAsync();
            if (v == null) return NoVinculada();
            var (emp, cs, disp) = v.Value;
            await using var db = new SqlConnection(cs);

            // The camera status is normalized to upper case before it is matched against
            // CamaraMal, so the client's casing does not matter.
            var camara = (body?.Camara ?? "").Trim().ToUpperInvariant();
            if (camara == "GP " || AsistenciaVigilanciaService.CamaraMal.Contains(camara))
                await Q.GuardarCamaraMalAsync(db, disp.Id, camara);

            // Huella del reloj: el reloj es accesorio, una falla no tumba el latido.
            var (zona, offset, dms) = RelojReportado(body);
            // The clock heartbeat is written only if at least one field survived sanitizing in
            // RelojReportado.
            if (zona != null || offset != null || dms != null)
            {
                try { await Q.LatidoRelojAsync(db, disp.Id, zona, offset, dms); }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "latido reloj dispositivo {Id}", disp.Id);
                }
            }

            var ua = Request.Headers.UserAgent;
            var osBrow = Q.SistemaYNavegador(ua.ToString());
            // A failed user-agent heartbeat is logged and the response still goes out, just as
            // with the clock heartbeat.
            try
            {
                await Q.LatidoDispositivoAsync(db, disp.Id, osBrow?.Item1, osBrow?.Item2);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "latido ua→SO/Browser dispositivo {Id}", disp.Id);
            }

            // PIN entry is advertised only when the config value is exactly "1"; any other value,
            // or none, means false.
            var pin = await Q.CfgGetAsync(db, "Asistencia.Pin") == "1";
            var turno = await Q.TurnoActualDeCentroAsync(db, disp.CentroTrabajoId);
            string? nEmp = null;
            try
            {
                // The display name comes from the cached company catalog, matched
                // case-insensitively on Db. Any failure leaves nEmp null, and the raw company code
                // is shown instead.
                nEmp = Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions
                    .GetRequiredService<INominaEmpresaCatalog>(HttpContext.RequestServices).Cached
                    .FirstOrDefault(n => string.Equals(n.Db, emp, StringComparison.OrdinalIgnoreCase))
                    ?.Nombre;
            }
            catch { }
            var dispositivo = disp.Nombre;
            var centro = disp.Centro ?? "General";
            var empresa = nEmp ?? emp;
            // The clock shown to the kiosk comes from NowAsync for the device's work center, not
            // from the web server's clock.
            var ahora = await Q.NowAsync(db, disp.CentroTrabajoId);
            return Ok(new
            {
                ok = true, dispositivo, centro,
                empresa,
                servidor = ahora.ToString("HH:mm:ss"),
                facial = disp.ModoFacial && Q.RostroHabilitado,
                pin,
                turno = turno != null
                    ? $"{turno.Nombre} {turno.HoraEntrada:hh\\:mm}–{turno.HoraSalida:hh\\:mm} · tol. {turno.ToleranciaMin} min"
                    : null
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "kiosco estado");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo cargar." });
        }
    }

    public sealed class PinDto
    {
        public string? Pin { get; set; }
        public string? Tipo { get; set; }
        public string? Foto { get; set; }
        public Guid? Uid { get; set; }
    }

    [AllowAnonymous]
    [HttpPost("api/pin")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(1_000_000)]
    public async Task<IActionResult> ChecarPin([FromBody] PinDto? dto)
    {
        try
        {
            // The order matters: device validation, then the feature switch, then the lockout
            // check, and only then the PIN lookup. A locked kiosk therefore never tests another
            // PIN.
            var v = await ValidarTokenDispositivoAsync();
            if (v == null) return NoVinculada();
            var (emp, cs, disp) = v.Value;
            await using var db = new SqlConnection(cs);
            await db.OpenAsync();

            // This connection is opened explicitly, unlike in Estado, because several queries and
            // the insert in RegistrarAsync run on it.
            if (!await Q.AsistenciaActivaAsync(db) || await Q.CfgGetAsync(db, "Asistencia.Pin") != "1")
                return Ok(new { ok = false, mensaje = "El registro con PIN no está activo en este momento." });

            // Bloqueo del kiosco por intentos fallidos de PIN.
            var bloqueadoHasta = await Q.BloqueoPinHastaAsync(db, disp.Id);
            // The lockout is per device, not per employee, and is compared against the server's
            // local DateTime.Now. Example: 4.2 minutes left shows "5 min"; 20 seconds left still
            // shows "1 min".
            if (bloqueadoHasta is DateTime hasta && hasta > DateTime.Now)
                return Ok(new { ok = false,
                    mensaje = $"Demasiados intentos. Intenta de nuevo en {Math.Max(1, (int)Math.Ceiling((hasta - DateTime.Now).TotalMinutes))} min." });

            var pin = (dto?.Pin ?? "").Trim();
            EmpleadoChecador? e = null;
            // Only an all-digit PIN is looked up, as the configured prefix plus the digits. An
            // empty or null PIN skips the lookup and counts as a failed attempt.
            if (Q.IsDigits(pin))
            {
                var prefijo = await Q.PrefijoNumeroEmpleadoAsync(db, null);
                e = await Q.GetEmpleadoPorNumeroAsync(db, prefijo + pin);
            }

            // An unknown PIN and an inactive employee are treated alike: both count as failed
            // attempts and return the same message.
            if (e == null || !string.Equals(e.Estatus, "Activo", StringComparison.OrdinalIgnoreCase))
            {
                var intentos = await Q.RegistrarIntentoPinAsync(db, disp.Id);
                // The lock starts on the fifth recorded failure. After 3 failures the message says
                // 2 attempts remain.
                if (intentos >= 5)
                {
                    await Q.BloquearPinAsync(db, disp.Id, DateTime.Now.Add(AsistenciaPin.Bloqueo));
                    _log.LogWarning("Kiosco {Id} bloqueado 10 min (PIN)", disp.Id);
                    return Ok(new { ok = false, mensaje = "Demasiados intentos; espera 10 minutos." });
                }
                return Ok(new { ok = false,
                    mensaje = "PIN incorrecto. Te quedan " + (5 - intentos).ToString() + " intentos." });
            }

            // A correct PIN clears the device's failure counter, so failed attempts do not add up
            // across successful punches.
            await Q.ResetIntentosAsync(db, disp.Id);
            // When the device has no work center, the time falls back to the employee's work
            // center.
            var ahora = await Q.NowAsync(db, disp.CentroTrabajoId ?? e.CentroTrabajoId);
            // Dropping the sub-second part makes the stored punch time a whole second, as in the
            // other entry points.
            var cuando = new DateTime(ahora.Year, ahora.Month, ahora.Day, ahora.Hour, ahora.Minute, ahora.Second);

            // dto cannot be null here: a null body leaves the PIN empty, which already returned at
            // the failed-attempt branch. A uid that is already recorded means a retry, answered as
            // a success with repetida = true.
            if (dto.Uid is Guid uid && await Q.UidYaRegistradoAsync(db, uid))
                return Ok(new { ok = true, repetida = true, mensaje = "Esta checada ya estaba registrada." });

            return await RegistrarAsync(db, emp, disp, e, dto.Tipo, dto.Uid,
                FotoJpeg(dto.Foto), cuando, false,
                null, "PIN", default);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "kiosco pin");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo registrar. Intenta otra vez." });
        }
    }

    public sealed class ChecarDto
    {
        public string? Qr { get; set; }
        public string? Tipo { get; set; }
        public string? Foto { get; set; }
        public Guid? Uid { get; set; }
        // Cola offline: el kiosco manda el momento capturado y el de envío.
        public long? CapturadoMs { get; set; }
        public long? EnviadoMs { get; set; }
    }

    [AllowAnonymous]
    [HttpPost("api/checar")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(1_000_000)]
    public async Task<IActionResult> Checar([FromBody] ChecarDto? dto)
    {
        try
        {
            var v = await ValidarTokenDispositivoAsync();
            if (v == null) return NoVinculada();
            var (emp, cs, disp) = v.Value;

            // A null body yields a null QR and returns early, which is why dto is later used
            // without null checks.
            var qr = Q.NormalizarQr(dto?.Qr);
            if (qr == null)
                return Ok(new { ok = false, mensaje = "Código QR no válido." });

            await using var db = new SqlConnection(cs);
            await db.OpenAsync();
            // Server time is taken before the offline adjustment; the queue delay is subtracted
            // from it, not from the device's own clock.
            var ahora = await Q.NowAsync(db, disp.CentroTrabajoId);

            // Cola offline: la diferencia entre capturado y enviado es el tiempo en cola.
            TimeSpan desfaseCola = TimeSpan.Zero;
            // The delay counts only when both timestamps are present and sent >= captured;
            // otherwise it stays zero and the punch is treated as live.
            if (dto.CapturadoMs is long cap && dto.EnviadoMs is long env && env >= cap)
                desfaseCola = TimeSpan.FromMilliseconds(env - cap);
            // descartar = true tells the client to drop the item from its offline queue instead of
            // retrying it.
            if (desfaseCola > MaxCola)
                return Ok(new { ok = false, descartar = true,
                    mensaje = "El picado lleva más de 24 h sin enviarse. Regístralo por soporte." });

            // Con más de 1.5 min en cola se respeta el momento capturado.
            var sinConexion = desfaseCola > TimeSpan.FromMinutes(1.5);
            var cuando = sinConexion ? ahora - desfaseCola : ahora;
            cuando = new DateTime(cuando.Year, cuando.Month, cuando.Day, cuando.Hour, cuando.Minute, cuando.Second);

            // The uid check runs before the employee lookup, so a resent queued punch is
            // acknowledged as already registered.
            if (dto.Uid is Guid uid && await Q.UidYaRegistradoAsync(db, uid))
                return Ok(new { ok = true, repetida = true, mensaje = "Esta checada ya estaba registrada." });

            var e = await Q.GetEmpleadoPorQrAsync(db, qr);
            // An unknown or inactive badge is marked descartar, since resending it would give the
            // same answer.
            if (e == null)
                return Ok(new { ok = false, descartar = true, mensaje = "No está en sistema, revisa el logo de la ventana de recepción" });
            if (!string.Equals(e.Estatus, "Activo", StringComparison.OrdinalIgnoreCase))
                return Ok(new { ok = false, descartar = true, mensaje = "Empleado inactivo." });

            // Dispositivo sin centro: la hora es la del centro del empleado.
            if (disp.CentroTrabajoId == null && e.CentroTrabajoId is int centroEmp)
            {
                var ahoraCentro = await Q.NowAsync(db, centroEmp);
                cuando = sinConexion ? ahoraCentro - desfaseCola : ahoraCentro;
                cuando = new DateTime(cuando.Year, cuando.Month, cuando.Day, cuando.Hour, cuando.Minute, cuando.Second);
            }

            return await RegistrarAsync(db, emp, disp, e, dto.Tipo, dto.Uid,
                FotoJpeg(dto.Foto), cuando, sinConexion,
                null, null, desfaseCola);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "kiosco checar");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo registrar. Intenta otra vez." });
        }
    }

    /// <summary>
    /// Shared end of all three punch paths. It resolves the shift, picks a type when none is given,
    /// rejects a second punch close in time, sets the review state, inserts the punch, then stores
    /// the photo. rostro carries the method label and similarity score for face punches; via labels
    /// the origin, for example "PIN".
    /// </summary>
    private async Task<IActionResult> RegistrarAsync(SqlConnection db, string emp, DispositivoKiosco disp,
        EmpleadoChecador e, string? tipoPedido, Guid? uidCola, byte[]? foto, DateTime cuando, bool sinConexion,
        (string, double)? rostro, string? via = null, TimeSpan enCola = default)
    {
        // The shift resolved for the punch date goes through shift exceptions for the day before
        // and the punch day, so a night shift that started yesterday is also covered.
        var turnoBase = await TurnoDeAsync(db, e.TurnoId, e.CentroTrabajoId, cuando, e.Id);
        var turno = await Q.AplicarExcepcionesTurnoAsync(db, turnoBase, e.Id, cuando.Date.AddDays(-1), cuando.Date);
        // Looks from 24 hours before to 2 minutes after the punch, which also covers slightly
        // later punches, for example ones already sent from another queue.
        var recientes = await Q.ChecadasRecientesAsync(db, e.Id, cuando.AddHours(-24), cuando.AddMinutes(2));

        // Tipo automático cuando el kiosco no manda uno conocido.
        var tipo = (tipoPedido ?? "").Trim().ToUpperInvariant();
        // A type not found in AsistenciaCalculo.Tipos, including an empty one, switches to
        // automatic mode.
        var auto = !AsistenciaCalculo.Tipos.Contains(tipo);
        if (auto)
        {
            var ultima = recientes.FirstOrDefault();
            // The first recent entry is treated as the previous punch. Its time is passed only
            // when Item1 > 0, because the default tuple from an empty list has Item1 = 0.
            tipo = AsistenciaCalculo.CalcularTipo(ultima.Item3, ultima.Item1 > 0 ? ultima.Item2 : null, cuando, turno);
        }

        // Uses first name plus paternal surname when a first name exists, otherwise the full name.
        // Initials take the first letter of up to two words; for example "Ana López" gives "AL".
        var nombre = string.IsNullOrWhiteSpace(e.Nombre)
            ? e.NombreCompleto ?? ""
            : (e.Nombre + " " + e.ApellidoPaterno).Trim();
        var iniciales = string.Concat(nombre.Split(' ', StringSplitOptions.RemoveEmptyEntries)
            .Take(2).Select(x => char.ToUpperInvariant(x[0])));

        // Doble checada: automática = cualquier picado de los últimos 2 min;
        // con tipo = el mismo tipo a menos de 2 min.
        var previa = auto
            ? recientes.FirstOrDefault(x => (cuando - x.Item2).TotalMinutes < 2 && (cuando - x.Item2).TotalSeconds > -60)
            : recientes.FirstOrDefault(x => x.Item3 == tipo && Math.Abs((cuando - x.Item2).TotalSeconds) < 120);
        // A duplicate answers ok with the earlier punch's type and time, and nothing is inserted.
        if (previa.Item1 > 0)
        {
            tipo = previa.Item3;
            return Ok(new { ok = true, repetida = true, nombre, iniciales, tipo,
                hora = previa.Item2.ToString("HH:mm"), detalle = "Ya estaba registrada." });
        }

        var estado = "Normal";
        string? detalle = null;
        string? nota = null;
        // Remote means the device has a work center and it differs from the employee's. A device
        // without a work center never makes a punch remote.
        var remoto = disp.CentroTrabajoId != null && e.CentroTrabajoId != disp.CentroTrabajoId;
        if (remoto && await Q.TrabajaEnAsync(db, e.Id, disp.CentroTrabajoId!.Value, cuando))
        {
            // Dispositivo itinerante: el empleado también trabaja en ese centro.
            remoto = false;
            nota = (disp.Centro ?? "General") + " (itinerante)";
        }
        // A remote punch takes precedence over a missing photo: because of the else-if, a remote
        // punch without a photo shows only the remote detail.
        if (remoto)
        {
            estado = "Revisión";
            detalle = string.Concat("Remoto: ", disp.Centro ?? "Central", " ← ", e.Centro ?? "?");
        }
        else if (foto == null)
        {
            estado = "Revisión";
            detalle = "Sin foto";
        }
        // Offline review is added on top of any earlier reason. Example: "Remoto: Norte ← Sur ·
        // Sin conexión 2 h 15 min en cola". A delay of exactly 24 h passes the strict MaxCola
        // check in Checar and shows "1 d 0 h".
        if (sinConexion && enCola > ColaRevision)
        {
            estado = "Revisión";
            var espera = enCola.TotalHours >= 24
                ? $"{(int)enCola.TotalDays} d {enCola.Hours} h"
                : $"{(int)enCola.TotalHours} h {enCola.Minutes} min";
            detalle = string.Concat(detalle == null ? "" : detalle + " · ", "Sin conexión ", espera, " en cola");
        }

        // Origin examples: "Kiosco Entrada (rostro)", "Kiosco Entrada (PIN)", or just "Kiosco
        // Entrada" for QR.
        var origen = "Kiosco " + disp.Nombre + (rostro.HasValue ? " (rostro)" : via != null ? " (" + via + ")" : "");
        // The face score is rounded to 3 decimals; QR and PIN punches pass null for both face
        // fields.
        var id = await Q.InsertarMarcajeAsync(db, e.Id, cuando, tipo, disp.Id, disp.CentroTrabajoId,
            estado, detalle, sinConexion, uidCola, origen,
            rostro?.Item1, rostro.HasValue ? Math.Round((decimal)rostro.Value.Item2, 3) : null);
        if (nota != null)
            await Q.AnotarMarcajeAsync(db, id, nota, null);

        // The photo is written only after the insert, because the file name is the new punch id.
        // It goes under a year-month folder, for example "2024-05/123.jpg", and only that relative
        // path is stored. If writing fails, the failure is logged and the punch stays without a
        // photo.
        if (foto != null)
        {
            try
            {
                var relativa = Path.Combine(cuando.ToString("yyyy-MM"), id.ToString() + ".jpg");
                var ruta = Path.Combine(Q.RutaFotos(_config, emp), relativa);
                Directory.CreateDirectory(Path.GetDirectoryName(ruta)!);
                await System.IO.File.WriteAllBytesAsync(ruta, foto);
                await Q.GuardarFotoMarcajeAsync(db, id, relativa);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "foto del marcaje {Id}", id);
            }
        }

        // For an exit, the first ENTRADA among recent punches is passed to DetalleChecada as the
        // matching entry.
        DateTime? entrada = tipo == "SALIDA"
            ? recientes.Where(x => x.Item3 == "ENTRADA").Select(x => (DateTime?)x.Item2).FirstOrDefault()
            : null;
        return Ok(new
        {
            ok = true, nombre, iniciales, tipo,
            hora = cuando.ToString("HH:mm"),
            estado,
            detalle = estado == "Revisión" ? "Quedó en revisión." : AsistenciaCalculo.DetalleChecada(tipo, cuando, turno, entrada),
            sinConexion
        });
    }

    /// <summary>
    /// Accepts only a data URL that declares image/jpeg and has a comma. The part after the first
    /// comma must be valid base64, fit within MaxFotoBytes once decoded, and begin with the
    /// three-byte JPEG signature. Anything else gives null, which RegistrarAsync records as "Sin
    /// foto".
    /// </summary>
    private static byte[]? FotoJpeg(string? dataUrl)
    {
        var s = dataUrl ?? "";
        var coma = s.IndexOf(',');
        if (!s.StartsWith("data:image/jpeg", StringComparison.OrdinalIgnoreCase) || coma <= 0)
            return null;
        byte[] bytes;
        try { bytes = Convert.FromBase64String(s.Substring(coma + 1)); }
        catch { return null; }
        if (bytes.Length <= MaxFotoBytes && bytes.Length >= 3 && bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF)
            return bytes;
        return null;
    }

    /// <summary>
    /// giro is sent only when at least one face was detected; giroMin is echoed so the client knows
    /// how far to turn.
    /// </summary>
    internal static object RespuestaGuia(RostroServicio.Analisis a, double giroMin)
    {
        var p = RostroServicio.PistaDe(a);
        return new
        {
            ok = true,
            pista = p.Codigo,
            texto = p.Texto,
            caras = a.Caras,
            giro = a.Caras > 0 ? a.Giro : null,
            giroMin,
        };
    }

    /// <summary>
    /// Unlike FotoJpeg, the limit here applies to the encoded string (190,000 characters) before
    /// decoding, and the decoded size is not checked again.
    /// </summary>
    internal static byte[]? CuadroGuia(string? dataUrl)
    {
        var s = dataUrl ?? "";
        var coma = s.IndexOf(',');
        if (s.Length > 190_000 || !s.StartsWith("data:image/jpeg", StringComparison.OrdinalIgnoreCase) || coma <= 0)
            return null;
        byte[] bytes;
        try { bytes = Convert.FromBase64String(s.Substring(coma + 1)); }
        catch { return null; }
        if (bytes.Length >= 3 && bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF)
            return bytes;
        return null;
    }

    public sealed class GuiaDto { public string? Foto { get; set; } }

    public sealed class RostroDto
    {
        public string? FotoA { get; set; }
        public string? FotoB { get; set; }
        public string? Tipo { get; set; }
        public Guid? Uid { get; set; }
    }

    /// <summary>Tokens ya validados para la guía de encuadre, con su vencimiento (UTC):
    /// la cámara pide guías muy seguido y no hace falta tocar la base en cada una.</summary>
    private static readonly ConcurrentDictionary<string, DateTime> _guiaOk = new();

    [AllowAnonymous]
    [HttpPost("api/guia")]
    [EnableRateLimiting("AsistGuiaPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(200_000)]
    public async Task<IActionResult> Guia([FromBody] GuiaDto? dto, [FromServices] RostroServicio rostro)
    {
        try
        {
            // The cache key is the hash of the whole header value, including the company part, so
            // the same token under a different company is validated separately.
            var token = Request.Headers["X-Kiosco-Token"].ToString().Trim();
            if (token.Length == 0 || token.Length > 200)
                return NoVinculada();
            var tokenKey = Q.KioscoTokenHash(token);
            // Full validation, which hits the database, runs only when there is no cache entry or
            // it has expired.
            if (!(_guiaOk.TryGetValue(tokenKey, out var vence) && vence > DateTime.UtcNow))
            {
                var v = await ValidarTokenDispositivoAsync();
                if (v == null)
                {
                    // A failed validation drops any stale entry so later calls validate again.
                    _guiaOk.TryRemove(tokenKey, out _);
                    return NoVinculada();
                }
                // A device without face mode is not cached, so enabling face mode takes effect on
                // the next call.
                if (!v.Value.disp.ModoFacial || !Q.RostroHabilitado)
                    return Ok(new { ok = false }); // silenciosa: el cliente no pide guías sin modo facial

                if (_guiaOk.Count > 5_000) _guiaOk.Clear();
                _guiaOk[tokenKey] = DateTime.UtcNow.AddSeconds(60);
            }

            var bytes = CuadroGuia(dto?.Foto);
            if (bytes == null) return Ok(new { ok = false });
            // The client's abort token is passed through, so a cancelled framing request ends in
            // the OperationCanceledException branch without being logged.
            var ra = await rostro.GuiaAsync(bytes, HttpContext.RequestAborted);
            if (ra.Error != null) return Ok(new { ok = false });
            return Ok(RespuestaGuia(ra, 12));
        }
        catch (OperationCanceledException)
        {
            return Ok(new { ok = false }); // el cliente abortó — sin bitácora
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "rostro guia");
            return Ok(new { ok = false }); // silenciosa: el cliente reintenta
        }
    }

    [AllowAnonymous]
    [HttpPost("api/rostro")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(1_500_000)]
    public async Task<IActionResult> ChecarRostro([FromBody] RostroDto? dto, [FromServices] RostroServicio rostro)
    {
        try
        {
            var v = await ValidarTokenDispositivoAsync();
            if (v == null) return NoVinculada();
            var (emp, cs, disp) = v.Value;
            // gafete = true tells the client to fall back to the badge.
            if (!disp.ModoFacial || !Q.RostroHabilitado)
                return Ok(new { ok = false, gafete = true, mensaje = "Modo facial no habilitado" });

            // Dos fotos: la primera identifica, la segunda confirma (prueba de vida por giro).
            var fotoA = FotoJpeg(dto?.FotoA);
            var fotoB = FotoJpeg(dto?.FotoB);
            // A null body gives null photos and returns here, so dto is used without null checks
            // afterwards.
            if (fotoA == null || fotoB == null)
                return Ok(new { ok = false, reintentar = true, mensaje = "Faltan las fotos de prueba" });

            await using var db = new SqlConnection(cs);
            await db.OpenAsync();

            // Guarda las fotos del intento fallido (si la empresa lo activó), con tope de archivos.
            async Task GuardarIntentoAsync(string motivo)
            {
                try
                {
                    if (await Q.CfgGetAsync(db, "Asistencia.GuardarIntentosRostro") != "1") return;
                    var dir = Path.Combine(Q.RutaFotos(_config, emp), "intentos");
                    Directory.CreateDirectory(dir);
                    foreach (var viejo in new DirectoryInfo(dir).GetFiles("*.jpg")
                                 .OrderByDescending(x => x.LastWriteTimeUtc).Skip(200).ToList())
                        viejo.Delete();
                    var nombre = DateTime.Now.ToString("yyyyMMdd-HHmmss") + "-" + motivo;
                    await System.IO.File.WriteAllBytesAsync(Path.Combine(dir, nombre + "-a.jpg"), fotoA);
                    await System.IO.File.WriteAllBytesAsync(Path.Combine(dir, nombre + "-b.jpg"), fotoB);
                }
                catch { }
            }

            // Falls back to the default when the value is missing or does not parse with invariant
            // culture; for example "0,7" fails and keeps the default.
            async Task<double> CfgNumAsync(string clave, double def)
                => double.TryParse(await Q.CfgGetAsync(db, clave), NumberStyles.Float, CultureInfo.InvariantCulture, out var n)
                    ? n : def;

            if (dto.Uid is Guid uid && await Q.UidYaRegistradoAsync(db, uid))
                return Ok(new { ok = true, repetida = true, mensaje = "Esta checada ya estaba registrada." });

            // Only the first photo is analyzed before matching; the second is analyzed only after
            // an identity is found.
            var ra = await rostro.AnalizarAsync(fotoA, default, false);
            if (ra.Error != null)
                return Ok(new { ok = false, gafete = true, mensaje = ra.Error });
            // With no features, zero faces means nobody was seen; any other count is reported as
            // more than one person.
            if (ra.Rasgos == null)
            {
                await GuardarIntentoAsync("sin-rostro");
                return Ok(new { ok = false, reintentar = true,
                    mensaje = ra.Caras == 0 ? "No se detectó rostro"
                        : "Solo puede haber una persona frente a la cámara" });
            }

            // Defaults and clamps: threshold 0.6 within 0.3–0.95, margin 0.05 within 0–0.3,
            // minimum turn 12 within 3–45. A configured threshold of 0.1 becomes 0.3.
            var umbral = Math.Clamp(await CfgNumAsync("Asistencia.RostroUmbral", 0.6), 0.3, 0.95);
            var margen = Math.Clamp(await CfgNumAsync("Asistencia.RostroMargen", 0.05), 0.0, 0.3);
            var giroMin = Math.Clamp(await CfgNumAsync("Asistencia.RostroGiroMin", 12), 3.0, 45.0);

            // Candidates are limited to templates listed for the device's work center and sorted
            // by similarity, highest first.
            var plantillas = await Q.ListarPlantillasRostroAsync(db, disp.CentroTrabajoId);
            var cands = plantillas
                .Select(x => (x.Item1, RostroServicio.DesdeBytes(x.Item2)))
                .ToList()
                .Select(x => (x.Item1, x.Item2, RostroServicio.Similitud(ra.Rasgos, x.Item2)))
                .OrderByDescending(x => x.Item3)
                .ToList();
            if (cands.Count == 0)
                return Ok(new { ok = false, gafete = true, mensaje = "No hay rostros registrados en este centro." });

            var mejor = cands[0];
            var segundo = cands.Count > 1 ? cands[1].Item3 : 0.0;
            // The best score must reach the threshold and also beat the runner-up by the margin.
            // Example: 0.72 against 0.69 is a gap of 0.03, below 0.05, so the match is rejected as
            // ambiguous. With one template the runner-up counts as 0.
            if (mejor.Item3 < umbral || mejor.Item3 - segundo < margen)
            {
                _log.LogWarning("Rostro sin coincidencia en {Kiosco}: mejor {Score} (empleado {Id}), segundo {Segundo}, umbral {Umbral}, ancho {AnchoPx}px/{AnchoRel}, giro {Giro}, brillo {Brillo}, nitidez {Nitidez}",
                    disp.Nombre, mejor.Item3, mejor.Item1, segundo, umbral, ra.AnchoPx, ra.AnchoRel, ra.Giro, ra.Brillo, ra.Nitidez);
                await GuardarIntentoAsync("no-coincide");
                return Ok(new { ok = false, gafete = true, mensaje = "Rostro no reconocido. Usa tu gafete." });
            }

            // Prueba de vida: la segunda foto es la misma persona y la cabeza giró.
            var rb = await rostro.AnalizarAsync(fotoB, default, false);
            // The second photo is compared with the matched template using a fixed 0.5 bar, not
            // the configured threshold. The turn check needs both angles; for example -5 and 10
            // differ by 15, which passes a minimum of 12.
            var mismaPersona = rb.Rasgos != null && RostroServicio.Similitud(rb.Rasgos, mejor.Item2) >= 0.5;
            var giroOk = ra.Giro.HasValue && rb.Giro.HasValue && Math.Abs(ra.Giro.Value - rb.Giro.Value) >= giroMin;
            if (!mismaPersona || !giroOk)
            {
                _log.LogWarning("Prueba de vida fallida en {Kiosco}: score {Score}, misma persona {Misma}, giro {GiroA}→{GiroB} (mín {GiroMin}), caras {Caras}",
                    disp.Nombre, mejor.Item3, mismaPersona, ra.Giro, rb.Giro, giroMin, rb.Caras);
                await GuardarIntentoAsync("sin-vida");
                return Ok(new { ok = false, reintentar = true,
                    mensaje = "No se confirmó la prueba: gira un poco la cabeza entre las dos fotos." });
            }

            // The template's employee is loaded last; an inactive or missing employee gets the
            // same message as a failed match.
            var e = await Q.GetEmpleadoPorIdAsync(db, mejor.Item1);
            if (e == null || !string.Equals(e.Estatus, "Activo", StringComparison.OrdinalIgnoreCase))
                return Ok(new { ok = false, gafete = true, mensaje = "Rostro no reconocido. Usa tu gafete." });

            var ahora = await Q.NowAsync(db, disp.CentroTrabajoId ?? e.CentroTrabajoId);
            var cuando = new DateTime(ahora.Year, ahora.Month, ahora.Day, ahora.Hour, ahora.Minute, ahora.Second);
            // The first photo becomes the punch photo. Face punches are never offline, so the
            // queue delay is zero.
            return await RegistrarAsync(db, emp, disp, e, dto.Tipo, dto.Uid, fotoA, cuando, false,
                ("facial", mejor.Item3), null, default);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "kiosco rostro");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo verificar. Intenta otra vez." });
        }
    }

    /// <summary>
    /// Turno esperado del empleado para una fecha: el programado del día gana;
    /// si no, el turno indicado; si no, el del centro. Los rotativos se
    /// resuelven contra la lista de turnos.
    /// </summary>
    internal static async Task<AsistenciaCalculo.Turno?> TurnoDeAsync(SqlConnection db,
        int? turnoId, int? centroId, DateTime? fecha = null, int? expedienteId = null)
    {
        // Precedence: a shift scheduled for that day for the record id replaces turnoId. Then the
        // shift found by id is used, and if none is found, the work center's shift. When no date
        // is given, now at the work center is used.
        AsistenciaCalculo.Turno? turno = null;
        fecha ??= await Q.NowAsync(db, centroId);
        if (expedienteId is > 0
            && await Q.GetProgramadoDelDiaAsync(db, expedienteId.Value, fecha.Value) is int progId)
            turnoId = progId;
        if (turnoId is > 0)
            turno = await Q.FindTurnoAsync(db, turnoId.Value);
        turno ??= await Q.GetTurnoDeCentroAsync(db, centroId);
        if (turno == null) return null;
        // The list of all shifts is loaded only for a rotating shift; EnFecha then returns the
        // concrete shift for the date.
        var rotativos = turno.EsRotativo ? await Q.ListarTurnosAsync(db, null) : null;
        return turno.EnFecha(fecha.Value, rotativos);
    }
}
