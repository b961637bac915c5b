/*
 * Checks the check-in location rules of UbicacionChecada. Evaluar takes a latitude, a longitude,
 * an accuracy, the list of sites, the day, the company rules and a final mode argument, and
 * returns a result. Decidir turns that result and a site name into a reject, review or accept
 * decision. Each test reuses the shared Planta site and Emp rules, and builds variants with record
 * with-expressions so the shared instances stay unchanged.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada;

namespace EnlaceComercialPro.Tests.Asistencia;

public class UbicacionChecadaTests
{
    private static readonly DateTime Hoy = new(2026, 12, 14);
    private static readonly Sitio Planta = new(TipoPrincipal, 1, "Planta", 19.4326, -99.1332, 100);
    private static readonly ReglasEmpresa Emp = new(GpsObligatorio: false, Bloquear: false, RadioDefault: 150, PrecisionMax: 50);

    [Fact]
    public void Dentro_del_radio_acepta_y_dice_donde_checo()
    {
        // The point is 0.0004 degrees of latitude north of Planta, about 0.0004 × 111 km ≈ 44 m,
        // which is why the distance is asserted to fall between 40 and 50.
        var r = Evaluar(19.4330, -99.1332, 10, [Planta], Hoy, Emp, null);
        var d = Decidir(r, "Planta");

        Assert.Equal("Planta", r.ChecoEn);
        Assert.InRange(r.Distancia!.Value, 40, 50);
        Assert.False(d.Rechazar);
        Assert.False(d.Revision);
    }

    [Fact]
    public void Fuera_del_area_rechaza_si_bloquea_y_si_no_manda_a_revision()
    {
        // Moving 0.01 degrees north puts the point about 1.1 km away, far outside the site. Emp
        // sets Bloquear to false, so the rejection comes from passing the Bloquear constant as the
        // last argument. The second call below passes null instead, falls back to Emp, and only
        // sends the check-in to review.
        var lejos = Evaluar(19.4426, -99.1332, 10, [Planta], Hoy, Emp, Bloquear);
        var d = Decidir(lejos, "Planta");
        Assert.True(lejos.Fuera);
        Assert.True(d.Rechazar);
        Assert.Contains("Planta", d.Mensaje);

        var revision = Decidir(Evaluar(19.4426, -99.1332, 10, [Planta], Hoy, Emp, null), "Planta");
        Assert.False(revision.Rechazar);
        Assert.True(revision.Revision);
    }

    [Fact]
    public void Sin_gps_sin_validar_impreciso_y_sitio_vencido()
    {
        // With GpsObligatorio switched on, the test expects coordinates 0,0 with no accuracy to be
        // handled as a missing fix, which is rejected with a request for GPS.
        var obligatorio = Decidir(Evaluar(0, 0, null, [Planta], Hoy, Emp with { GpsObligatorio = true }, null), null);
        Assert.True(obligatorio.Rechazar && obligatorio.PedirGps);

        // Without the obligation, a missing fix is not rejected but carries the sin_gps reason.
        // The no_validar mode also suppresses the review.
        Assert.Equal("sin_gps", Decidir(Evaluar(null, null, null, [Planta], Hoy, Emp, null), null).Motivo);
        Assert.False(Decidir(Evaluar(null, null, null, [Planta], Hoy, Emp, "no_validar"), null).Revision);

        // Accuracy 80 exceeds PrecisionMax 50, so even a point almost on the site goes to review,
        // and the reason quotes the reported accuracy.
        var impreciso = Decidir(Evaluar(19.4327, -99.1332, 80, [Planta], Hoy, Emp, null), null);
        Assert.True(impreciso.Revision);
        Assert.Contains("80", impreciso.Motivo);

        // A site whose Hasta is the day before Hoy is ignored, so a point on its exact coordinates
        // still yields no location.
        var vencido = Evaluar(19.4326, -99.1332, 5, [Planta with { Hasta = Hoy.AddDays(-1) }], Hoy, Emp, null);
        Assert.False(vencido.ConUbicacion);
        // Any unrecognized mode string is normalized to the Empresa constant.
        Assert.Equal(EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Empresa, Normalizar("otra"));
    }
}
