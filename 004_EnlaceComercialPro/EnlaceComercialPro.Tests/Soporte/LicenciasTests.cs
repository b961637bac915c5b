/*
 * Pins the license status rules, and the validations that must run before the database is touched.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Soporte;

public class LicenciasTests
{
    [Fact]
    public void El_estatus_de_una_licencia_se_normaliza_a_los_aprobados()
    {
        // NormalizarEstatus trims its input and maps it onto the approved set: "activa" becomes
        // VIGENTE, "cancelada" becomes VENCIDO, and an unknown value such as "pendiente" becomes
        // null.
        Assert.Equal("VIGENTE", LicenciasRepository.NormalizarEstatus(" activa "));
        Assert.Equal("VENCIDO", LicenciasRepository.NormalizarEstatus("cancelada"));
        Assert.Null(LicenciasRepository.NormalizarEstatus("pendiente"));
        // For ResolverEstatusPorFecha, a recognised first value wins and two nulls default to
        // VIGENTE. An unrecognised first value falls back to the second value, trimmed, so "OTRO "
        // gives OTRO.
        Assert.Equal("VENCIDO", LicenciasRepository.ResolverEstatusPorFecha("vencido", "VIGENTE"));
        Assert.Equal("VIGENTE", LicenciasRepository.ResolverEstatusPorFecha(null, null));
        Assert.Equal("OTRO", LicenciasRepository.ResolverEstatusPorFecha("x", "OTRO "));
    }

    [Fact]
    public async Task Un_vencimiento_anterior_a_la_adquisicion_o_un_estatus_no_aprobado_se_rechaza_antes_de_la_base()
    {
        var repo = new LicenciasRepository(SinBaseCrm.Crear());
        // An expiry at 1 May 23:00, before the acquisition day of 2 May, must throw
        // ArgumentException; the exact exception type proves SinBaseCrm was never reached.
        await Assert.ThrowsAsync<ArgumentException>(() => repo.GuardarAsync(
            new LicenciaReq { Producto = "Suite", FechaAdquisicion = new DateTime(2026, 5, 2), FechaVencimiento = new DateTime(2026, 5, 1, 23, 0, 0) }, "ana"));

        var avanzado = new LicenciasAvanzadoService(SinBaseCrm.Crear(), NullLogger<LicenciasAvanzadoService>.Instance);
        // "Suspendida" is not an approved status, and the error message lists the approved ones,
        // including VIGENTE.
        var ex = await Assert.ThrowsAsync<ArgumentException>(() => avanzado.CambiarEstatusAsync(1, "Suspendida", "motivo", "ana"));
        Assert.Contains("VIGENTE", ex.Message);
    }
}
