/*
 * Quotes a freight trip. CotizarAsync loads TmsConfig, then builds a route either from the
 * request's manual distance and toll or from the Sibuac client. It passes that route to
 * CalcularFlete, which turns distance, tolls and config rates into cost lines for tolls, fuel,
 * operator, per diem and fixed cost, then adds margin and derives the total and cost per km.
 * CalcularProyeccionViaje applies the same cost formulas to a stored trip, but builds no cost
 * lines and no total. City queries pass straight through to the Sibuac client.
 */
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Cotización de fletes en el servidor: obtiene la ruta (distancia manual o consulta a Sibuac) y
/// proyecta peaje, combustible, operador, viáticos, costo fijo, margen y total.
/// </summary>
public sealed partial class CotizadorFletesService : ICotizadorFletesService
{
    private readonly ITmsService           _tms;
    private readonly ISibuacCliente        _sibuac;

    public CotizadorFletesService(ITmsService tms, ISibuacCliente sibuac)
    {
        _tms      = tms;
        _sibuac   = sibuac;
    }

    public async Task<CotizacionFleteResult> CotizarAsync(CotizacionFleteRequest req)
    {
        // Config is read before branching because both the manual path and the Sibuac path price
        // with it.
        var cfg = await _tms.GetConfigAsync();
        // Si trae distancia manual, se usa y se omite Sibuac.
        if (req.DistanciaKmManual is > 0)
        {
            // A positive manual distance skips the external lookup. A missing manual toll counts
            // as zero, and travel time is left empty.
            var ruta = new RutaSibuac
            {
                Origen  = req.CiudadOrigen,
                Destino = req.CiudadDestino,
                DistanciaKm  = req.DistanciaKmManual.Value,
                PeajeTotal   = req.PeajeManual ?? 0m,
                Tiempo       = "",
            };
            var resManual = CalcularFlete(ruta, req, cfg);
            resManual.FuenteRuta = "automapas";
            return resManual;
        }

        var consulta = await _sibuac.RutaAsync(new SolicitudRutaSibuac(
            req.EstadoOrigen, req.CiudadOrigen, req.EstadoDestino, req.CiudadDestino,
            req.Vehiculo, req.Detallada));
        // A failed lookup returns Ok=false with the client's error and no cost lines, so nothing
        // is priced.
        if (consulta.Ruta is null) return new CotizacionFleteResult { Ok = false, Error = consulta.Error };

        var res = CalcularFlete(consulta.Ruta, req, cfg);
        res.FuenteRuta = consulta.Fuente;
        return res;
    }

    /// <summary>
    /// City queries are forwarded to the Sibuac client with no extra handling.
    /// </summary>
    public Task<List<KeyValuePair<int, string>>> CiudadesDeEstadoAsync(string estado)
        => _sibuac.CiudadesDeEstadoAsync(estado);

    public Task<List<CiudadNac>> BuscarCiudadAsync(string? q, int max = 20)
        => _sibuac.BuscarCiudadAsync(q, max);

