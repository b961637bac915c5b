/*
 * Piece of TmsService with the flags form of the trip state (TmsApiController.Estado, POST
 * viaje/{id}/estado {entregado?, liquidado?, ctxFinForzado}), written from its caller over
 * CambiarEstadoAsync. A trip is settled through its driver's settlement; only a forced request
 * marks it settled directly, and forcing needs the settlement permission (TMS_LIQUIDAR, or an
 * administrative role), which is read from the request's user.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService
{
    private static readonly string[] RolesLiquidar = { "Administrador", "Super Administrador", "Supervisor" };
    private readonly IHttpContextAccessor? _http;

    public TmsService(IConnectionStringAccessor cs, ILogger<TmsService> logger, IHttpContextAccessor http) : this(cs, logger)
    {
        _http = http;
    }

    public async Task<EstadoViajeResultado?> ActualizarEstadoAsync(int viajeId, bool? entregado, bool? liquidado, bool forzado)
    {
        if (forzado && !PuedeForzarLiquidacion()) return new EstadoSinPermisoLiquidar();
        var v = await ObtenerViajeAsync(viajeId);
        if (v is null) return null;
        if (entregado == true && (v.Estado ?? "").Trim() != "Entregado")
        {
            var (ok, msg) = await CambiarEstadoAsync(viajeId, "Entregado");
            if (!ok) return new EstadoBloqueado(msg, null);
        }
        if (liquidado == true)
        {
            if (v.LiquidacionId is > 0) return new EstadoBloqueado("El viaje ya está en una liquidación.", v.LiquidacionId);
            if (!forzado) return new EstadoBloqueado("OPERADOR_POR_LIQUIDAR: el viaje se liquida con la liquidación de su operador.", null);
            var (ok, msg) = await CambiarEstadoAsync(viajeId, "Liquidado");
            if (!ok) return new EstadoBloqueado(msg, null);
        }
        return new EstadoOk();
    }

    private bool PuedeForzarLiquidacion()
    {
        var user = _http?.HttpContext?.User;
        if (user?.Identity?.IsAuthenticated != true) return false;
        if (RolesLiquidar.Any(user.IsInRole)) return true;
        var permisos = (user.FindFirst("permisos")?.Value ?? "").Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
        return permisos.Contains("TMS_LIQUIDAR", StringComparer.OrdinalIgnoreCase);
    }
}

public abstract record EstadoViajeResultado;
public sealed record EstadoOk : EstadoViajeResultado;
public sealed record EstadoSinPermisoLiquidar : EstadoViajeResultado;
public sealed record EstadoBloqueado(string? Motivo, int? Liquidacion) : EstadoViajeResultado;
