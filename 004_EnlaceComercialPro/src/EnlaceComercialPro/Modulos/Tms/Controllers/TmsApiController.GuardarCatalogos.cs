/*
 * Receives JSON bodies for drivers, route rates and vehicles, cleans each field, rejects bad or
 * duplicate records, and only then hands the record to the _flotilla or _tms service to save it.
 * Every endpoint follows the same pattern: required fields are checked first, text is trimmed and
 * limited with To, and formats and ranges are checked. Duplicate checks load the full stored list
 * from _flotilla and compare against it in memory. Failures return BadRequest or Conflict with {
 * ok = false, error }, and success returns Ok with { ok = true, id } from the service.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

// ══════════════════════════════════════════════════════════
//  API INTERNA — TMS
// ══════════════════════════════════════════════════════════

public partial class TmsApiController : ControllerBase
{
    // ══════════════════════════════════════════════════════════
    //  Endpoints CRUD (Operadores, Catálogos, Tarifas)
    // ══════════════════════════════════════════════════════════

    [HttpPost("operadores/guardar")]
    [HttpPost("operador")]
    public async Task<IActionResult> GuardarOperador([FromBody] TmsOperador? o)
    {
        // A null body and a blank Nombre get the same error, so every later step can assume o and
        // o.Nombre are present.
        if (o == null || o.Nombre.IsNullOrBlank())
            return BadRequest(new { ok = false, error = "Nombre requerido." });

        o.Nombre    = o.Nombre.Trim().To(150);
        // A null RFC becomes an empty string, so an empty RFC means "not given" and skips both the
        // format check and the duplicate check below.
        o.Rfc       = (o.Rfc ?? "").Trim().ToUpperInvariant().To(13); // CL-G: 13 cubre persona física
        if (o.Rfc.Length > 0)
        {
            // CL-F: validar formato del RFC antes de persistir (igual que Choferes).
            var rfcRes = Services.RfcValidator.Validar(o.Rfc);
            // Both an invalid RFC and one the validator marks as generic are rejected, and the
            // validator's own message is used when it has one.
            if (!rfcRes.EsValido || rfcRes.EsGenerico)
                return BadRequest(new { ok = false, error = $"RFC inválido: {(rfcRes.Mensaje ?? "Revise el formato.")}" });
        }
        o.NumLicencia = (o.NumLicencia ?? "").Trim().ToUpperInvariant().To(30);
        // An empty licence is allowed; any other value must be 6 to 25 characters after trimming,
        // upper-casing and To(30).
        if (o.NumLicencia.Length > 0 && (o.NumLicencia.Length < 6 || o.NumLicencia.Length > 25))
            return BadRequest(new { ok = false, error = "Número de licencia debe tener entre 6 y 25 caracteres (alfanumérico)." });

        // Bug J: Normalización de teléfono (solo dígitos)
        var telDig = new string((o.Telefono ?? "")!.Where(char.IsDigit).ToArray());
        // The digit count telDig is taken from the raw input, so punctuation does not count: "(55)
        // 1234-5678" gives "5512345678", 10 digits. The stored Telefono keeps its original format,
        // only trimmed and limited.
        o.Telefono = (o.Telefono ?? "").Trim().To(20);
        // A phone with no digits is accepted as empty, and 1 to 7 digits is rejected.
        if (telDig.Length > 0 && telDig.Length < 8)
            return BadRequest(new { ok = false, error = "Teléfono debe tener al menos 8 dígitos." });

        // ✔ Validaciones de dirección PF
        o.DomCp          = o.DomCp?.Trim().To(5);
        o.DomEstadoCode  = o.DomEstadoCode?.Trim().To(8);
        o.DomMunicipioCode = o.DomMunicipioCode?.Trim().To(8);
        o.DomColoniaCode = o.DomColoniaCode?.Trim().To(8);
        o.DomCalle       = o.DomCalle?.Trim().To(150);
        o.DomNumExt      = o.DomNumExt?.Trim().To(25);
        o.DomNumInt      = o.DomNumInt?.Trim().To(25);
        o.DomPais        = o.DomPais?.Trim().To(5);

        // One list of stored drivers serves both the phone check and the RFC check below.
        var duplicado = await _flotilla.ListarOperadoresAsync();
        // Stored phones are reduced to digits the same way, so "55-1234-5678" and "5512345678"
        // count as the same number.
        if (telDig.Length >= 8 && duplicado.Any(x => x.Telefono != null && new string(x.Telefono.Where(char.IsDigit).ToArray()) == telDig))
            return Conflict(new { ok = false, error = "Ya existe un operador con ese teléfono." });

        // The RFC comparison ignores case, but o.Rfc is already upper case at this point.
        if (o.Rfc.Length > 0 && duplicado.Any(x =>
            string.Equals(x.Rfc, o.Rfc, StringComparison.OrdinalIgnoreCase)))
            return Conflict(new { ok = false, error = "Ya existe un operador con ese RFC." });

        var id = await _flotilla.GuardarOperadorAsync(o);
        return Ok(new { ok = true, id });
    }

    [HttpPost("tarifas-base/guardar-completa")]
    public async Task<IActionResult> GuardarTarifaCompleta([FromBody] TmsTarifaRuta? t)
    {
        // Origin and destination are required; every other rate field is optional or has a
        // default.
        if (t == null || t.Origen.IsNullOrBlank() || t.Destino.IsNullOrBlank()) return BadRequest(new { ok=false, error="Origen y destino requeridos."});
        // The negated comparison rejects zero and negatives, and also a missing value if
        // Tarifa2026 is nullable, because a comparison with null is false.
        if (!(t.Tarifa2026 > 0)) return BadRequest(new { ok = false, error = "La tarifa 2026 es requerida y debe ser > 0 y < 24,755,684." });
        // Tarifa2025 is optional, but when present it must pass the same positive-and-upper-limit
        // test as Tarifa2026.
        if (t.Tarifa2026 > 24755684 || (t.Tarifa2025 != null && (t.Tarifa2025 <= 0 || t.Tarifa2025 > 24755684))) return BadRequest(new { ok = false, error = "La tarifa 2025 (o 2026) es requerida y debe ser > 0 y < 24,755,684." });
        // PctIncremento may be null; otherwise -100 itself is rejected while 99999 is accepted.
        if (t.PctIncremento != null && (t.PctIncremento <= -100 || t.PctIncremento > 99999)) return BadRequest(new { ok = false, error = "PctIncremento fuera de rango." });
        
        t.Origen = t.Origen.Trim().To(180);
        t.Destino = t.Destino.Trim().To(180);
        t.Canal = t.Canal.To(60);
        t.Unidad = t.Unidad.To(30);
        t.Nota = t.Nota.To(300);

        // Validación de formato de estados SAT (CVEST-XX, igual que en CP)
        // Se aceptan vacíos (opcionales) pero si tienen valor deben ser el código completo.
        if (!t.EstadoOrigen.IsNullOrBlank() && t.EstadoOrigen.NormalizarEstado(20).Length == 0)
            return BadRequest(new { ok = false, error = "El estado de origen debe estar completo en CVEST-XX (ej. MEX-DF). Usa el buscador disponible." });
        // A non-blank state must normalise to a non-empty code; a blank state is accepted as
        // optional.
        if (!t.EstadoDestino.IsNullOrBlank() && t.EstadoDestino.NormalizarEstado(20).Length == 0)
            return BadRequest(new { ok = false, error = "El estado de destino debe estar completo en CVEST-XX (ej. MEX-DF). Usa el buscador disponible." });

        // The normalised codes replace the raw input only after both checks have passed.
        t.EstadoOrigen  = t.EstadoOrigen.NormalizarEstado(20);
        t.EstadoDestino = t.EstadoDestino.NormalizarEstado(20);

        var id = await _tms.GuardarTarifaCompletaAsync(t, Usuario);
        return Ok(new { ok = true, id });
    }

    // CL-N: solo se exponen los campos legítimos de una tarifa (no se acepta Id,
    // FechaCreacion ni PctIncremento — esos se calculan / recalculan en el service).
    public record GuardarTarifaDto(
        string? Canal,
        string? Origen,
        string? Destino,
        string? Unidad,
        decimal Tarifa,
        string? EstadoOrigen,
        string? EstadoDestino
    );

    /// <summary>
    /// The record built below takes only the DTO's fields, so callers cannot set any other
    /// TmsTarifaRuta property through this endpoint.
    /// </summary>
    [HttpPost("tarifas-base/guardar")]
    [HttpPost("tarifa")]
    [HttpPost("tarifa-ruta")]
    public async Task<IActionResult> GuardarTarifa([FromBody] GuardarTarifaDto? dto)
    {
        if (dto == null || dto.Origen.IsNullOrBlank() || dto.Destino.IsNullOrBlank())
            return BadRequest(new { ok = false, error = "Origen y destino requeridos." });
        if (dto.Tarifa <= 0)
            return BadRequest(new { ok = false, error = "La tarifa debe ser mayor a 0." });
        if (dto.Tarifa > 24755684)
            return BadRequest(new { ok = false, error = "La tarifa debe ser menor a $1M MXN." });

        // The single DTO Tarifa is stored as Tarifa2026. EstadoOrigen and EstadoDestino are copied
        // as received, without the state-code check that the full endpoint applies.
        var t = new TmsTarifaRuta
        {
            Canal          = dto.Canal.To(60),
            Origen         = dto.Origen.Trim().To(180),
            Destino        = dto.Destino.Trim().To(180),
            Unidad         = dto.Unidad.To(30),
            Tarifa2026     = dto.Tarifa,
            EstadoOrigen   = dto.EstadoOrigen,
            EstadoDestino  = dto.EstadoDestino
        };

        var id = await _tms.GuardarTarifaAsync(t, Usuario);
        return Ok(new { ok = true, id });
    }

    // ── Unidades ──────────────────────────────────────────────

    [HttpPost("unidades/guardar")]
    [HttpPost("unidad")]
    // CL-K: valida placa, montos y año modelo antes de persistir.
    public async Task<IActionResult> GuardarUnidad([FromBody] TmsUnidad? u)
    {
        if (u == null || u.Nombre.IsNullOrBlank()) return BadRequest(new { ok=false, error="Nombre requerido." });

        // The vehicle weight must be above 0 and at most 999.99.
        if (u.PesoBrutoVehicular <= 0 || u.PesoBrutoVehicular > 999.99m)
            return BadRequest(new { ok = false, error = "Peso vehicular debe estar entre 0.01 y 99,999,999.99" });

        // CL-K: validar formato + unicidad de placa.
        u.PlacaVM = (u.PlacaVM ?? "").Trim().ToUpperInvariant().Replace("-", "").Replace(" ", "");
        // The plate has been upper-cased with hyphens and spaces removed, so "abc-12 3" becomes
        // "ABC123" and passes. An empty plate is allowed and skips the duplicate check.
        if (u.PlacaVM.Length > 0 && !u.PlacaVM.IsMatch(@"^[A-Z0-9]{2,15}$"))
            return BadRequest(new { ok = false, error = "La placa es inválida (letras y números, 2-15)." });

        u.Nombre          = u.Nombre.Trim().To(150);
        u.ConfigVehicular = (u.ConfigVehicular ?? "").Trim().ToUpperInvariant().To(8);
        u.PermSCT         = (u.PermSCT ?? "").Trim().ToUpperInvariant().To(8);
        u.NumPermisoSCT   = u.NumPermisoSCT?.Trim().To(30);
        u.AseguraRespCivil= u.AseguraRespCivil?.Trim().To(150);
        u.PolizaRespCivil = u.PolizaRespCivil?.Trim().To(60);

        // The plate is compared exactly and ordinally; this works because the input is normalised
        // above into the same form as the stored plates.
        if (u.PlacaVM.Length > 0 &&
            (await _flotilla.ListarUnidadesAsync()).Any(x => x.PlacaVM == u.PlacaVM))
            return Conflict(new { ok = false, error = $"Ya existe la placa {u.PlacaVM}." });

        // Unlike the other optional fields, PrimaSeguro must be positive, so a vehicle with no
        // premium is rejected.
        if (u.PrimaSeguro <= 0 || u.PrimaSeguro > 99_999_999m)
            return BadRequest(new { ok = false, error = "Prima de seguro fuera de rango." });

        // CL-K: un año modelo fuera de rango se descarta antes de persistir.
        if (u.AnioModeloVM.HasValue && (u.AnioModeloVM < 1980 || u.AnioModeloVM > 2100))
            u.AnioModeloVM = null;

        // A model year outside 1980 to 2100, such as 1975, has already been set to null, so the
        // vehicle is saved without a year instead of being rejected.
        var id = await _flotilla.GuardarUnidadAsync(u);
        return Ok(new { ok = true, id });
    }
}
