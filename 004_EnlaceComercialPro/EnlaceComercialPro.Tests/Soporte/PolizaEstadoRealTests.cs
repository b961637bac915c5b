/*
 * Pins how PolizaEstadoReal.Calcular derives a policy's real state from its stored status and
 * expiry, and which states DaServicio counts as serving. Hoy is a fixed afternoon time, so the day
 * boundaries in each case are predictable.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

namespace EnlaceComercialPro.Tests.Soporte;

public class PolizaEstadoRealTests
{
    private static readonly DateTime Hoy = new(2026, 3, 10, 15, 30, 0);

    [Fact]
    public void Estado_real_de_una_poliza_activa_se_deriva_del_vencimiento()
    {
        Assert.Equal(PolizaEstadoReal.Activa, PolizaEstadoReal.Calcular("ACTIVA", Hoy.AddDays(31), Hoy));
        // The cut-off is 30 days: an expiry 31 days ahead is Activa, while exactly 30 days ahead
        // is PorVencer.
        Assert.Equal(PolizaEstadoReal.PorVencer, PolizaEstadoReal.Calcular("ACTIVA", Hoy.AddDays(30), Hoy));
        // An expiry at midnight today, with Hoy at 15:30, is still PorVencer rather than Vencida,
        // and the stored status is read regardless of case.
        Assert.Equal(PolizaEstadoReal.PorVencer, PolizaEstadoReal.Calcular("activa", Hoy.Date, Hoy));
        Assert.Equal(PolizaEstadoReal.Vencida, PolizaEstadoReal.Calcular("POR_VENCER", Hoy.AddDays(-1), Hoy));
        // A null status together with DateTime.MinValue gives Vencida.
        Assert.Equal(PolizaEstadoReal.Vencida, PolizaEstadoReal.Calcular(null, DateTime.MinValue, Hoy));
    }

    [Fact]
    public void Un_estatus_guardado_que_se_impone_manda_sobre_la_fecha()
    {
        // Cancelada and Agotada override an expiry a year away; the stored status is trimmed and
        // its case ignored.
        Assert.Equal(PolizaEstadoReal.Cancelada, PolizaEstadoReal.Calcular(" cancelada ", Hoy.AddYears(1), Hoy));
        Assert.Equal(PolizaEstadoReal.Agotada, PolizaEstadoReal.Calcular("AGOTADA", Hoy.AddYears(1), Hoy));
        Assert.False(PolizaEstadoReal.DaServicio(PolizaEstadoReal.Calcular("SUSPENDIDA", Hoy.AddYears(1), Hoy)));
    }

    [Fact]
    public void Solo_activa_y_por_vencer_dan_servicio_y_una_vencida_no_se_pinta_como_activa()
    {
        Assert.True(PolizaEstadoReal.DaServicio(PolizaEstadoReal.Activa));
        Assert.True(PolizaEstadoReal.DaServicio(PolizaEstadoReal.PorVencer));
        Assert.False(PolizaEstadoReal.DaServicio(PolizaEstadoReal.Vencida));
        // DaServicio works on computed states: the raw stored text "activa" returns false.
        Assert.False(PolizaEstadoReal.DaServicio("activa"));
        Assert.NotEqual(PolizaEstadoReal.Etiqueta(PolizaEstadoReal.Activa).Css, PolizaEstadoReal.Etiqueta(PolizaEstadoReal.Vencida).Css);
    }
}
