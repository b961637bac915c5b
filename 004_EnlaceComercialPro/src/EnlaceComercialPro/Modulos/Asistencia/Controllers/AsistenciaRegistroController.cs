/*
 * Records phone attendance for anyone holding a link token, with no login. Every endpoint first
 * resolves the token through EnlaceChecadaServicio.ValidarAsync into a company, a connection
 * string and the link record, then screens it with Invalido before doing any other work. Info and
 * GeoPrevia only read data: they preview the event type, the geofence state and the time left.
 * Guia caches a validated token in a static dictionary and scores a live face photo. Registrar
 * checks the position, claims the link atomically, verifies the photo, inserts the record, marks
 * the link used, stores the photo file and texts the worker, in that order.
 */
using System.Collections.Concurrent;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// REGISTRO DE ASISTENCIA DESDE EL CELULAR. Sin login: el trabajador
/// recibe un enlace firmado; quien tiene el enlace puede checar. Cada
/// enlace expira y sirve UNA vez.
/// </summary>
[AllowAnonymous]
[Route("asistencia/r")]
public class AsistenciaRegistroController : Controller
{
    private readonly IConfiguration _config;
    private readonly ILogger<AsistenciaRegistroController> _log;

    public AsistenciaRegistroController(
        ICompanyContext empresa, BridgePoolRegistry registry,
        IConfiguration config, ILogger<AsistenciaRegistroController> log)
    {
        _config = config; _log = log;
    }

    // ================================================================
    //  PÁGINA
    // ================================================================

    [AllowAnonymous]
    [HttpGet("")]
    public IActionResult Pagina()
    {
        // JAMÁS cachear la página del enlace.
        Response.Headers["Cache-Control"] =
            "no-store, no-cache, must-revalidate, max-age=0";
        return View("Registro");
    }

    // ================================================================
    //  API
    // ================================================================

    public sealed class TokenDto { public string Token { get; set; } }

    /// <summary>
    /// Lat, Lng and Precision are nullable, so a phone without GPS sends nulls and the geofence
    /// rules decide what happens. Foto must be a data URL; any other form counts as no photo and
    /// sends the record to review.
    /// </summary>
    public sealed class RegistroDto
    {
        public string Token { get; set; }
        public double? Lat { get; set; }
        public double? Lng { get; set; }
        public double? Precision { get; set; }
        public string Foto { get; set; }
        /// <summary>Segunda toma para la verificación facial; opcional.</summary>
        public string Foto2 { get; set; }
        public string Zona { get; set; }
    }

    /// <summary>Payload de la guía facial: una sola foto; el token de enlace
    /// autentica la petición.</summary>
    public sealed class GuiaDto
    {
        public string Token { get; set; }
        public string Foto { get; set; }
    }

    public sealed class GeoDto
    {
        public string Token { get; set; }
        public double? Lat { get; set; }
        public double? Lng { get; set; }
        public double? Precision { get; set; }
    }

    /// <summary>Tokens ya validados para la guía facial, con su caducidad (UTC).</summary>
    private static readonly ConcurrentDictionary<string, DateTime> _guiaOk = new();

    /// <summary>
    /// Returns company, connection string and link record in that order, or null when the token
    /// does not resolve; Registrar deconstructs the tuple in that order.
    /// </summary>
    private Task<(string, string, EnlaceChecada)?> ValidarTokenEnlaceAsync(string token)
        => EnlaceChecadaServicio.ValidarAsync(HttpContext.RequestServices, token);

    /// <summary>Motivo por el que el enlace ya no sirve, o null si es válido.</summary>
    private static string Invalido(EnlaceChecada e)
    {
        // Face links are always refused here. Checks run in order: used, then expired, then worker
        // not active. A link that is both used and expired therefore reports "used".
        if (e.EsRostro) return "Enlace inválido";
        if (e.Usado.HasValue)
            return e.EsApp
                ? "Este código ya se usó. Genera uno nuevo en la app."
                : "Este enlace ya se usó. Pide uno nuevo.";
        // Expira is compared against the local clock of this process, not the work center's server
        // time.
        if (e.Expira < DateTime.Now)
            return e.EsApp
                ? "Este código expiró. Genera uno nuevo en la app."
                : "Este enlace expiró. Pide uno nuevo.";
        if (!string.Equals(e.Estatus, "Activo", StringComparison.OrdinalIgnoreCase))
            return "El trabajador no está activo.";
        return null;
    }

