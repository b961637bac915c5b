/*
 * Piece of TmsApiController with what its other pieces share and that stood only in the older copy
 * (TmsApiController.cs, left out of the build): the services, the constructor, the session user,
 * the permission check and the two refusal answers, and the GET permisos action. The permission
 * check follows RequiresPermissionAttribute: administrative roles pass, otherwise the permission
 * must be in the session's comma-separated "permisos" claim. Estado (POST viaje/{id}/estado, the
 * older flags form of the trip state) is moved here from that copy, the one action no built piece
 * served.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class TmsApiController
{
    private readonly ITmsService _tms;
    private readonly ITmsConciliacionService _concilia;
    private readonly ITmsAdjuntoService _adjunto;
    private readonly ITmsFlotillaService _flotilla;
    private readonly ITmsLiquidacionService _liq;   // liquidación / viáticos

    public TmsApiController(ITmsService tms, ITmsConciliacionService concilia,
                            ITmsAdjuntoService adjunto, ITmsFlotillaService flotilla,
                            ITmsLiquidacionService liq)
    {
        _tms = tms;
        _concilia = concilia;
        _adjunto = adjunto;
        _flotilla = flotilla;
        _liq = liq;
    }

    // Usuario autenticado del ERP — se persiste en usrCreo/usrModifico.
    private string Usuario => User?.Identity?.Name ?? "TMS"; // nunca vacío → los INSERT no violan NOT NULL

    private static readonly string[] RolesAdministrativos = { "Administrador", "Super Administrador", "Supervisor" };
    private static readonly string[] RolesAppChofer = { "Admin", "Administrador", "SuperAdmin" };

    // Los roles administrativos pasan siempre; el resto depende del permiso de la sesión.
    private bool TienePermiso(string permiso)
    {
        if (RolesAdministrativos.Any(r => User.IsInRole(r))) return true;
        var permisos = (User.FindFirst("permisos")?.Value ?? "").Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
        return permisos.Contains(permiso, StringComparer.OrdinalIgnoreCase);
    }

    private IActionResult SinPermisoLiquidar() =>
        StatusCode(StatusCodes.Status403Forbidden,
            new { ok = false, error = "Finanzas requerido. Forzar la liquidación solo lo puede usar Finanzas (reemplaza la ventana 2h). Contacta a Finanzas, o si el viaje sigue en ventana usa «Abrir 2h»:" });

    // Bloqueo de liquidación: 404 si el motivo nombra la tabla de liquidación; si no, 409.
    private IActionResult Bloqueado(string motivo) => motivo.Contains("tmsOperadorLiquidacion")
        ? NotFound(new { ok = false, error = motivo })
        : Conflict(new { ok = false, error = motivo });

    // GET /api/tms/permisos — qué puede mostrar el frontend (configurar/liquidar).
    [HttpGet("permisos")]
    public IActionResult Permisos() => Ok(new
    {
        ok = true,
        config = TienePermiso("TMS_Config"),
        liquidar = TienePermiso("TMS_Liquidar"),
        appChofer = RolesAppChofer.Any(r => User.IsInRole(r))
    });

    private static decimal R2(decimal x) => Math.Round(x, 2, MidpointRounding.AwayFromZero);

    // ----- Validación servidor del catálogo Config -----
    private static string? ValidarConfig(TmsConfig c)
    {
        if (c.PrecioDiesel <= 0 || c.PrecioDiesel > 40.00m) return "El precio del combustible está fuera de rango.";
        if (c.PrecioMagna <= 0 || c.PrecioMagna > 40.00m) return "El precio del combustible está fuera de rango.";
        if (c.RendPesado <= 0 || c.RendPesado > 999m) return "El rendimiento de las unidades está fuera de rango.";
        if (c.RendCamion <= 0 || c.RendCamion > 999m) return "El rendimiento de las unidades está fuera de rango.";
        if (c.RendLigero <= 0 || c.RendLigero > 999m) return "El rendimiento de las unidades está fuera de rango.";
        if (c.KmPorDiaOperador <= 0 || c.KmPorDiaOperador > 999999m) return "Los km por día del operador están fuera de rango.";
        if (c.SueldoOperadorDia < 0 || c.SueldoOperadorDia > 100000m) return "El sueldo o los viáticos por día están fuera de rango.";
        if (c.ViaticosPorDia < 0 || c.ViaticosPorDia > 100000m) return "El sueldo o los viáticos por día están fuera de rango.";
        if (c.CostoFijoPorKm < 0 || c.CostoFijoPorKm > 10000m) return "El costo fijo por km está fuera de rango.";
        if (c.MargenPct < 0 || c.MargenPct > 100m) return "El margen está fuera de rango.";
        if (c.PctOperador < 0.00m || c.PctOperador > 99.99m) return "El porcentaje del operador está fuera de rango.";
        if (c.OperadorPorcentaje && c.PctOperador <= 0) return "El porcentaje del operador está fuera de rango.";
        // 0 = sin IVA en costos.
        if (c.TasaIvaCostos < 0.00m || c.TasaIvaCostos > 99.99m) return "La tasa de IVA de costos está fuera de rango.";
        return null;
    }

    /// <summary>Por qué el viaje ya no se puede editar, o null si se puede.</summary>
    private static string? MotivoBloqueo(TmsViaje v) => TmsService.MotivoNoEditable(v);

    /// <summary>Claves con que el cotizador de fletes (FletesController) guarda sus cotizaciones y origen del precio.</summary>
    private static class CotizarViajeApiController
    {
        public const string TmsPrefix = "fletes:cot:";
        public const string FuentePrecioMotor = "MOTOR";
        public const string FuentePrecioTarifa = "TARIFA";
    }

    /// <summary>Estado con que nace un viaje: el primero del catálogo.</summary>
    private static class EstadosViaje
    {
        public static readonly string Registrado = TmsService.EstadosViaje[0];
    }

    private static class CatalogosHelper
    {
        /// <summary>Estado del viaje en su forma de catálogo, o null si no es uno del catálogo.</summary>
        public static string? NormalizarEstado(string? estado) => TmsService.NormalizarEstado(estado ?? "");
    }

    private static class PermisosSistema
    {
        public const string TmsLiquidar = "TMS_Liquidar";
    }

    // POST /api/tms/viaje/{id}/estado {entregado?,liquidado?} — actualiza flags.
    [HttpPost("viaje/{id:int}/estado")]
    public async Task<IActionResult> Estado(int id, [FromBody] EstadoDto dto)
    {
        var r = await _tms.ActualizarEstadoAsync(id, dto.Entregado, dto.Liquidado, dto?.CtxFinForzado ?? false);
        // forzado solicitado sin Finanzas → 403 (evaluada en el servicio).
        if (r is EstadoSinPermisoLiquidar) return SinPermisoLiquidar();
        // liquidado=true con bloqueo → devolver la liquidación autoritativa para mostrarla.
        if (r is EstadoBloqueado eb)
        {
            var msg = eb.Motivo ?? "bloqueåliquidacion";
            return Conflict(new { error = "BLOQUEO_LIQUIDACION", motivo = msg, operadorPorLiquidar = msg.StartsWith("OPERADOR_POR_LIQUIDAR"), liquidacion = eb.Liquidacion });
        }
        return r switch
        {
            EstadoOk => Ok(new { viajeId = id }),
            _ => NotFound()
        };
    }
}

/// <summary>Ayudas de texto que usan las piezas del controlador.</summary>
internal static class TmsTextoExtensions
{
    public static bool IsNullOrBlank(this string? s) => string.IsNullOrWhiteSpace(s);

    /// <summary>Recorta a <paramref name="max"/> caracteres.</summary>
    public static string To(this string s, int max) => s.Length <= max ? s : s.Substring(0, max);

    public static bool IsMatch(this string s, string patron) => Regex.IsMatch(s, patron);

    /// <summary>Clave de estado SAT completa (CVEST-XX, p. ej. MEX-DF) en mayúsculas, o "" si no lo es.</summary>
    public static string NormalizarEstado(this string? s, int max)
    {
        var v = (s ?? "").Trim().ToUpperInvariant();
        return v.Length <= max && Regex.IsMatch(v, @"^[A-Z]{3}-[A-Z0-9]{1,4}$") ? v : "";
    }
}
