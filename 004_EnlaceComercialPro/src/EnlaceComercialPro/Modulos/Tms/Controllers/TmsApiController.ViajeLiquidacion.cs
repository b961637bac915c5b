/*
 * Saves a freight trip by rebuilding every amount on the server and then optionally replacing the
 * price with the client's contract rate; it also exposes thin endpoints that hand settlement
 * creation, trip deletion and marking settlements as paid to _liq. GuardarViaje reads a quote from
 * IMemoryCache under CotizarViajeApiController.TmsPrefix plus the upper-cased quote id. The route,
 * distance, tolls and fuel come from that quote, and then TmsReglas.Proyeccion is run twice
 * against the config from _tms. The quote entry is removed only after _tms.GuardarViajeAsync
 * succeeds, so any rejection leaves it cached for a retry. Every endpoint answers with the { ok,
 * ... } shape and a 400 carrying the error text on failure.
 */
using System.Collections.Concurrent;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// API del módulo TMS (transporte por tarifa). Contrato JSON con el mismo
/// formato <c>{ ok, ... }</c> que el resto de las APIs del proyecto.
///
/// Antiforgery se valida en los métodos que cambian estado
/// (POST/PATCH/PUT/DELETE); las rutas GET quedan exentas.
/// </summary>
public partial class TmsApiController : ControllerBase
{
    // Cotizaciones cuyo guardado está en curso; una misma cotización no se guarda dos veces a la vez.
    private static readonly ConcurrentDictionary<string, byte> _cotizEnGuardado = new(StringComparer.Ordinal);
    /// <summary>
    /// Guarda un viaje. La proyección se RECALCULA AQUÍ, en el servidor, a
    /// partir de la cotización guardada en caché; nunca se confía en los montos
    /// que mande el cliente (sin cotización en caché se rechaza).
    ///
    /// Del cliente sólo se toman la cabecera operativa, el margen (acotado),
    /// el operador y si se quiere usar la tarifa del cliente. Precio: la
    /// TARIFA del cliente si se pidió y hay una coincidencia exacta; si no,
    /// el del motor.
    /// </summary>
    [HttpPost("viaje")]
    [AutoValidateAntiforgeryToken]
    public async Task<IActionResult> GuardarViaje([FromBody] TmsViaje? v, [FromServices] IMemoryCache cache)
    {
        // A missing or unparseable body is rejected before the cache is touched.
        if (v == null) return BadRequest(new { ok = false, error = "Datos requeridos." });

        // ---- la cotización de la caché es la única fuente de cálculo ----
        var cotizId = (v.CotizacionId ?? "").Trim().ToUpperInvariant();
        // The quote id is trimmed and upper-cased before lookup, so "abc1 " and "ABC1" hit the
        // same entry; an empty id, a missing entry, or an entry stored for a different
        // User.Identity.Name (ordinal, case-sensitive compare) all give the same rejection.
        if (cotizId.Length == 0 || !cache.TryGetValue(CotizarViajeApiController.TmsPrefix + cotizId,
                out CotizacionGuardada? cachilla)
            || cachilla == null
            || !string.Equals(cachilla.Usuario, User?.Identity?.Name ?? "", StringComparison.Ordinal))
            return BadRequest(new { ok = false, error = "No hay una cotización reciente que guardar. Calcula el viaje." });

        // Los datos del trayecto vienen de la caché: el cliente no los manda
        v.Origen = cachilla.Origen;
        // These assignments overwrite whatever the browser put in the route, vehicle and cost
        // fields, so the checks below only ever see cached values.
        v.Destino = cachilla.Destino;
        v.VehiculoNombre = cachilla.Vehiculo;
        v.VehiculoCodigo = cachilla.VehiculoCodigo;
        v.DistanciaKm = cachilla.DistanciaKm;
        v.IdaYVuelta = cachilla.IdaYVuelta;
        v.Tiempo = cachilla.Tiempo;
        v.ProyPeajes = cachilla.Peajes;
        v.ProyCombustible = cachilla.Combustible;
        // En una cotización por TARIFA la referencia se normaliza.
        if (string.Equals(cachilla.Fuente, "TARIFA", StringComparison.OrdinalIgnoreCase))
            v.Referencia = TmsReglas.MayusTodos(
                TmsReglas.EnsureReferenciaReal((v.Referencia ?? "").Trim(), "TARIFA CLIENTE"));

        // Tolls and fuel must each fall within 0 to 5000 inclusive; anything outside asks the user
        // to recalculate instead of saving.
        if (v.ProyPeajes < 0m || v.ProyPeajes > 5000m || v.ProyCombustible < 0m || v.ProyCombustible > 5000m)
            return BadRequest(new { ok = false, error = "Peajes y combustible ausentes u ofensivos. Recalcula el viaje." });

        if (v.DistanciaKm < 0m || v.DistanciaKm > 5000m)
            return BadRequest(new { ok = false, error = "Distancia ausente u ofensiva. Recalcula el viaje." });
        // An out-of-range vehicle code is cleared rather than rejected, so the save continues
        // without one.
        if (v.VehiculoCodigo is < 0 or > 2) v.VehiculoCodigo = null;   // no existe el 3

        // The client margin is clamped rather than rejected, for example 2.7 becomes 2 and -0.1
        // becomes 0, and the clamped value is written back to the trip.
        var margenPct = Math.Min(2m, Math.Max(0m, v.MargenPct));   // fracción acotada a 0-2
        v.MargenPct = margenPct;
        var cfg = await _tms.GetConfigAsync();
        // This first projection serves only as a reference fuel figure for the range check below;
        // its other amounts are discarded.
        var proy = TmsReglas.Proyeccion(v, cfg, margenPct);
        // El combustible guardado debe caer dentro del rango que acepta el
        // motor respecto del que calcula la proyección; si no, se re-cotiza.
        var cobroWs = Math.Round(proy.Combustible * 0.4m, 2, MidpointRounding.AwayFromZero);
        // The cached fuel is accepted between 0.4 and 2.5 times the projected fuel, so a
        // projection of 1000 accepts 400 through 2500, both ends inclusive.
        var cobroHist = Math.Round(proy.Combustible * 2.5m, 2, MidpointRounding.AwayFromZero);
        if (v.ProyCombustible < cobroWs || v.ProyCombustible > cobroHist)
            return BadRequest(new { ok = false, error = "El combustible cambió: calcula el viaje de nuevo." });
        // Registro final: mismo motor, forzando el combustible de la cotización.
        proy = TmsReglas.Proyeccion(v, cfg, margenPct, forzarCombustible: v.ProyCombustible);
        // Operator, per-diem and fixed cost come from the second projection, which used the cached
        // fuel, while tolls and fuel stay as taken from the quote.
        v.ProyOperador = proy.Operador;
        v.ProyViaticos = proy.Viaticos;
        v.ProyCostoFijo = proy.CostoFijo;
        v.ProyOtros = 0;
        // Other costs are forced to zero, so the subtotal is the sum of the five remaining
        // components.
        v.ProySubtotal = R2(v.ProyPeajes + v.ProyCombustible + v.ProyOperador + v.ProyViaticos + v.ProyCostoFijo + v.ProyOtros);
        // MargenPct is a fraction, so a subtotal of 2000 with 0.25 gives a margin of 500 and a
        // total of 2500.
        v.ProyMargen = R2(v.ProySubtotal * margenPct);
        v.ProyTotal = R2(v.ProySubtotal + v.ProyMargen);

        // ---- precio: TARIFA del cliente o lo que mande el motor ----
        v.PrecioFuente = CotizarViajeApiController.FuentePrecioMotor;
        if (v.UsarTarifa)
        {
            // The rate lookup uses the states and vehicle code stored in the quote, not values
            // from the request.
            var m = await _tms.BuscarTarifaAsync(v.Origen, v.Destino, cachilla.EstadoOrigen, cachilla.EstadoDestino, cachilla.VehiculoCodigo);
            // A rate replaces the engine price only when it is found, exact, not flagged for
            // review, and between 0 and 5000; otherwise PrecioFuente stays as the engine source.
            if (m != null && m.Encontrada && m.Exacta && !m.Revisar
                && m.Tarifa is > 0m and <= 5000m)
            {
                var tarifa = R2(m.Tarifa.Value);
                // In percentage-operator mode, with a percentage strictly between 0 and 1, the
                // operator pay is recomputed from the rate, so a rate of 3000 at 0.25 gives 750,
                // and the subtotal is rebuilt.
                if (cfg.OperadorPorcentaje && cfg.PctOperador > 0m && cfg.PctOperador < 1m)
                {
                    v.ProyOperador = R2(cfg.PctOperador * tarifa);
                    v.ProySubtotal = R2(v.ProyPeajes + v.ProyCombustible + v.ProyOperador + v.ProyViaticos + v.ProyCostoFijo + v.ProyOtros);
                }
                v.ProyTotal = tarifa;
                // El margen queda como residuo de la tarifa.
                v.ProyMargen = R2(tarifa - v.ProySubtotal);
                v.PrecioFuente = CotizarViajeApiController.FuentePrecioTarifa;
            }
        }
        v.UsarTarifa = false;   // lo que interesa son los números resultantes aquí arriba
        // The 5000 ceiling applies to the final total whether it came from the engine or from the
        // rate.
        if (v.ProyTotal > 5000m)
            return BadRequest(new { ok = false, error = "El total resultó inválido." });

        // El nombre del cliente sale del catálogo vivo, no del navegador.
        if (v.ClienteBEID is > 0L)
        {
            // A null name means the client is not in the live catalog, and the save stops there.
            var nombreCliente = await _tms.NombreClienteVivoAsync(v.ClienteBEID.Value);
            if (nombreCliente == null) return BadRequest(new { ok = false, error = "El cliente no está disponible. Elige otro." });
            v.Cliente = TmsReglas.Trunc(nombreCliente, 120);
        }

        // This uses the same condition as the rate branch, so the stored percentage is 0 whenever
        // percentage mode is off or out of range.
        v.PagoOperadorPct = cfg.OperadorPorcentaje && cfg.PctOperador > 0m && cfg.PctOperador < 1m ? cfg.PctOperador : 0m;
        v.Estado = EstadosViaje.Registrado;          // el alta nace siempre registrada; quién la escribe sale de la sesión
        v.LiquidacionId = null;                      // esto lo pone liquidar, no el navegador
        // Zero or negative operator ids are treated as no operator, which skips the lookup.
        if (v.OperadorId is <= 0) v.OperadorId = null;
        if (v.OperadorId != null)
        {
            // Un operador inactivo o borrado no se asigna.
            var op = await _flotilla.ObtenerOperadorAsync(v.OperadorId.Value);
            // Driver name and phone are copied from the operator record, replacing anything the
            // request sent.
            if (op == null || !op.Activo) return BadRequest(new { ok = false, error = "El operador no está disponible. Elige otro." });
            v.ChoferNombre = op.Nombre;
            v.ChoferTelefono = op.Telefono;
        }
        // Truncation runs after every override, so values from the cache and the catalogs are also
        // held to the column lengths.
        v.Folio = TmsReglas.Trunc(v.Folio, 40);
        v.Cliente = TmsReglas.Trunc(v.Cliente, 120);
        v.Referencia = TmsReglas.Trunc(v.Referencia, 120);
        v.Origen = TmsReglas.Trunc(v.Origen, 120);
        v.Destino = TmsReglas.Trunc(v.Destino, 120);
        v.VehiculoNombre = TmsReglas.Trunc(v.VehiculoNombre, 60);
        v.Tiempo = TmsReglas.Trunc(v.Tiempo, 30);
        v.ChoferNombre = TmsReglas.Trunc(v.ChoferNombre, 100);
        v.ChoferTelefono = TmsReglas.Trunc(v.ChoferTelefono, 40);

        // El usuario sale de la sesión: lo que mande el navegador se ignora.
        var claveCotiz = CotizarViajeApiController.TmsPrefix + cotizId;
        if (!_cotizEnGuardado.TryAdd(claveCotiz, 0))
            return BadRequest(new { ok = false, error = "No hay una cotización reciente que guardar. Calcula el viaje." });
        try
        {
            if (!cache.TryGetValue(claveCotiz, out _))
                return BadRequest(new { ok = false, error = "No hay una cotización reciente que guardar. Calcula el viaje." });
            var id = await _tms.GuardarViajeAsync(v, Usuario);
            // The entry is removed only after a successful save, so the same quote cannot be saved
            // twice.
            cache.Remove(claveCotiz);
            return Ok(new { ok = true, id, precioFuente = v.PrecioFuente, proyTotal = v.ProyTotal });
        }
        finally
        {
            _cotizEnGuardado.TryRemove(claveCotiz, out _);
        }
    }