    /// <summary>
    /// Reglas de la empresa, sitios del trabajador y dónde checó por última
    /// vez, resueltos contra la posición recibida.
    /// </summary>
    private static async Task<UbicacionChecada.Resultado> GeoAsync(SqlConnection db, EnlaceChecada e,
        double? lat, double? lng, double? precision, DateTime dia)
    {
        var reglas = await UbicacionChecada.ReglasAsync(db);
        var sitios = await UbicacionChecada.SitiosAsync(db, e.ExpedienteId, e.CentroTrabajoId,
            e.Centro, e.Latitud, e.Longitud, e.RadioM, e.GpsSinPrecision);
        var checoEn = await UbicacionChecada.ChecoEnAsync(db, e.ExpedienteId);
        // With lat and lng null, only the company rules and the worker's configured sites are
        // resolved, which is all Info needs.
        return UbicacionChecada.Resolver(lat, lng, precision, sitios, dia, reglas, checoEn);
    }

    /// <summary>
    /// Gives the page what it shows before the worker checks in. Any exception becomes a 500 with a
    /// generic message, while link problems come back as 200 with ok=false and the reason.
    /// </summary>
    [AllowAnonymous]
    [HttpPost("api/info")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Info([FromBody] TokenDto d)
    {
        try
        {
            var val = await ValidarTokenEnlaceAsync(d?.Token);
            if (val == null) return Ok(new { ok = false, mensaje = "Enlace inválido" });
            var e = val.Value.Item3;
            var inv = Invalido(e);
            if (inv != null) return Ok(new { ok = false, mensaje = inv });
            using var db = new SqlConnection(val.Value.Item2);
            // A link with a fixed Tipo skips the lookup. Otherwise the next event is worked out
            // from recent records and the shift.
            string tipo = e.Tipo ?? await TipoAutoAsync(db, e,
                await Beneficios.Datos.AhoraServidorAsync(db, e.CentroTrabajoId));
            bool movimiento = await Cajeros.MovimientoHoyAsync(db, e.ExpedienteId);
            var ahora = await Beneficios.Datos.AhoraServidorAsync(db, e.CentroTrabajoId);
            // No position is passed, so geocerca below is true only when sites exist and the rule
            // does not switch validation off.
            var geo = await GeoAsync(db, e, null, null, null, ahora.Date); // solo centros
            // segundos counts down to the link's expiry and is clamped at zero. A link that
            // expired 30 s ago reports 0, not -30.
            return Ok(new
            {
                ok             = true,
                movimiento,
                gpsObligatorio = geo.Regla.GpsObligatorio,
                app            = e.EsApp,
                nombre         = string.IsNullOrWhiteSpace(e.Nombre) ? e.NombreCompleto : e.Nombre.Trim(),
                tipo,
                planta         = e.Centro,
                geocerca       = geo.ConUbicacion && !geo.Regla.SinValidar,
                segundos       = (int)Math.Max(0, (e.Expira - DateTime.Now).TotalSeconds)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia/Info falló");
            return StatusCode(500, new { ok = false, mensaje = "Error interno" });
        }
    }

    /// <summary>
    /// Guía facial previa: valida el enlace una vez y lo guarda en caché por
    /// token; después analiza la foto en vivo. Sin respuesta del analizador
    /// no se niega nada.
    /// </summary>
    [AllowAnonymous]
    [HttpPost("api/guia")]
    [EnableRateLimiting("AsistGuiaPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(200000)]
    public async Task<IActionResult> Guia([FromBody] GuiaDto d, [FromServices] RostroServicio rostro)
    {
        try
        {
            // Empty tokens, or tokens longer than 4096 characters after trimming, are refused
            // before any lookup.
            var token = (d?.Token ?? "").Trim();
            if (token.Length == 0 || token.Length > 4096)
                return Ok(new { ok = false });

            // The cache is keyed by RostroConfig.Huella of the token, not by the token itself.
            var tk = RostroConfig.Huella(token);
            // A cached entry whose expiry has not passed skips full validation; otherwise the link
            // is validated again.
            if (!(_guiaOk.TryGetValue(tk, out var hasta) && hasta >= DateTime.UtcNow))
            {
                var val = await ValidarTokenEnlaceAsync(token);
                if (val == null || Invalido(val.Value.Item3) != null || !RostroConfig.Activo)
                {
                    // A failed validation also drops any stale entry, so the next call validates
                    // again.
                    _guiaOk.TryRemove(tk, out _);
                    return Ok(new { ok = false });
                }

                // Past 5000 entries the whole cache is emptied, not trimmed one entry at a time.
                // Tokens dropped this way are simply validated again on their next call.
                if (_guiaOk.Count > 5000) _guiaOk.Clear();
                var fin = val.Value.Item3.Expira.ToUniversalTime();
                var pico = DateTime.UtcNow.AddSeconds(600);
                // The entry lives until the earlier of the link's expiry and ten minutes from now.
                // A link expiring in 4 minutes is cached for 4 minutes; one expiring in 30 minutes
                // is cached for 10.
                _guiaOk[tk] = fin < pico ? fin : pico;
            }

            var foto = Fotos.Decodificar(d?.Foto);
            if (foto == null) return Ok(new { ok = false });

            var r = await rostro.GuiaAsync(foto, HttpContext.RequestAborted);
            if (r.Error != null) return Ok(new { ok = false }); // sin señal → no negar
            return Ok(RostroConfig.Aplicar(r, 0.8));
        }
        catch (OperationCanceledException)
        {
            // A cancelled request, such as a client that disconnected, ends quietly with ok=false
            // and is not logged.
            return Ok(new { ok = false });
        }
        catch (Exception ex)
        {
            // Every failure answers 200 with ok=false, never 500, so the guide never blocks the
            // page.
            _log.LogWarning(ex, "Asistencia/Guia falló");
            return Ok(new { ok = false });
        }
    }

    /// <summary>Revisión previa de la ubicación antes de registrar.</summary>
    [AllowAnonymous]
    [HttpPost("api/geo")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> GeoPrevia([FromBody] GeoDto d)
    {
        try
        {
            var val = await ValidarTokenEnlaceAsync(d?.Token);
            // Invalid links get a bare ok=false with no message, unlike Info.
            if (val == null || Invalido(val.Value.Item3) != null) return Ok(new { ok = false });
            using var db = new SqlConnection(val.Value.Item2);
            var e = val.Value.Item3;
            var ahora = await Beneficios.Datos.AhoraServidorAsync(db, e.CentroTrabajoId);
            var geo = await GeoAsync(db, e, d.Lat, d.Lng, d.Precision, ahora.Date);
            // The site the position falls inside is preferred, then the nearest one. With neither,
            // planta falls back to the link's Centro and the centre coordinates are null.
            var sitio = geo.Dentro ?? geo.MasCercano;
            return Ok(new
            {
                ok           = true,
                planta       = sitio?.Nombre ?? e.Centro,
                conUbicacion = geo.ConUbicacion,
                dentro       = geo.ConUbicacion && geo.HayGps && !geo.Fuera,
                fuera        = geo.Fuera,
                distancia    = geo.Distancia,
                radio        = geo.Radio,
                precision    = geo.Precision,
                impreciso    = geo.Impreciso,
                bloquear     = geo.Regla.Bloquear,
                sinValidar   = geo.Regla.SinValidar,
                checoEn      = geo.ChecoEn,
                centroLat    = sitio?.Lat,
                centroLng    = sitio?.Lng
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Asistencia/GeoPrevia falló");
            return Ok(new { ok = false });
        }
    }

    /// <summary>Tipo de evento automático según el último registro reciente
    /// y la jornada del trabajador.</summary>
    private static async Task<string> TipoAutoAsync(
        SqlConnection db, EnlaceChecada e, DateTime ahora)
    {
        // Looks only at events from 16 hours before now to 15 minutes after. At 07:00 the window
        // runs from 15:00 the previous day to 07:15.
        var ev = (await UbicacionChecada.EventosHoyAsync(
            db, e.ExpedienteId, ahora.AddHours(-16), ahora.AddMinutes(15))).FirstOrDefault();
        // With no events, FirstOrDefault yields the default tuple, whose Item1 is 0, so the result
        // is a first entry.
        if (ev.Item1 == 0) return "primera_caja";
        var turno = await Beneficios.Datos.CalendarioTurnoAsync(
            db, e.TurnoId, e.CentroTrabajoId, ahora, e.ExpedienteId);
        // The shift from the calendar is merged with the worker's journey over yesterday and today
        // before the next automatic type is chosen from the last event.
        turno = await Cajeros.JornadaConCalendarioAsync(db, turno,
            e.ExpedienteId, ahora.Date.AddDays(-1), ahora.Date);
        return Cajeros.SiguienteAutomatico(ev.Item3, ev.Item2, ahora, turno);
    }

    /// <summary>
    /// Runs the full check-in. Link problems and geofence rejections answer 200 with ok=false;
    /// unexpected failures answer 500.
    /// </summary>
    [AllowAnonymous]
    [HttpPost("api/registrar")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [RequestSizeLimit(1000000)]
    public async Task<IActionResult> Registrar([FromBody] RegistroDto d)
    {
        try
        {
        var val = await ValidarTokenEnlaceAsync(d?.Token);
        if (val == null) return Ok(new { ok = false, mensaje = "Enlace inválido" });
        var (empresa, enlaceCn, e) = val.Value;
        var inv = Invalido(e);
        if (inv != null) return Ok(new { ok = false, mensaje = inv });

        using var db = new SqlConnection(enlaceCn);
        // The connection is opened once here because many queries share it below.
        await db.OpenAsync();

        // "Today" comes from the work center's server time, not from this web server's clock.
        var hoy = (await Beneficios.Datos.AhoraServidorAsync(db, e.CentroTrabajoId)).Date;

        // Geocerca + GPS obligatorio del puesto, antes de tocar el enlace.
        var geo = await GeoAsync(db, e, d.Lat, d.Lng, d.Precision, hoy);
        // A rejection here happens before the link is claimed, so the same link can be retried
        // after turning on GPS or moving.
        var dec = UbicacionChecada.Decidir(geo, e.Centro);
        if (dec.Rechazar)
            return Ok(new { ok = false, reintentar = true, sinGps = dec.PedirGps,
                            fuera = geo.Fuera, distancia = geo.Distancia, mensaje = dec.Mensaje });

        // El enlace se reclama de forma atómica: si otro registro ya lo usó, no sigue.
        if (await ToqueDia.TocarAsync(db, e.Id) == 0)
            return Ok(new { ok = false, mensaje = "Ya se usó este enlace" });

        // The time is read again after the claim. The next line truncates it to whole seconds, so
        // 08:01:07.845 is stored as 08:01:07.
        var ahora = await Beneficios.Datos.AhoraServidorAsync(db, e.CentroTrabajoId);
        ahora = new DateTime(ahora.Year, ahora.Month, ahora.Day, ahora.Hour, ahora.Minute, ahora.Second);

        // The type is worked out after the claim, so two requests racing on one link cannot both
        // reach this point.
        var tipo = e.Tipo ?? await TipoAutoAsync(db, e, ahora);

        byte[] fotoBytes = null;
        var rawFoto = d.Foto ?? "";
        // Only the text after the first comma is decoded, and only when the string starts with
        // "data:image/" and a comma follows.
        int idxPista = rawFoto.IndexOf(',');
        if (rawFoto.StartsWith("data:image/", StringComparison.OrdinalIgnoreCase) && idxPista > 0)
        {
            // Solo se acepta un JPEG dentro del tope; cualquier otro payload cae a null.
            try { fotoBytes = Fotos.Decodificar(rawFoto.Substring(idxPista + 1)); } catch { fotoBytes = null; }
            // Accepted photos are 3 to 700000 bytes long and begin with FF D8 FF, the JPEG
            // start-of-image marker.
            if (fotoBytes != null && (fotoBytes.Length > 700000
                || fotoBytes.Length < 3 || fotoBytes[0] != 0xFF
                || fotoBytes[1] != 0xD8 || fotoBytes[2] != 0xFF))
            {
                fotoBytes = null;
            }
        }
        bool tieneGps = geo.HayGps;
        int? media = geo.Distancia;
        int? acc = geo.Precision;
        // The status starts as "Fuera" when the geofence decision asks for review, else
        // "Pendiente". Every later check can only move it to "Fuera", never back.
        string estatus = dec.Revision ? "Fuera" : "Pendiente";
        string motivo = dec.Motivo;

        if (fotoBytes == null) { estatus = "Fuera"; motivo = Join(motivo, "Sin foto facial."); }

        RostroVerificacion.Veredicto veredicto = null;
        if (fotoBytes != null)
        {
            // Face verification runs only when there is a photo; the optional second shot is
            // decoded and passed along.
            veredicto = await RostroVerificacion.VerificarAsync(db,
                HttpContext.RequestServices.GetService<RostroServicio>(),
                e.ExpedienteId, fotoBytes, Fotos.Decodificar(d.Foto2), _log);
        }
        // A verdict with a reason forces review. A verdict without one leaves the status as it
        // was.
        if (veredicto?.Motivo != null)
        {
            estatus = "Fuera";
            motivo = Join(motivo, veredicto.Motivo);
        }

        var z = d.Zona;
        // Zona is kept only if it has at most 64 characters, all letters, digits, underscore or
        // hyphen. "patio-2" is kept; "patio 2" becomes null.
        string zona = z != null && z.Length <= 64 && Regex.IsMatch(z, @"^[A-Za-z0-9_\-]+$") ? z : null;
        var mapa = await RelojAsistencia.MapaAsync(db);
        // A zone alert only adds text to the reason; it does not change the status.
        var alertaZona = RelojAsistencia.AlertaZona(mapa.De(e.CentroTrabajoId), zona);
        if (alertaZona != null) motivo = Join(motivo, alertaZona);

        if (e.EsDeRh)
            motivo = Join(motivo, "Registrado por RH (" + (e.CreadoPor ?? "RH") + ").");

        // The reason is cut to 500 characters after every piece has been joined.
        if (motivo != null && motivo.Length > 500)
            motivo = motivo.Substring(0, 500);

        string origen = e.EsApp ? "Asistencia App" : "Asistencia Web";
        // Worker links show the masked phone, prefixed "App:" or "Enlace:". Links created by RH
        // show their creator. A missing value shows "—".
        string fuente = !e.EsDeRh
            ? (e.EsApp ? "App: " : "Enlace: ") + (Telefonos.Ocultar(e.Telefono) ?? "—")
            : "RH: " + (e.CreadoPor ?? "—");
        // Coordinates are stored only when the geofence reports GPS, rounded to 6 decimals.
        decimal? lat = tieneGps ? decimal.Round((decimal)d.Lat.Value, 6) : null;
        decimal? lng = tieneGps ? decimal.Round((decimal)d.Lng.Value, 6) : null;

        // The new record id keys everything saved afterwards: link usage, location, face result
        // and photo path.
        long idReg = await Cajeros.InsertarAsync(db, e.ExpedienteId, ahora, tipo, origen,
            e.CentroTrabajoId, estatus, motivo, fuente, lat, lng, acc, media);

        await EnlaceChecadaServicio.MarcarUsadoAsync(db, e.Id, idReg);

        // A site id is saved only when the containing site is of type "zona".
        int? sitioId = geo.Dentro?.Tipo == "zona" ? geo.Dentro.Id : null;
        await UbicacionChecada.GuardarAsync(db, idReg, geo.ChecoEn, sitioId);

        if (veredicto != null)
            await RostroVerificacion.GuardarAsync(db, idReg, veredicto.Resultado, veredicto.Score);

        // La foto va a un archivo; en BD queda la ruta relativa.
        if (fotoBytes != null)
        {
            // A failed photo write is logged and the check-in still succeeds. The path saved is
            // relative, such as "<yyyy-MM>/1234.jpg" for record 1234.
            try
            {
                var rel = Path.Combine(ahora.ToString("yyyy-MM"), idReg.ToString() + ".jpg");
                var ruta = Path.Combine(AsistenciaCalculo.RaizFotos(_config, empresa), rel);
                Directory.CreateDirectory(Path.GetDirectoryName(ruta));
                await System.IO.File.WriteAllBytesAsync(ruta, fotoBytes, default);
                await Fotos.GuardarRutaAsync(db, idReg, rel);
            }
            catch (Exception ex) { _log.LogWarning(ex, "Asistencia: no se guardó la foto del registro {Id}", idReg); }
        }

        // The shift is loaded again here for the detail text, since the type may have come fixed
        // on the link.
        var turno = await Beneficios.Datos.CalendarioTurnoAsync(
            db, e.TurnoId, e.CentroTrabajoId, ahora, e.ExpedienteId);
        turno = await Cajeros.JornadaConCalendarioAsync(db, turno,
            e.ExpedienteId, ahora.Date.AddDays(-1), ahora.Date);

        // The day's entry time is looked up only for an exit, so the detail can use it.
        DateTime? entrada = tipo == "salida"
            ? await Cajeros.EntradaDelDiaAsync(db, e.ExpedienteId, ahora)
            : null;
        // Records under review show "Revisión:" and the reason instead of the schedule detail.
        string detalle = estatus == "Fuera"
            ? "Revisión: " + motivo
            : Cajeros.DetalleTexto(tipo, ahora, turno, entrada);

        // Turns type codes into labels; an unknown code passes through unchanged.
        string tipoTexto = tipo switch
        {
            "primera_caja" => "Entrada",
            "salida"       => "Salida",
            "descanso"     => "Descanso",
            "regreso"      => "Regreso",
            _              => tipo
        };

        try
        {
            var avisos = HttpContext.RequestServices.GetService<IAsistenciaAvisos>();
            // The text goes only to non-app links that have a phone and a registered notice
            // service. A failed send is logged and never changes the response.
            if (avisos != null && !e.EsApp && !string.IsNullOrWhiteSpace(e.Telefono))
            {
                await avisos.EnviarTextoAsync(empresa, e.Telefono, string.Concat(
                    estatus == "Fuera" ? "Registro en revisión: " : "Registro confirmado: ",
                    $"{tipoTexto} · {ahora:HH:mm}",
                    e.Centro != null ? " " + e.Centro : "",
                    " ",
                    detalle));
            }
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Asistencia: aviso al trabajador falló");
        }

        return Ok(new
        {
            ok        = true,
            tipo      = tipoTexto,
            hora      = ahora.ToString("HH:mm"),
            estado    = estatus,
            detalle,
            distancia = media,
            planta    = e.Centro,
            checoEn   = geo.ChecoEn
        });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia/Registrar falló");
            return StatusCode(500, new { ok = false, mensaje = "Error interno" });
        }
    }

    /// <summary>
    /// Join(null, "Sin foto facial.") gives "Sin foto facial."; Join("A", "B") gives "A B".
    /// </summary>
    private static string Join(string a, string b)
        => (a == null ? "" : a + " ") + b;
}
