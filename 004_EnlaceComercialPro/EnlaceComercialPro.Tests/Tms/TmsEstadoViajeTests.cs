/*
 * Checks that a forced state change that liquidates a trip is refused for a user who lacks the
 * liquidation permission.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Tms;

// POST api/tms/viaje/{id}/estado (flags form, moved from the older TmsApiController).
public class TmsEstadoViajeTests
{
    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }

    [Fact]
    public async Task Forzar_la_liquidacion_sin_permiso_se_rechaza_antes_de_buscar_el_viaje()
    {
        // The user holds only the TMS permission claim, and with an empty connection string the
        // result has to come before any trip lookup.
        var usuario = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("permisos", "TMS") }, "t"));
        var http = new HttpContextAccessor { HttpContext = new DefaultHttpContext { User = usuario } };
        var tms = new TmsService(new SinConexion(), NullLogger<TmsService>.Instance, http);

        var r = await tms.ActualizarEstadoAsync(1, null, true, forzado: true);

        Assert.IsType<EstadoSinPermisoLiquidar>(r);
    }
}
