/*
 * Serves the driver's mobile app. Every action first gets the operator id from the token claims
 * and answers 401 when that fails. It then passes the work to one of three injected services, each
 * scoped to that operator: trip data, events and the waybill file go through the driver service,
 * expense uploads through the expense service, and pay settlement figures through the settlement
 * service. Results are reshaped into anonymous JSON objects that always carry an ok flag. Any
 * exception is logged with the operator id and answered with 503 and a readable message.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Security.Claims;

namespace SynoBex.Modulos.Tms.Controllers;

// ----------------------------------------------------------------------
// Endpoints de la app del CHOFER. El operador sale DEL TOKEN, no de
// la URL.
//
// Cada handler resuelve `Op` y delega en ITmsChoferMovilService.
// Si un chofer pide un viaje de otro el servicio no lo encuentra y se
// traduce a 404.
// ----------------------------------------------------------------------
[ApiController]
[Route("api/movil/v1/chofer")]
[Authorize(AuthenticationSchemes = "MovilToken")]
[IgnoreAntiforgeryToken]
public class MovilChoferController : ControllerBase
{
    /// <summary>
    /// Settlement queries, used only by Liquidacion.
    /// </summary>
    private readonly ITmsLiquidacionService _liq;
    private readonly ITmsChoferMovilService _chofer;
    /// <summary>
    /// Registers expenses, and its static members supply the validation helpers and limits used by
    /// the handlers: text lengths, the day range and the history size.
    /// </summary>
    private readonly MovilChoferGastoServicio _gastos;
    private readonly ILogger<MovilChoferController> _log;

    public MovilChoferController(ITmsLiquidacionService liq, ITmsChoferMovilService chofer,
                                 MovilChoferGastoServicio gastos,
                                 ILogger<MovilChoferController> log)
    {
        _liq = liq;
        _chofer = chofer;
        _gastos = gastos;
        _log = log;
    }

    /// <summary>
    /// Recomputed on every read, so a handler that touches it several times parses the claims each
    /// time; 0 means there is no usable operator.
    /// </summary>
    private int Op
    {
        get
        {
            // A missing, non-numeric, zero or negative operator claim gives 0.
            if (!int.TryParse(User.FindFirst(TmsTokenClaims.OperadorId)?.Value, out int id) || id <= 0) return 0;
            // When HttpContext.Items holds no string under "Scheme", this is empty. Empty entries
            // are removed from the split below, so no claim can match and Op stays 0.
            string scheme = HttpContext.Items.TryGetValue("Scheme", out var v) ? (v as string ?? "") : "";
            // The token's scheme claim must split into exactly one word equal, ignoring case, to
            // the request's scheme. A claim such as "a b" gives two entries and is refused.
            string[] schemes = (User.FindFirst(TmsTokenClaims.Scheme)?.Value ?? "").Split(' ',
                StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            if (schemes.Length != 1 || !string.Equals(schemes[0], scheme, StringComparison.OrdinalIgnoreCase)) return 0;
            return id;
        }
    }

    /// <summary>
    /// Name recorded with a new expense: the given-name claim, else the identity name, else "app".
    /// </summary>
    private string Usuario => User.FindFirst(ClaimTypes.GivenName)?.Value ?? User.Identity?.Name ?? "app";

    private IActionResult NoChofer() => StatusCode(401, new { ok = false, error = "TOKEN_INVALIDO" });

    /// <summary>
    /// Every handler's catch block answers through this, so failures reach the app as 503 with a
    /// Spanish message instead of an exception page.
    /// </summary>
    private IActionResult Falla(string mensaje) => StatusCode(503, new { ok = false, error = mensaje });

    /// <summary>
    /// Looks the trip up through the operator from the token. Callers treat a null result as 404.
    /// </summary>
    private Task<MovilChViaje?> ViajeMioAsync(int viajeId) => _chofer.ViajeDelOperadorAsync(Op, viajeId);

    // ----- Descarga del paquete -----

    /// <summary>El viaje activo, los siguientes viajes, las unidades y los
    /// avisos del operador.</summary>
    [HttpGet("inicio")]
    public async Task<IActionResult> Inicio()
    {
        if (Op <= 0) return NoChofer();
        try
        {
            TmsChoferInicio? d = await _chofer.InicioAsync(Op);
            // The token passed, but the service found no data for that operator; this is still
            // answered as 401, with its own code.
            if (d == null) return StatusCode(401, new { ok = false, error = "OPERADOR_INVALIDO" });
            var v = d.Actual;
            object? actual = null;
            if (v != null)
            {
                // Plate of the current trip's unit, taken from the operator's unit list; it is
                // null when the unit is not in that list.
                var unidad = d.Unidades.FirstOrDefault(u => u.Id == v.UnidadId);
                var cp = d.CartaPorte;
                // cartaPorte is null when the trip has no waybill, and tienePdf is true only when
                // the waybill state begins with "Timbrad".
                actual = new
                {
                    v.Id,
                    v.Folio,
                    v.Fecha,
                    v.Estado,
                    v.Origen,
                    v.Destino,
                    v.Cliente,
                    v.DistanciaKm,
                    v.UnidadId,
                    unidadPlaca = unidad?.PlacaVM,
                    destinoNombre = d.Destino?.UbicacionNombre,
                    destinoDireccion = d.DestinoDireccion,
                    cartaPorte = cp == null ? null : new
                    {
                        folio = cp.FolioTexto,
                        estado = cp.Estado,
                        uuid = cp.Uuid,
                        tienePdf = cp.Estado.StartsWith("Timbrad")
                    },
                    eventos = d.Eventos,
                    gastos = d.Gastos,
                };
            }

            // proximos leaves out the first entry of Viajes. Each route joins origin and
            // destination with a dash and shows nulls as empty, so a null origin and destination
            // "X" give " – X".
            return Ok(new
            {
                ok = true,
                operador = new { d.Operador.Id, d.Operador.Nombre },
                viaje = actual,
                proximos = d.Viajes.Skip(1).Select(x => new { x.Id, x.Folio, x.Fecha, x.Estado, ruta = (x.Origen ?? "") + " – " + (x.Destino ?? "") }),
                unidades = d.Unidades.Select(u => new { u.Id, placa = u.PlacaVM, u.Nombre }),
                avisos = d.Avisos,
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.Inicio operador {Op}", Op);
            return Falla("No se pudo consultar el viaje.");
        }
    }

    // ----- Evento del viaje -----

    /// <summary>
    /// Registra un evento del viaje. Responde con `id` para que la app lo
    /// confirme contra la copia local.
    /// </summary>
    [HttpPost("evento")]
    public async Task<IActionResult> Evento([FromBody] MovilEventoReq req)
    {
        if (Op <= 0) return NoChofer();
        // Trimmed and upper-cased, so " carga " is stored as "CARGA". A null body or a missing
        // Tipo gives FALTA_TIPO.
        string? tipo = req?.Tipo?.Trim().ToUpperInvariant();
        if (tipo == null) return BadRequest(new { ok = false, error = "FALTA_TIPO" });
        // req cannot be null here because tipo was derived from it. Both coordinates are required,
        // while precision and date are optional.
        if (!req!.Lat.HasValue || !req.Lng.HasValue) return BadRequest(new { ok = false, error = "FALTAN_COORDENADAS" });

        try
        {
            MovilChViaje? v = await ViajeMioAsync(req.ViajeId);
            if (v == null) return NotFound(new { ok = false, error = "VIAJE_NO_ENCONTRADO" });
            // A trip in state LIQUIDADO, in any letter case, refuses new events with 409.
            if (string.Equals(v.Estado, "LIQUIDADO", StringComparison.OrdinalIgnoreCase))
                return Conflict(new { ok = false, error = "VIAJE_CERRADO" });

            // The returned id is what the app matches against its local copy.
            int id = await _chofer.RegistrarEventoAsync(v, Op, tipo, req.Lat, req.Lng, req.Precision, req.Fecha);
            return Ok(new { ok = true, id });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.Evento operador {Op}", Op);
            return Falla("No se pudo registrar el evento.");
        }
    }

    // ----- Gastos -----

    /// <summary>
    /// Gasto con foto, en multipart.
    ///
    /// `clave` (idempotencia): la misma clave dos veces devuelve el mismo
    /// gasto (`repetido: true`).
    /// </summary>
    [HttpPost("gasto")]
    [RequestSizeLimit(15_000_000)]
    public async Task<IActionResult> Gasto([FromForm] int viajeId, [FromForm] int? unidadId, [FromForm] string? concepto, [FromForm] decimal? monto, [FromForm] string? descripcion, [FromForm] string? clave, IFormFile? foto)
    {
        if (Op <= 0) return NoChofer();

        // A missing key becomes an empty string before validation.
        string cl = (clave ?? "").Trim();
        // Key, amount and photo size are checked before the photo is read. A non-null result is
        // the error code sent back with 400.
        string? invalido = MovilChoferGastoServicio.ClaveInvalida(cl, monto, foto?.Length);
        if (invalido != null) return BadRequest(new { ok = false, error = invalido });

        // Tope antes de guardar: un texto gigante no entra a la BD ni a la
        // pantalla.
        string c = MovilChoferGastoServicio.Recortar(MovilChoferGastoServicio.Recortar((concepto ?? "").Trim(), MovilChoferGastoServicio.MAX_CONCEPTO), MovilChoferGastoServicio.MAX_CONCEPTO);
        // Trimmed and capped at MAX_DESCRIPCION; the fallback keeps the description non-null.
        string d = MovilChoferGastoServicio.Recortar((descripcion ?? "").Trim(), MovilChoferGastoServicio.MAX_DESCRIPCION) ?? "";

        try
        {
            byte[]? bytes = null;
            if (foto != null)
            {
                // The whole photo is buffered in memory; the request size limit of 15,000,000
                // bytes bounds how large it can be.
                using (var ms = new MemoryStream())
                {
                    await foto.CopyToAsync(ms);
                    bytes = ms.ToArray();
                }
            }

            // The service works from the token's operator, and a trip belonging to someone else
            // comes back as ViajeAjeno. With no photo, the stored name defaults to "foto.jpg".
            MovilGastoResultado r = await _gastos.RegistrarAsync(Op, new MovilGastoPedido
            {
                ViajeId = viajeId,
                UnidadId = unidadId,
                Concepto = c,
                Monto = monto,
                Descripcion = d,
                Clave = cl,
                Foto = bytes,
                FotoTipo = foto?.ContentType ?? "",
                FotoNombre = (foto?.FileName ?? "foto.jpg").Trim()
            }, Usuario);

            switch (r.Estado)
            {
                // A repeated key answers 200 with the first expense's id, so an app retry after a
                // lost response counts as success.
                case EstadoGastoApp.Repetido:
                    return Ok(new { ok = true, id = r.Id, repetido = true });
                case EstadoGastoApp.ViajeAjeno:
                    return NotFound(new { ok = false, error = "VIAJE_NO_ENCONTRADO" });
                case EstadoGastoApp.NoEditable:
                    return Conflict(new { ok = false, error = r.Mensaje });
                case EstadoGastoApp.UnidadNoExiste:
                    return BadRequest(new { ok = false, error = "Esa unidad no existe." });
                case EstadoGastoApp.ComprobanteRechazado:
                    return BadRequest(new { ok = false, error = r.Mensaje ?? "Comprobante no válido." });
                case EstadoGastoApp.ViajeCerrado:
                    return Conflict(new { ok = false, error = "Ese viaje ya no recibe gastos." });
                // Any other state, including plain success, returns the stored id and amount, the
                // trimmed concept and the reconciled flag.
                default:
                    return Ok(new { ok = true, id = r.Id, importe = r.Importe, concepto = c, conciliado = r.Conciliado });
            }
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.Gasto operador {Op}", Op);
            return Falla("No se pudo registrar el gasto.");
        }
    }

    /// <summary>Gastos recientes del operador, para que el chofer vea que
    /// el registro entró y no lo capture dos veces.</summary>
    [HttpGet("gastos")]
    public async Task<IActionResult> Gastos([FromQuery] int dias = 60)
    {
        if (Op <= 0) return NoChofer();
        try
        {
            // The day range is clamped to 1..DiasMax. For example, dias=0 or -5 becomes 1, and a
            // value above DiasMax becomes DiasMax; the default is 60.
            var lista = await _chofer.GastosRecientesAsync(Op, Math.Clamp(dias, 1, MovilChoferGastoServicio.DiasMax));
            return Ok(new { ok = true, gastos = lista });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.Gastos operador {Op}", Op);
            return Falla("No se pudieron consultar los gastos.");
        }
    }

    /// <summary>Liquidación del operador del token: lo pendiente de pagar,
    /// los gastos que todavía no entran a un viaje y el historial.</summary>
    [HttpGet("liquidacion")]
    public async Task<IActionResult> Liquidacion()
    {
        if (Op <= 0) return NoChofer();
        try
        {
            // The four settlement queries run one after another for the same operator, with null
            // passed for the remaining parameters.
            System.Collections.Generic.List<TmsLiqViajePendiente> p = await _liq.PendientesAsync(Op, null, null);
            IEnumerable<TmsLiqGasto> sueltos = await _liq.GastosSueltosAsync(Op);
            decimal saldo = await _liq.SaldoPendienteAsync(Op);
            IEnumerable<TmsLiquidacion> hist = await _liq.ListarAsync(Op, null);

            // Only the first MaxHistorial settlements are sent, in the order ListarAsync returns
            // them.
            var historial = hist.Take(MovilChoferGastoServicio.MaxHistorial).Select(l => new
            {
                l.Id,
                l.Estado,
                l.TotalPagar,
                l.MontoViajes,
                l.GastosComprobados,
                l.Anticipos,
                l.CreatedAt,
                l.PagadaAt
            });

            // Totals come from each pending trip's pay, its approved and pending expenses, the
            // amounts of expenses outside a trip, and the previous balance. The response copies
            // the parts and the total as computed, without recomputing them here.
            var e = ReglasMovilChofer.Totales(p.Select(v => (v.Pago, v.GastosComprobados, v.GastosPorAprobar)),
                sueltos.Select(g => g.Importe), saldo);
            return Ok(new
            {
                ok = true,
                pendiente = new
                {
                    pagoViajes = e.PagoViajes,
                    reembolsos = e.Reembolsos,
                    saldoAnterior = e.SaldoAnterior,
                    total = e.Total,
                    porAprobar = e.PorAprobar,
                    viajes = p.Select(v => new { v.ViajeId, v.Folio, v.Fecha, v.Ruta, v.Estado, v.Pago, v.GastosComprobados }),
                    gastosFueraDeViaje = sueltos.Select(g => new { g.Id, g.Fecha, g.Concepto, g.Importe, g.UnidadPlaca, g.Ruta }),
                },
                liquidaciones = historial,
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.Liquidacion operador {Op}", Op);
            return Falla("No se pudo consultar la liquidación.");
        }
    }

    /// <summary>PDF de la carta porte del viaje.</summary>
    [HttpGet("carta-porte")]
    public async Task<IActionResult> CartaPorte([FromQuery] int viajeId)
    {
        if (Op <= 0) return NoChofer();
        try
        {
            MovilChViaje? v = await ViajeMioAsync(viajeId);
            // GetValueOrDefault sends a null document id and a non-positive one to the same 404,
            // which is why the ! below cannot fail.
            if (v == null || v.DocumentIdCartaPorte.GetValueOrDefault() <= 0) return NotFound(new { ok = false, error = "SIN_CARTA_PORTE" });

            string ruta = await _chofer.PdfCartaPorteAsync(v.DocumentIdCartaPorte!.Value);
            // The service returns a file path; an empty path or a file missing on disk gives
            // PDF_NO_DISPONIBLE instead of an exception.
            if (string.IsNullOrEmpty(ruta) || !System.IO.File.Exists(ruta)) return NotFound(new { ok = false, error = "PDF_NO_DISPONIBLE" });
            // The download name uses the folio, or the trip id when the folio is null; trip 42
            // with no folio gives carta-porte-42.pdf.
            return PhysicalFile(ruta, "application/pdf", "carta-porte-" + (v.Folio ?? v.Id.ToString()) + ".pdf");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilChofer.CartaPorte operador {Op}", Op);
            return Falla("No se pudo generar el PDF de la carta porte.");
        }
    }
}