    /// <summary>
    /// Proyección del flete. Peaje y combustible se expresan sin su IVA acreditable; combustible:
    /// magna o diésel según el vehículo; operador: % del flete o sueldo diario; viáticos por días de
    /// viaje; costo fijo por km. Si <paramref name="req"/> trae <c>RendimientoKmL</c> o
    /// <c>MargenPct</c>, los usa en lugar de los de TmsConfig.
    /// </summary>
    private CotizacionFleteResult CalcularFlete(RutaSibuac ruta, CotizacionFleteRequest req, TmsConfig cfg)
    {
        bool idaYVuelta = req.IdaYVuelta;
        // A round trip doubles both km and tolls: 500 km one way gives kmLigero 1000.
        decimal factor = idaYVuelta ? 2m : 1m;
        decimal kmLigero = ruta.DistanciaKm * factor;

        // Los costos (peaje y combustible) se expresan sin su IVA acreditable.
        decimal baseIva   = TmsService.TasaIvaValida(cfg);
        decimal mult      = 1m + baseIva;

        // Dividing by 1 plus the cost VAT rate removes the tax already inside the price. With a
        // rate of 0.16, 1160 in tolls becomes 1000.
        decimal peajeBase  = Redondear2(ruta.PeajeTotal * factor / mult);

        // Rendimiento de la solicitud o, si no se mandó, el del tipo de vehículo (TmsConfig.RendXxx).
        decimal rendimiento = req.RendimientoKmL ?? (req.Vehiculo >= 12 ? cfg.RendPesado
                                                   : req.Vehiculo >= 9  ? cfg.RendCamion
                                                   :                      cfg.RendLigero);
        // Codes below 9 price magna and codes 9 and above price diesel. The yield above further
        // splits 9–11 from 12 and up.
        decimal precioLitro = req.Vehiculo < 9 ? cfg.PrecioMagna : cfg.PrecioDiesel;
        // A zero or negative yield gives zero litres instead of a division by zero.
        decimal litros      = rendimiento > 0 ? kmLigero / rendimiento : 0m;
        decimal combustible = Redondear2(litros * precioLitro / mult);

        // Travel days round up and are at least one: 950 km at 400 km/day gives 3 days. With no
        // km/day rate, the trip counts as one day.
        decimal dias      = cfg.KmPorDiaOperador > 0 ? Math.Max(1m, Math.Ceiling(kmLigero / cfg.KmPorDiaOperador)) : 1m;
        decimal viaticos  = Redondear2(cfg.ViaticosPorDia * dias);
        decimal costoFijo = Redondear2(cfg.CostoFijoPorKm * kmLigero);
        decimal margenPct = req.MargenPct ?? cfg.MargenPct;

        decimal operador;
        string txtOp;
        if (cfg.OperadorPorcentaje && cfg.PctOperador > 0m && cfg.PctOperador < 1m)
        {
            // El operador cobra su % sobre el flete que lo incluye: la base se despeja del divisor.
            decimal baseCostos   = peajeBase + combustible + viaticos + costoFijo;
            // Solves operador = pct × (costs + operador) × (1 + margin). With pct 0.10, margin
            // 0.20 and costs 1000, the divisor is 0.88, the base 1363.64 and the operator 136.36,
            // so the operator ends at 10 % of the final total.
            decimal divisor      = 1m - cfg.PctOperador * (1m + margenPct);
            // At a divisor of 0.01 or less the gross-up is dropped, which avoids dividing by a
            // tiny or negative number. The operator then gets pct of costs plus margin only.
            decimal baseOperador = divisor > 0.01m
                ? baseCostos * (1m + margenPct) / divisor
                : baseCostos * (1m + margenPct);
            operador = Redondear2(cfg.PctOperador * baseOperador);
            txtOp = $"{cfg.PctOperador:P0} de la base del flete";
        }
        else
        {
            // Daily pay uses the same rounded-up day count as per diem.
            operador = Redondear2(cfg.SueldoOperadorDia * dias);
            txtOp = $"{dias:N0} días × ${cfg.SueldoOperadorDia:N2}";
        }

        var res = new CotizacionFleteResult
        {
            Ok             = true,
            Origen         = ruta.Origen,
            Destino        = ruta.Destino,
            Vehiculo       = DescribirVehiculo(req.Vehiculo),
            DistanciaKm    = ruta.DistanciaKm,
            Tiempo         = ruta.Tiempo,
            PeajeTotal     = ruta.PeajeTotal,
            IdaYVuelta     = idaYVuelta,
            Tramos         = ruta.Tramos,
            TasaIvaCostos  = baseIva,
        };
        // Shared VAT note for the toll and fuel details; a rate of 0.16 prints as "16 %".
        string notaIva = $"sin IVA acreditable ({baseIva * 100m:0.##} %)";

        // The toll detail counts route sections with a toll above zero. For round trips it shows a
        // "× 2" label rather than doubling that count.
        res.Conceptos.Add(new ConceptoFleteDto
        {
            Concepto = "PEAJES",
            Importe  = peajeBase,
            Detalle  = $"{ruta.Tramos.Count(t => t.Peaje > 0)} casetas{(idaYVuelta ? " × 2 viaje" : "")}, {notaIva}",
        });
        res.Conceptos.Add(new ConceptoFleteDto
        {
            Concepto = "COMBUSTIBLE",
            Importe  = combustible,
            Detalle  = $"{litros:N1} L × ${precioLitro:N2} ({rendimiento:N1} km/L), {notaIva}",
        });
        res.Conceptos.Add(new ConceptoFleteDto
        {
            Concepto = "OPERADOR",
            Importe  = operador,
            Detalle  = txtOp,
        });

        // Per diem and fixed cost are listed only when positive, while tolls, fuel and operator
        // are always listed, even at zero.
        if (viaticos > 0)
        {
            res.Conceptos.Add(new ConceptoFleteDto
            {
                Concepto = "VIÁTICOS",
                Importe  = viaticos,
                Detalle  = $"{dias:N0} días × ${cfg.ViaticosPorDia:N2}",
            });
        }

        if (costoFijo > 0)
        {
            res.Conceptos.Add(new ConceptoFleteDto
            {
                Concepto = "COSTO FIJO",
                Importe  = costoFijo,
                Detalle  = $"{kmLigero:N0} km × ${cfg.CostoFijoPorKm:N2}",
            });
        }

        // Subtotal sums the already rounded line amounts, so margin and total are computed from
        // two-decimal values.
        res.Subtotal   = Redondear2(res.Conceptos.Sum(c => c.Importe));
        res.Margen     = Redondear2(res.Subtotal * margenPct);
        res.Total      = Redondear2(res.Subtotal + res.Margen);
        // Costo por km: el Total del flete ÷ los km del viaje completo (×2 si ida y vuelta).
        decimal kmTotales = idaYVuelta ? ruta.DistanciaKm * 2m : ruta.DistanciaKm;
        // A zero distance gives a cost per km of 0 rather than a division error.
        res.CostoPorKm = kmTotales > 0 ? Redondear2(res.Total / kmTotales) : 0m;
        return res;
    }

