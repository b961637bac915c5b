/*
 * Exercises three small pieces of the attendance module as plain functions.
 * AsistenciaVigilanciaService.Problema classifies a clock from the current time, its last reading,
 * a camera status with its timestamp, and a minute limit. RelojAsistencia.Mapa and Zona resolve
 * time zone ids per center with a company fallback, and AsistenciaRostroService.Umbral parses a
 * face-match threshold. A fixed Ahora keeps every time offset deterministic.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class VigilanciaYRostroTests
{
    private static readonly DateTime Ahora = new(2026, 3, 10, 12, 0, 0);

    [Fact]
    public void Vigilancia_RelojSinLecturas_EsDesconexion()
    {
        // The last reading is 61 minutes old against a limit of 60, so the clock counts as
        // disconnected.
        var p = AsistenciaVigilanciaService.Problema(Ahora, Ahora.AddMinutes(-61), null, null, 60);

        Assert.Equal("desconexion", p?.Tipo);
    }

    [Fact]
    public void Vigilancia_CamaraMal_SoloCuentaTrasLosMinutos_YLaDesconexionManda()
    {
        // A bad camera status 30 minutes old is ignored and at 60 minutes it is reported. An ok
        // status never is, and a clock with no reading at all reports nothing. When both the
        // reading and the camera status are 90 minutes old, the disconnection wins.
        Assert.Null(AsistenciaVigilanciaService.Problema(Ahora, Ahora.AddMinutes(-5), "bloqueada", Ahora.AddMinutes(-30), 60));
        Assert.Equal("bloqueada", AsistenciaVigilanciaService.Problema(Ahora, Ahora.AddMinutes(-5), "bloqueada", Ahora.AddMinutes(-60), 60)?.Tipo);
        Assert.Null(AsistenciaVigilanciaService.Problema(Ahora, Ahora.AddMinutes(-5), "ok", Ahora.AddMinutes(-600), 60));
        Assert.Null(AsistenciaVigilanciaService.Problema(Ahora, null, "error", Ahora.AddMinutes(-600), 60));
        Assert.Equal("desconexion", AsistenciaVigilanciaService.Problema(Ahora, Ahora.AddMinutes(-90), "error", Ahora.AddMinutes(-90), 60)?.Tipo);
    }

    [Fact]
    public void Vigilancia_ZonaDelCentroMandaSobreLaDeLaEmpresa()
    {
        var mapa = new RelojAsistencia.Mapa
        {
            Empresa = "Central Standard Time (Mexico)",
            Centros = new Dictionary<int, string> { [1] = "Romance Standard Time", [2] = "Marte" },
        };

        // Center 1 has its own zone. Center 2 names a zone that cannot be resolved, so it falls
        // back to the company zone, as does a null center.
        Assert.Equal("Romance Standard Time", mapa.De(1));
        Assert.Equal("Central Standard Time (Mexico)", mapa.De(2));
        Assert.Equal("Central Standard Time (Mexico)", mapa.De(null));
        // When the company zone itself cannot be resolved and the center has no entry, no zone id
        // is returned, while Zona falls back to the server's local zone.
        Assert.Null(new RelojAsistencia.Mapa { Empresa = "Marte" }.De(1));
        Assert.Equal(TimeZoneInfo.Local, RelojAsistencia.Zona("Marte"));
    }

    [Fact]
    public void JuicioDeRostro_UmbralSoloDentroDelRango()
    {
        // Only a dot-decimal value inside the accepted range is kept. 0.95 lies outside it, the
        // comma form does not parse, and null is absent, so all three yield the 0.55 default.
        Assert.Equal(0.7, AsistenciaRostroService.Umbral("0.7"));
        Assert.Equal(0.55, AsistenciaRostroService.Umbral("0.95"));
        Assert.Equal(0.55, AsistenciaRostroService.Umbral("0,7"));
        Assert.Equal(0.55, AsistenciaRostroService.Umbral(null));
    }
}
