/*
 * Prices truck freight through ICotizadorFletesService and offers city and vehicle lookups.
 * Cotizar checks and normalizes the request, then calls the service. On success it gives the quote
 * a random ID and stores a summary in the shared IMemoryCache under that ID. The lookups pass
 * their input to the service and reshape the result into small anonymous objects.
 */
using System.Security.Cryptography;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// The policy, module and permission attributes apply to every action below.
/// </summary>
[Route("api/fletes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_TMS", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("TMS")]
public class FletesController : ControllerBase
{
    private readonly ICotizadorFletesService _cotizador;
    private readonly IMemoryCache _cache;

    public FletesController(ICotizadorFletesService cotizador, IMemoryCache cache)
    {
        _cotizador = cotizador;
        _cache = cache;
    }

    [HttpPost("cotizar")]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Cotizar([FromBody] CotizacionFleteRequest req)
    {
        if (req == null) return BadRequest(new { ok = false, error = "Solicitud vacia" });
        // Clamps de seguridad: los parametros HTTP nulos (o 0) deben caer en los defaults de negocio
        if (req.RendimientoKmL is <= 0) req.RendimientoKmL = null;
        // Zero or negative yield was turned into null just above, and null matches no relational
        // pattern, so only real values are range-checked: 0.5 is rejected, while 0 reaches the
        // service as null.
        if (req.RendimientoKmL is < 1 or > 365) return BadRequest(new { ok = false, error = "Rendimiento fuera de rango" });
        // A null margin passes untouched, and 0 is a valid margin here.
        if (req.MargenPct is < 0 or > 200) return BadRequest(new { ok = false, error = "Margen fuera de rango" });
        if (req.DistanciaKmManual is <= 0) req.DistanciaKmManual = null;
        // Same null-first order as the yield: 0 means no manual distance, and 25000 is rejected.
        if (req.DistanciaKmManual is < 1 or > 20000) return BadRequest(new { ok = false, error = "Distancia manual fuera de rango" });
        if (req.PeajeManual is < 0 or > 100000) return BadRequest(new { ok = false, error = "Peajes fuera de rango" });

        var r = await _cotizador.CotizarAsync(req);
        if (r.Ok)
        {
            // id de cotizacion + trazabilidad: a quien, cuando, de->a, camion, costos
            r.CotizacionId = RandomNumberGenerator.GetInt32(100000000, 1000000000).ToString();
            // Tolls and fuel are stored as sums of the matching breakdown lines, not as single
            // fields of the result.
            _cache.Set("fletes:cot:" + r.CotizacionId, new CotizacionGuardada
            {
                Usuario = User?.Identity?.Name ?? "",
                Origen = r.Origen ?? "",
                Destino = r.Destino ?? "",
                Vehiculo = r.Vehiculo ?? "",
                VehiculoCodigo = req.Vehiculo,
                DistanciaKm = r.DistanciaKm,
                IdaYVuelta = r.IdaYVuelta,
                Tiempo = r.Tiempo ?? "",
                Peajes = Sum("Peajes", r),
                Combustible = Sum("Combustible", r),
                Fuente = r.FuenteRuta ?? "",
                EstadoOrigen = req.EstadoOrigen ?? "",
                EstadoDestino = req.EstadoDestino ?? ""
            }, TimeSpan.FromDays(365));
        }
        // Failed quotes still return the full result body, with status 422.
        return r.Ok ? Ok(r) : StatusCode(422, r);
    }

    [HttpGet("ciudades/{estado}")]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Ciudades(string estado)
    {
        var lista = await _cotizador.CiudadesDeEstadoAsync(estado);
        // Each pair's key becomes codigo and its value nombre.
        return Ok(lista.ConvertAll(kv => new { codigo = kv.Key, nombre = kv.Value }));
    }

    [HttpGet("buscar-ciudad")]
    public async Task<IActionResult> BuscarCiudad([FromQuery] string q)
    {
        // A missing q reaches the service as an empty string.
        var lista = await _cotizador.BuscarCiudadAsync(q ?? "");
        return Ok(lista.ConvertAll(c => new { ciudad = c.Ciudad, estado = c.Estado, estadoCodigo = c.EstadoCodigo }));
    }

    [HttpGet("vehiculos")]
    public IActionResult Vehiculos() => Ok(new[]
    {
        new { codigo = 2, nombre = "Sencillo (2 ejes, ~5 tons)" },
        new { codigo = 5, nombre = "Rabón (3 ejes)" },
        new { codigo = 9, nombre = "Doble TRS — 3 ejes + 2 ejes (estándar)" },
        new { codigo = 10, nombre = "Nafta — 2 ejes + 2 ejes (C2R2)" },
        new { codigo = 11, nombre = "Full — 3 ejes + 3 ejes" },
        new { codigo = 12, nombre = "Pesado — 3 ejes + 4 ejes" },
        new { codigo = 13, nombre = "Pesado — 3 ejes + 5 ejes" },
        new { codigo = 14, nombre = "Pesado — 3 ejes + 6 ejes" },
        new { codigo = 15, nombre = "Full — 5 ejes" },
        new { codigo = 16, nombre = "Full — 6 ejes" },
        new { codigo = 6,  nombre = "Torton (2 ejes pesado)" },
        new { codigo = 7,  nombre = "Tractocamión sola" },
        new { codigo = 8,  nombre = "Tractocamión con remolques (TT)" },
    });

    /// <summary>
    /// Adds the Importe of every line whose Concepto starts with k, ignoring case, so "Peajes
    /// caseta" and "PEAJES" both count; null concepts never match, and no match gives 0.
    /// </summary>
    private static decimal Sum(string k, CotizacionFleteResult r) => r.Conceptos.Where(c => (c.Concepto ?? "").StartsWith(k, StringComparison.OrdinalIgnoreCase)).Sum(c => c.Importe);
}