    /// <summary>
    /// Crea una liquidación de viajes con los datos recibidos y responde su id.
    /// </summary>
    [HttpPost("liquidaciones")]
    [HttpPost("liquidacion")]
    [RequiresPermission("TMS_Liquidar")]
    [AutoValidateAntiforgeryToken]
    public async Task<IActionResult> CrearLiquidacion([FromBody] TmsLiquidacionCrear? dto)
    {
        if (dto == null) return BadRequest(new { ok = false, error = "Datos requeridos." });
        // All validation happens in _liq; its error text is returned to the client unchanged.
        var (ok, error, id) = await _liq.CrearAsync(dto, Usuario);
        return ok ? Ok(new { ok = true, id }) : BadRequest(new { ok = false, error });
    }

    /// <summary>
    /// Elimina un viaje guardado.
    /// </summary>
    [HttpDelete("liquidacion/{id:int}")]
    [RequiresPermission("TMS_Liquidar")]
    [AutoValidateAntiforgeryToken]
    public async Task<IActionResult> EliminarViaje(int id)
    {
        // The outcome and the error text come entirely from _liq.EliminarAsync.
        var (ok, error) = await _liq.EliminarAsync(id);
        return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error });
    }

    /// <summary>
    /// Marca una liquidación como pagada.
    /// </summary>
    [HttpPatch("liquidaciones/{id:int}/estado")]
    [HttpPost("liquidacion/{id:int}/pagar")]
    [RequiresPermission("TMS_Liquidar")]
    [AutoValidateAntiforgeryToken]
    public async Task<IActionResult> MarcarLiquidacion(int id)
    {
        // Usuario is passed along with the id, and any failure reported by _liq becomes a 400.
        var (ok, error) = await _liq.MarcarPagadaAsync(id, Usuario);
        return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error });
    }
}