    /// <summary>
    /// Proyección de un viaje con los MISMOS factores que la cotización del flete: combustible sin
    /// IVA, viáticos por días, costo fijo por km y operador por % o sueldo diario. Estática para
    /// poder invocarla con los datos del viaje, sin duplicar la lógica.
    /// </summary>
    public static ProyeccionViajeServidor CalcularProyeccionViaje(
        TmsViaje v, TmsConfig cfg, decimal margenPct, decimal? combustibleUsado = null)
    {
        var p = new ProyeccionViajeServidor();
        // A null trip or null config returns an empty projection.
        if (v == null || cfg == null) return p;

        // A trip without a vehicle code is priced as code 12, with heavy-vehicle yield and diesel.
        int    veh    = v.VehiculoCodigo ?? 12;
        bool   ida    = v.IdaYVuelta;
        decimal factor = ida ? 2m : 1m;
        decimal kmLigero = v.DistanciaKm * factor;
        // Stored projected tolls are used as they are: neither the round-trip factor nor the VAT
        // division is applied here.
        decimal peajes = v.ProyPeajes;
        decimal mult   = 1m + TmsService.TasaIvaValida(cfg);

        decimal rendimiento  = veh >= 12 ? cfg.RendPesado
                             : veh >= 9  ? cfg.RendCamion
                             :             cfg.RendLigero;
        decimal precioCombustible = veh < 9 ? cfg.PrecioMagna : cfg.PrecioDiesel;
        decimal combustibleBase = Redondear2((rendimiento > 0 ? kmLigero / rendimiento : 0m) * precioCombustible / mult);
        // A supplied fuel amount replaces the computed one only inside the operator percentage
        // base. p.Combustible still reports the computed value.
        decimal combustible   = combustibleUsado ?? combustibleBase;

        decimal dias      = cfg.KmPorDiaOperador > 0 ? Math.Max(1m, Math.Ceiling(kmLigero / cfg.KmPorDiaOperador)) : 1m;
        decimal viaticos  = Redondear2(cfg.ViaticosPorDia * dias);
        decimal costoFijo = Redondear2(cfg.CostoFijoPorKm * kmLigero);

        decimal operador;
        if (cfg.OperadorPorcentaje && cfg.PctOperador > 0m && cfg.PctOperador < 1m)
        {
            decimal baseCostos   = peajes + combustible + viaticos + costoFijo;
            decimal divisor      = 1m - cfg.PctOperador * (1m + margenPct);
            decimal baseOperador = divisor > 0.01m
                ? baseCostos * (1m + margenPct) / divisor
                : baseCostos * (1m + margenPct);
            operador = Redondear2(cfg.PctOperador * baseOperador);
        }
        else
        {
            operador = Redondear2(cfg.SueldoOperadorDia * dias);
        }

        p.Operador    = operador;
        p.Viaticos    = viaticos;
        p.CostoFijo   = costoFijo;
        p.Combustible = combustibleBase;
        p.Dias        = dias;
        p.KmTotales   = kmLigero;
        return p;
    }

    #region Refactor

    /// <summary>
    /// Rounds halves away from zero, so 2.345 becomes 2.35 rather than 2.34.
    /// </summary>
    private static decimal Redondear2(decimal v) => Math.Round(v, 2, MidpointRounding.AwayFromZero);

    /// <summary>
    /// Codes with no entry, such as 3 and 4, are shown as "Código n".
    /// </summary>
    private static string DescribirVehiculo(int codigo) => codigo switch
    {
        1 => "Sencillo", 2 => "Full", 5 => "Rabón", 6 => "Torton", 7 => "Camioneta",
        8 => "Sencillo Torton", 9 => "Torton Full", 10 => "Rabón Torton", 11 => "Camioneta Torton",
        12 => "Sencillo Tortón Full", 13 => "Rabón Tortón Full", 14 => "Sencillo Rabón", 15 => "Sencillo Rabón Tortón",
        16 => "Sencillo Rabón Tortón Full", _ => $"Código {codigo}",
    };

    #endregion
}
